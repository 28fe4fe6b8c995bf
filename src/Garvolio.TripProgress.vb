Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Records a car's progress on a trip from a numeric status. After the user check it logs the
    ''' call, refreshes the soap user entry, looks up a street and town for the car's GPS position,
    ''' and resolves the car from its IMEI. A first update changes the Planning row only when that
    ''' row is assigned to the car. A second update then sets the action on that car's ritstaten
    ''' rows with lsn_status 0. A failing step returns -1 at once, so the second step never runs
    ''' after a failed first.
    ''' </summary>
    <WebMethod(Description:="Update soapstatus on Taxis Garvolio server")> _
    Public Function UpdateGarvolioTrip(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TripID As Integer, ByVal Status As Integer, ByVal CarGPS As GarvolioGPS, ByVal CarIMEI As String) As GarvolioConfirmation
        Dim Confirmation As New GarvolioConfirmation
        If CheckUser(Terminal, Logincode, Password) = False Then
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "USER NOT FOUND"
            Return Confirmation
        End If
        Dim tLog As String = "Taxis Garvolio Soap Server"
        Dim tSource As String = "Taxis Garvolio Soap Server"
        ' CarGPS is dereferenced here, outside any Try, so a Nothing position raises to the
        ' caller.
        Dim EventMessage As String = "UpdateGarvolioTrip " & vbCrLf & "Terminal: " & Terminal & vbCrLf & "Logincode: " & Logincode & vbCrLf & "Password: ********" & vbCrLf & "CarIMEI: " & CarIMEI & vbCrLf & "GPS Latitude: " & CarGPS.Latitude & vbCrLf & "GPS Longitude: " & CarGPS.Longitude & vbCrLf & "GPS Speed: " & CarGPS.Speed & vbCrLf & "Trip ID: " & TripID & vbCrLf & "Status: " & Status
        If Not System.Diagnostics.EventLog.SourceExists(tSource) Then
            System.Diagnostics.EventLog.CreateEventSource(tSource, tLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(tSource, EventMessage, System.Diagnostics.EventLogEntryType.Information, 234)
        ' Runs before the lookup and both updates, so it takes effect even when a later update
        ' fails.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)
        Dim Location As New GarvolioGPSLocation
        ' Looks up the address for the car's position using the caller's credentials. A ResultCode
        ' of -1 leaves both names empty, so statuses 12 to 14 then write an empty street and town.
        Location = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)
        Dim LocationLocalityName As String = ""
        Dim LocationThoroughfareName As String = ""
        If Location.ResultCode > -1 Then
            LocationThoroughfareName = Location.ThoroughfareName
            LocationLocalityName = Location.LocalityName
        End If
        Dim TheGarvolioWagen As New GarvolioWagen
        ' The car id resolved from the IMEI is appended to every WHERE clause in this method, so a
        ' trip assigned to another car is left untouched.
        TheGarvolioWagen = CheckImei(CarIMEI)
        Dim connection As New SqlConnection()
        connection.ConnectionString = BuildServiceConnectionString()
        Dim strSQL As String = ""
        ' This is the statement for any status not handled below, and it changes only
        ' pla_soap_status. For example, Status 5 for trip 42 on car 7 gives "update planning set
        ' pla_soap_status=5 where pla_id=42 and pla_wagen=7".
        strSQL = "update planning set pla_soap_status=" & Status & " where pla_id=" & TripID & " and pla_wagen=" & TheGarvolioWagen.ID

        ' Statuses 10 and 11 release the car from the trip (pla_wagen=0) and set status 'W'.
        If Status = 10 Then
            strSQL = "update planning set pla_wagen=0, pla_status= 'W' , pla_soap_status=" & Status & " where pla_id=" & TripID & " and pla_wagen=" & TheGarvolioWagen.ID
        End If
        If Status = 11 Then
            strSQL = "update planning set pla_wagen=0, pla_status= 'W' , pla_soap_status=" & Status & " where pla_id=" & TripID & " and pla_wagen=" & TheGarvolioWagen.ID
        End If
        ' Status 12 stamps pla_tijdstip_bestemmen with the server time and stores the looked-up
        ' position as the start address. Status 13 stamps the release time and stores it as the
        ' end address. Status 14 stamps both times and stores the start address.
        If Status = 12 Then
            strSQL = "update planning set pla_status= 'K', pla_tijdstip_bestemmen=getdate() , pla_soap_status=" & Status & ", pla_start_straat=@LocationThoroughfareName, pla_start_stad=@LocationLocalityName where pla_id=" & TripID & " and pla_wagen=" & TheGarvolioWagen.ID
        End If
        If Status = 13 Then
            strSQL = "update planning set pla_status= 'V', pla_tijdstip_vrijmelden=getdate() , pla_soap_status=" & Status & ", pla_eind_straat=@LocationThoroughfareName, pla_eind_stad=@LocationLocalityName where pla_id=" & TripID & " and pla_wagen=" & TheGarvolioWagen.ID
        End If
        If Status = 14 Then
            strSQL = "update planning set pla_status= 'L', pla_tijdstip_bestemmen=getdate(), pla_tijdstip_vrijmelden=getdate() , pla_soap_status=" & Status & ", pla_start_straat=@LocationThoroughfareName, pla_start_stad=@LocationLocalityName where pla_id=" & TripID & " and pla_wagen=" & TheGarvolioWagen.ID
        End If
        ' strSQL is set at the default statement for every status, so this block always runs.
        If Len(strSQL) > 0 Then
            Try
                connection.Open()
                Dim objCommand As New SqlCommand(strSQL, connection)
                ' Both address parameters are bound for every statement; statements that do not
                ' name them leave them unused.
                objCommand.Parameters.AddWithValue("@LocationThoroughfareName", If(LocationThoroughfareName, ""))
                objCommand.Parameters.AddWithValue("@LocationLocalityName", If(LocationLocalityName, ""))
                objCommand.ExecuteNonQuery()
                ' ResultCode is 1 whatever the row count, so a trip not assigned to this car still
                ' reports SUCCESS.
                Confirmation.ResultCode = 1
                Confirmation.ResultMessage = "SUCCESS"
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                Return Confirmation
            Finally
                connection.Close()
            End Try
        End If

        Dim connection1 As New SqlConnection()
        connection1.ConnectionString = BuildServiceConnectionString()
        Dim strSQL1 As String = ""
        ' Only statuses 10 to 14 touch ritstaten. For other statuses strSQL1 stays empty and the
        ' first step's confirmation is returned. Releasing (10, 11) also clears lsn_rit, but only
        ' on rows with lsn_route 0.
        If Status = 10 Or Status = 11 Then
            strSQL1 = "update ritstaten set lsn_actie = 'B', lsn_rit=0 where lsn_route=0 and lsn_status=0 and lsn_wag_id=" & TheGarvolioWagen.ID
        End If
        If Status = 12 Then
            strSQL1 = "update ritstaten set lsn_actie = 'K' where lsn_status=0 and lsn_wag_id=" & TheGarvolioWagen.ID
        End If
        If Status = 13 Then
            strSQL1 = "update ritstaten set lsn_actie = 'B' where lsn_status=0 and lsn_wag_id=" & TheGarvolioWagen.ID
        End If
        If Status = 14 Then
            strSQL1 = "update ritstaten set lsn_actie = 'L' where lsn_status=0 and lsn_wag_id=" & TheGarvolioWagen.ID
        End If
        If Len(strSQL1) > 0 Then
            Try
                connection1.Open()
                Dim objCommand As New SqlCommand(strSQL1, connection1)
                objCommand.ExecuteNonQuery()
                Confirmation.ResultCode = 1
                Confirmation.ResultMessage = "SUCCESS"
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                Return Confirmation
            Finally
                connection1.Close()
            End Try
        End If
        Return Confirmation
    End Function
    ''' <summary>
    ''' Applies a letter status with a client-supplied timestamp. K writes the pickup coordinates
    ''' and pla_tijdstip_bestemmen. V, L, W and T write the destination coordinates and
    ''' pla_tijdstip_vrijmelden. Each letter maps to a fixed soap status: K 12, V 13, L 14, W 10, T
    ''' 0. Afterwards the car's ritstaten rows with lsn_status 0 get a matching action for K, V and
    ''' L, and the pending route is refreshed.
    ''' </summary>
    <WebMethod(Description:="Update triptime and status in Taxis Garvolio database")> _
    Public Function UpdateGarvolioTripTimeStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal Trip As PTime) As GarvolioConfirmation
        Dim Confirmation As New GarvolioConfirmation
        If CheckUser(Terminal, Logincode, Password) = False Then
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "USER NOT FOUND"
            Return Confirmation
        End If
        Dim tLog As String = "Taxis Garvolio Soap Server"
        Dim tSource As String = "Taxis Garvolio Soap Server"
        ' Trip and CarGPS are dereferenced outside the Try, so a Nothing value raises to the
        ' caller.
        Dim EventMessage As String = "UpdateGarvolioTripTimeStatus " & vbCrLf & "Terminal: " & Terminal & vbCrLf & "Logincode: " & Logincode & vbCrLf & "Password: ********" & vbCrLf & "CarIMEI: " & CarIMEI & vbCrLf & "GPS Latitude: " & CarGPS.Latitude & vbCrLf & "GPS Longitude: " & CarGPS.Longitude & vbCrLf & "GPS Speed: " & CarGPS.Speed & vbCrLf & "Trip ID: " & Trip.pla_id & vbCrLf & "Carnumber: " & Trip.pla_cardnumber & vbCrLf & "Trip status: " & Trip.pla_status & vbCrLf & "Trip timestamp: " & Trip.pla_tijdstip_actie & vbCrLf & "Latitude pickup: " & Trip.pla_oph_latitude & vbCrLf & "Longitude pickup: " & Trip.pla_oph_longitude & vbCrLf & "Latitude destination: " & Trip.pla_best_latitude & vbCrLf & "Longitude destination: " & Trip.pla_best_longitude
        If Not System.Diagnostics.EventLog.SourceExists(tSource) Then
            System.Diagnostics.EventLog.CreateEventSource(tSource, tLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(tSource, EventMessage, System.Diagnostics.EventLogEntryType.Information, 234)
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)
        Dim Location As New GarvolioGPSLocation
        Location = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)
        Dim LocationLocalityName As String = ""
        Dim LocationThoroughfareName As String = ""
        If Location.ResultCode > -1 Then
            LocationThoroughfareName = Location.ThoroughfareName
            LocationLocalityName = Location.LocalityName
        End If
        Dim strSQL As String = ""
        Dim connection As New SqlConnection()
        Try
            connection.ConnectionString = BuildServiceConnectionString()
            connection.Open()
            If Trip.pla_status = "K" Then
                strSQL = "Update planning set pla_pasnummer=@pla_pasnummer, pla_oph_latitude = @pla_oph_latitude, pla_oph_longitude = @pla_oph_longitude, pla_status= @pla_status, pla_soap_status=12, pla_tijdstip_bestemmen = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                ' RegisterTransaction runs while the statement is being chosen, before it
                ' executes, so the transaction is recorded even if the update then fails.
                RegisterTransaction(999, 7, "", 0, 0, Trip.pla_id, 0)
            End If
            If Trip.pla_status = "V" Then
                strSQL = "Update planning set pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=13, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 8, "", 0, 0, Trip.pla_id, 0)
            End If
            If Trip.pla_status = "L" Then
                strSQL = "Update planning set pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=14, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 6, "", 0, 0, Trip.pla_id, 0)
            End If
            If Trip.pla_status = "W" Then
                strSQL = "Update planning set pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=10, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
            End If
            If Trip.pla_status = "T" Then
                strSQL = "Update planning set pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=0, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
            End If
            ' For any letter other than K, V, L, W or T the command text stays empty. Executing it
            ' throws, and the Catch returns -1.
            Dim objCommand As New SqlCommand(strSQL, connection)
            objCommand.Parameters.Add("@pla_id", SqlDbType.Int).Value = Trip.pla_id
            objCommand.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = CheckImei(CarIMEI).ID
            ' The time comes from the client's pla_tijdstip_actie, whereas UpdateGarvolioTrip
            ' stamps times with getdate().
            objCommand.Parameters.Add("@TransactionTime", SqlDbType.DateTime).Value = Trip.pla_tijdstip_actie
            objCommand.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
            objCommand.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
            objCommand.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
            objCommand.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
            objCommand.Parameters.Add("@pla_status", SqlDbType.Text).Value = Trip.pla_status
            objCommand.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_cardnumber
            objCommand.ExecuteNonQuery()
            Confirmation.ResultCode = 1
            Confirmation.ResultMessage = "UPDATED"
        Catch ex As Exception
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        Finally
            connection.Close()
        End Try
        ' W and T leave strSQL1 empty, so ritstaten is not changed for them.
        Dim TheGarvolioWagen As New GarvolioWagen
        TheGarvolioWagen = CheckImei(CarIMEI)
        Dim connection1 As New SqlConnection()
        connection1.ConnectionString = BuildServiceConnectionString()
        Dim strSQL1 As String = ""

        If Trip.pla_status = "K" Then
            strSQL1 = "update ritstaten set lsn_actie = 'K' where lsn_status=0 and lsn_wag_id=" & TheGarvolioWagen.ID
        End If
        If Trip.pla_status = "V" Then
            strSQL1 = "update ritstaten set lsn_actie = 'B' where lsn_status=0 and lsn_wag_id=" & TheGarvolioWagen.ID
        End If
        If Trip.pla_status = "L" Then
            strSQL1 = "update ritstaten set lsn_actie = 'L' where lsn_status=0 and lsn_wag_id=" & TheGarvolioWagen.ID
        End If
        If Len(strSQL1) > 0 Then
            Try
                connection1.Open()
                Dim objCommand As New SqlCommand(strSQL1, connection1)
                objCommand.ExecuteNonQuery()
                Confirmation.ResultCode = 1
                Confirmation.ResultMessage = "SUCCESS"
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                Return Confirmation
            Finally
                connection1.Close()
            End Try
        End If

        ' Runs only when neither update failed, since each failure returns earlier. Its result is
        ' not used; the confirmation from the last step is returned.
        UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
        Return Confirmation
    End Function
End Class
