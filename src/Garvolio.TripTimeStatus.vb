Imports System.Web.Services
Imports System.Xml.XPath
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Math

Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region "Meter trips"
    ''' <summary>
    ''' Applies a meter event from a car to one trip. After the login check it logs the event, picks
    ''' an UPDATE on planning by Trip.pla_status and runs it, then sets pla_retour_rbs, updates the
    ''' car's open ritstaten rows, and finally calls UpdateGarvolioPendingRoute.
    ''' </summary>
    <WebMethod(Description:="Update triptime, amount, odometer and status in Taxis Garvolio database")> _
    Public Function UpdateGarvolioTripTimeStatusV2(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal Trip As PTripAmounts) As GarvolioConfirmation
        Dim NightStatus As Integer
        Dim result As New GarvolioConfirmation
        If Not CheckUser(Terminal, Logincode, Password) Then
            result.ResultCode = -1
            result.ResultMessage = "USER NOT FOUND"
            Return result
        End If

        Dim ThisSource As String
        Dim ThisLog As String
        Dim ThisInfo As String
        ThisSource = "Taxis Garvolio Soap Server"
        ThisLog = "Taxis Garvolio Soap Server"
        ' The password is masked in the log text, but card number, coordinates and timestamp are
        ' written as received.
        ThisInfo = "UpdateGarvolioTripTimeStatusV2 " & vbCrLf & _
                             "Terminal: " & Terminal & vbCrLf & _
                             "Logincode: " & Logincode & vbCrLf & _
                             "Password: ********" & vbCrLf & _
                             "CarIMEI: " & CarIMEI & vbCrLf & _
                             "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
                             "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
                             "GPS Speed: " & CarGPS.Speed & vbCrLf & _
                             "Trip ID: " & Trip.pla_id & _
                             vbCrLf & _
                             "Carnumber: " & Trip.pla_cardnumber & vbCrLf & _
                             "Trip status: " & Trip.pla_status & vbCrLf & _
                             "Trip timestamp: " & Trip.pla_tijdstip_actie & vbCrLf & _
                             "Latitude pickup: " & Trip.pla_oph_latitude & vbCrLf & _
                             "Longitude pickup: " & Trip.pla_oph_longitude & vbCrLf & _
                             "Latitude destination: " & Trip.pla_best_latitude & vbCrLf & _
                             "Longitude destination: " & Trip.pla_best_longitude
        If Not System.Diagnostics.EventLog.SourceExists(ThisSource) Then
            System.Diagnostics.EventLog.CreateEventSource(ThisSource, ThisLog)
        End If

        System.Diagnostics.EventLog.WriteEntry(ThisSource, ThisInfo, EventLogEntryType.Information, 234)


        ' The soap user is updated before any database change, so this still happens if the update
        ' below fails.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)
        'Terminal | Logincode | CarIMEI | commandID | commandVersion 

        Dim CarGPSPlace As New GarvolioGPSLocation
        ' Reverse-geocodes the car's reported position using the same credentials.
        CarGPSPlace = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)
        Dim CarGPSStreet As String = ""
        Dim CarGPSPlaats As String = ""

        ' A negative ResultCode from the lookup leaves both street and place empty.
        If CarGPSPlace.ResultCode > -1 Then
            CarGPSStreet = CarGPSPlace.ThoroughfareName
            CarGPSPlaats = CarGPSPlace.LocalityName
        End If

        Dim sql As String = ""
        Dim SqlConn As SqlConnection = New SqlConnection
        Try
            SqlConn.ConnectionString = BuildServiceConnectionString()
            SqlConn.Open()

            ' One statement is chosen per status. A status other than K, V, L, W or T leaves sql
            ' empty, so ExecuteNonQuery fails and the outer catch returns -1 with the exception
            ' message.
            If Trip.pla_status = "K" Then
                sql = "Update planning set pla_odo_start=@pla_odometer, pla_pasnummer=@pla_pasnummer, pla_oph_latitude = @pla_oph_latitude, pla_oph_longitude = @pla_oph_longitude, pla_status= @pla_status, pla_soap_status=12, pla_tijdstip_bestemmen = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                ' The transaction is registered before the UPDATE runs, so it stays recorded even
                ' if the update then fails or matches no row.
                RegisterTransaction(999, 7, "", 0, 0, Trip.pla_id, 0)
            End If

            If Trip.pla_status = "V" Then
                ' Amounts arrive in hundredths and are divided here. For example, pla_amount 1250
                ' stores 12.50 in pla_bedrag_1, and pla_amount_extra 300 stores 3.00 in
                ' pla_bedrag_4.
                sql = "Update planning set pla_odo_stop=@pla_odometer, pla_bedrag_1=(@pla_bedrag/100), pla_bedrag_4=(@pla_bedrag_extra/100), pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=13, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 8, "", 0, 0, Trip.pla_id, 0)
            End If

            If Trip.pla_status = "L" Then
                ' L writes the odometer into pla_odo_start as K does, but stores destination
                ' coordinates and pla_tijdstip_vrijmelden as V does.
                sql = "Update planning set pla_odo_start=@pla_odometer, pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=14, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 6, "", 0, 0, Trip.pla_id, 0)
            End If

            If Trip.pla_status = "W" Then
                ' W clears pla_van, pla_naar and pla_route but skips rows whose pla_van is 1.
                ' Those rows also keep their old status.
                sql = "Update planning set pla_van=0, pla_naar=0, pla_route=0, pla_status= @pla_status, pla_soap_status=10 where (pla_id = @pla_id) and (pla_wagen = @pla_wagen) and (pla_van <> 1)"
            End If

            If Trip.pla_status = "T" Then
                ' T resets pla_soap_status to 0 and, like W, registers no transaction.
                sql = "Update planning set pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=0, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
            End If


            ' Every parameter is bound whatever the status, and each statement uses only the names
            ' it contains.
            Dim SqlCmd1 As New SqlCommand(sql, SqlConn)
            SqlCmd1.Parameters.Add("@pla_id", SqlDbType.Int).Value = Trip.pla_id
            ' pla_wagen comes from the IMEI, so the row changes only when the trip is planned on
            ' that IMEI's car. On a mismatch nothing is updated, no exception occurs, and the
            ' result still reads UPDATED.
            SqlCmd1.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = CheckImei(CarIMEI).ID
            ' Action times are taken from the device's timestamp, not from the server clock.
            SqlCmd1.Parameters.Add("@TransactionTime", SqlDbType.DateTime).Value = Trip.pla_tijdstip_actie
            SqlCmd1.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
            SqlCmd1.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
            SqlCmd1.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
            SqlCmd1.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
            ' The status stored is the same text that chose the statement above, so the saved
            ' status always matches the branch taken.
            SqlCmd1.Parameters.Add("@pla_status", SqlDbType.Text).Value = Trip.pla_status
            SqlCmd1.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_cardnumber
            SqlCmd1.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_amount
            SqlCmd1.Parameters.Add("@pla_bedrag_extra", SqlDbType.Decimal).Value = Trip.pla_amount_extra
            SqlCmd1.Parameters.Add("@pla_odometer", SqlDbType.Decimal).Value = Trip.pla_odometer
            SqlCmd1.ExecuteNonQuery()
            ' The night status is fetched for every status but used only for W below.
            NightStatus = CheckNightStatus(1)

            ' With W and a positive night status, one InterneActies row pairs the trip ID with
            ' that code.
            If Trip.pla_status = "W" And NightStatus > 0 Then
                sql = "insert into InterneActies (iac_rit, iac_code) values (" & Trip.pla_id & "," & NightStatus & ")"
                Dim SqlCmd1a As New SqlCommand(sql, SqlConn)

                SqlCmd1a.ExecuteNonQuery()


            End If
            result.ResultCode = 1
            result.ResultMessage = "UPDATED"
            Try
                ' This flag is set by trip ID alone, without the car filter, so it is written even
                ' when the status update matched no row.
                sql = "Update planning set pla_retour_rbs=1 where (pla_id = @pla_id)"
                Dim SqlCmd2 As New SqlCommand(sql, SqlConn)
                SqlCmd2.Parameters.Add("@pla_id", SqlDbType.Int).Value = Trip.pla_id
                SqlCmd2.ExecuteNonQuery()

                result.ResultCode = 1
                result.ResultMessage = "UPDATED"
            Catch ex As System.Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                ' A Return inside the Try still runs the Finally, so the connection is closed on
                ' every path.
                Return result
            End Try
        Catch ex As System.Exception
            result.ResultCode = -1
            result.ResultMessage = ex.Message
            Return result
        Finally
            SqlConn.Close()
        End Try

        ' The car is looked up again from the IMEI to scope the ritstaten update.
        Dim Wagen As New GarvolioWagen
        Wagen = CheckImei(CarIMEI)
        ' A second connection is needed because the first was closed in the Finally above.
        Dim SqlConn2 As SqlConnection = New SqlConnection
        SqlConn2.ConnectionString = BuildServiceConnectionString()
        sql = ""
        ' K, V and L set lsn_actie to K, B and L respectively on the car's rows with lsn_status 0.
        ' V touches only rows whose lsn_route is 0, and W and T leave sql empty.
        If Trip.pla_status = "K" Then
            sql = "update ritstaten set lsn_actie = 'K' where lsn_status=0 and lsn_wag_id=" & Wagen.ID
        End If

        If Trip.pla_status = "V" Then
            sql = "update ritstaten set lsn_actie = 'B' where lsn_status=0 and lsn_route=0 and lsn_wag_id=" & Wagen.ID
        End If

        If Trip.pla_status = "L" Then
            sql = "update ritstaten set lsn_actie = 'L' where lsn_status=0 and lsn_wag_id=" & Wagen.ID
        End If

        ' This step runs only for K, V and L. Otherwise the UPDATED result from the planning step
        ' is returned unchanged.
        If Len(sql) > 0 Then

            Try
                SqlConn2.Open()
                Dim SqlCmd3 As New SqlCommand(sql, SqlConn2)

                SqlCmd3.ExecuteNonQuery()
                result.ResultCode = 1
                ' This overwrites UPDATED, so callers see SUCCESS for K, V and L and UPDATED for W
                ' and T.
                result.ResultMessage = "SUCCESS"
            Catch ex As System.Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            Finally
                SqlConn2.Close()
            End Try

        End If

        ' Reached on every successful path, and its own outcome does not change the returned
        ' confirmation.
        UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
        Return result
    End Function
    ''' <summary>
    ''' Follows the same flow as UpdateGarvolioTripTimeStatusV2 but validates a Taxibon first. W is
    ''' handled differently, and no night-status row is written.
    ''' </summary>
    <WebMethod(Description:="Update triptime, amount, odometer, Taxibon and status in Taxis Garvolio database")> _
    Public Function UpdateGarvolioTripTimeStatusV3(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal Trip As PTripAmountsTaxibon) As GarvolioConfirmation

        Dim result As New GarvolioConfirmation
        If Not CheckUser(Terminal, Logincode, Password) Then
            result.ResultCode = -1
            result.ResultMessage = "USER NOT FOUND"
            Return result
        End If

        ' An empty pla_taxibon skips validation. A non-empty one must pass CheckTaxibon, or the
        ' call ends with TAXIBON INVALID before anything is logged.
        If Len(Trip.pla_taxibon) > 0 Then
            If Not CheckTaxibon(Trip.pla_taxibon) Then
                result.ResultCode = -1
                result.ResultMessage = "TAXIBON INVALID"
                Return result
            Else
                ' The Taxibon is registered against the trip before the event is logged and before
                ' the trip update, so it stays registered if the update later fails.
                RegisterTaxibon(Trip.pla_taxibon, Trip.pla_id)

            End If
        End If

        Dim ThisSource As String
        Dim ThisLog As String
        Dim ThisInfo As String
        ThisSource = "Taxis Garvolio Soap Server"
        ThisLog = "Taxis Garvolio Soap Server"
        ThisInfo = "UpdateGarvolioTripTimeStatusV3 " & vbCrLf & _
                             "Terminal: " & Terminal & vbCrLf & _
                             "Logincode: " & Logincode & vbCrLf & _
                             "Password: ********" & vbCrLf & _
                             "CarIMEI: " & CarIMEI & vbCrLf & _
                             "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
                             "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
                             "GPS Speed: " & CarGPS.Speed & vbCrLf & _
                             "Trip ID: " & Trip.pla_id & _
                             vbCrLf & _
                             "Carnumber: " & Trip.pla_cardnumber & vbCrLf & _
                             "Trip status: " & Trip.pla_status & vbCrLf & _
                             "Trip timestamp: " & Trip.pla_tijdstip_actie & vbCrLf & _
                             "Latitude pickup: " & Trip.pla_oph_latitude & vbCrLf & _
                             "Longitude pickup: " & Trip.pla_oph_longitude & vbCrLf & _
                             "Latitude destination: " & Trip.pla_best_latitude & vbCrLf & _
                             "Longitude destination: " & Trip.pla_best_longitude & vbCrLf & _
                             "Taxibon: " & Trip.pla_taxibon
        If Not System.Diagnostics.EventLog.SourceExists(ThisSource) Then
            System.Diagnostics.EventLog.CreateEventSource(ThisSource, ThisLog)
        End If

        System.Diagnostics.EventLog.WriteEntry(ThisSource, ThisInfo, EventLogEntryType.Information, 234)


        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)
        'Terminal | Logincode | CarIMEI | commandID | commandVersion 

        Dim CarGPSPlace As New GarvolioGPSLocation
        ' As in V2, the place names are filled only when the lookup's ResultCode is not negative.
        CarGPSPlace = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)
        Dim CarGPSStreet As String = ""
        Dim CarGPSPlaats As String = ""

        If CarGPSPlace.ResultCode > -1 Then
            CarGPSStreet = CarGPSPlace.ThoroughfareName
            CarGPSPlaats = CarGPSPlace.LocalityName
        End If

        Dim sql As String = ""
        Dim SqlConn As SqlConnection = New SqlConnection
        Try
            SqlConn.ConnectionString = BuildServiceConnectionString()
            SqlConn.Open()

            If Trip.pla_status = "K" Then
                ' The K, V and L statements and their transactions match V2, including the
                ' division of amounts by 100.
                sql = "Update planning set pla_odo_start=@pla_odometer, pla_pasnummer=@pla_pasnummer, pla_oph_latitude = @pla_oph_latitude, pla_oph_longitude = @pla_oph_longitude, pla_status= @pla_status, pla_soap_status=12, pla_tijdstip_bestemmen = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 7, "", 0, 0, Trip.pla_id, 0)
            End If

            If Trip.pla_status = "V" Then
                sql = "Update planning set pla_odo_stop=@pla_odometer, pla_bedrag_1=(@pla_bedrag/100), pla_bedrag_4=(@pla_bedrag_extra/100), pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=13, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 8, "", 0, 0, Trip.pla_id, 0)
            End If

            If Trip.pla_status = "L" Then
                sql = "Update planning set pla_odo_start=@pla_odometer, pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=14, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 6, "", 0, 0, Trip.pla_id, 0)
            End If

            If Trip.pla_status = "W" Then
                ' Unlike V2, W here keeps pla_van, pla_naar and pla_route. It stores card number,
                ' destination coordinates and pla_tijdstip_vrijmelden as T does, but sets
                ' pla_soap_status to 10.
                sql = "Update planning set pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=10, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
            End If

            If Trip.pla_status = "T" Then
                sql = "Update planning set pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=0, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
            End If


            Dim SqlCmd1 As New SqlCommand(sql, SqlConn)
            SqlCmd1.Parameters.Add("@pla_id", SqlDbType.Int).Value = Trip.pla_id
            ' The car is scoped by IMEI as in V2: a trip planned on another car is left unchanged
            ' while the result still reads UPDATED.
            SqlCmd1.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = CheckImei(CarIMEI).ID
            SqlCmd1.Parameters.Add("@TransactionTime", SqlDbType.DateTime).Value = Trip.pla_tijdstip_actie
            SqlCmd1.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
            SqlCmd1.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
            SqlCmd1.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
            SqlCmd1.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
            SqlCmd1.Parameters.Add("@pla_status", SqlDbType.Text).Value = Trip.pla_status
            SqlCmd1.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_cardnumber
            SqlCmd1.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_amount
            SqlCmd1.Parameters.Add("@pla_bedrag_extra", SqlDbType.Decimal).Value = Trip.pla_amount_extra
            SqlCmd1.Parameters.Add("@pla_odometer", SqlDbType.Decimal).Value = Trip.pla_odometer

            ' V3 has no night-status step, so W produces no InterneActies row.
            SqlCmd1.ExecuteNonQuery()
            result.ResultCode = 1
            result.ResultMessage = "UPDATED"
            Try
                ' Sets the same flag as V2, again by trip ID alone.
                sql = "Update planning set pla_retour_rbs=1 where (pla_id = @pla_id)"
                Dim SqlCmd2 As New SqlCommand(sql, SqlConn)
                SqlCmd2.Parameters.Add("@pla_id", SqlDbType.Int).Value = Trip.pla_id
                SqlCmd2.ExecuteNonQuery()

                result.ResultCode = 1
                result.ResultMessage = "UPDATED"
            Catch ex As System.Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            End Try
        Catch ex As System.Exception
            result.ResultCode = -1
            result.ResultMessage = ex.Message
            Return result
        Finally
            SqlConn.Close()
        End Try

        Dim Wagen As New GarvolioWagen
        Wagen = CheckImei(CarIMEI)
        Dim SqlConn2 As SqlConnection = New SqlConnection
        SqlConn2.ConnectionString = BuildServiceConnectionString()
        sql = ""
        If Trip.pla_status = "K" Then
            ' Uses the same ritstaten mapping as V2: K to K, V to B on rows with lsn_route 0, and
            ' L to L.
            sql = "update ritstaten set lsn_actie = 'K' where lsn_status=0 and lsn_wag_id=" & Wagen.ID
        End If

        If Trip.pla_status = "V" Then
            sql = "update ritstaten set lsn_actie = 'B' where lsn_status=0 and lsn_route=0 and lsn_wag_id=" & Wagen.ID
        End If

        If Trip.pla_status = "L" Then
            sql = "update ritstaten set lsn_actie = 'L' where lsn_status=0 and lsn_wag_id=" & Wagen.ID
        End If

        If Len(sql) > 0 Then

            Try
                SqlConn2.Open()
                Dim SqlCmd3 As New SqlCommand(sql, SqlConn2)

                SqlCmd3.ExecuteNonQuery()
                ' As in V2, SUCCESS replaces UPDATED only for K, V and L.
                result.ResultCode = 1
                result.ResultMessage = "SUCCESS"
            Catch ex As System.Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            Finally
                SqlConn2.Close()
            End Try

        End If

        ' Called on every successful path, exactly as in V2.
        UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
        Return result
    End Function


#End Region

End Class
