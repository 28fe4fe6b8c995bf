Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Security.Cryptography


Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Handles a vehicle's trip status report. It checks the credentials and the optional taxibon,
    ''' and writes a log entry. It then updates the planning row, marks the trip with
    ''' pla_retour_rbs, updates the vehicle's open ritstaten rows and finally triggers the
    ''' pending-route check. Any failure after the credential check returns ResultCode -1 with a
    ''' message, and the remaining steps are then skipped.
    ''' </summary>
    <WebMethod(Description:="Update triptime, amount, odometer, Taxibon, barcode and status in Taxis Garvolio database")> _
    Public Function UpdateGarvolioTripTimeStatusV4(ByVal Terminal As String, _
                                            ByVal Logincode As String, _
                                            ByVal Password As String, _
                                            ByVal CarIMEI As String, _
                                            ByVal CarGPS As GarvolioGPS, _
                                            ByVal Trip As PTripAmountsTaxibon, _
                                            ByVal Barcode As String _
                                            ) As GarvolioConfirmation
        Dim Confirmation As New GarvolioConfirmation
        ' Rejected credentials return before anything is logged or written, so nothing of this
        ' call reaches the event log or the database.
        If CheckUser(Terminal, Logincode, Password) = False Then
            'The user is not correct , we return this with a resultcode -1
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "USER NOT FOUND"
            Return Confirmation
        End If
        ' Len of Nothing is 0, so a missing taxibon and an empty one are both accepted without
        ' validation.
        If Len(Trip.pla_taxibon) > 0 Then
            ' A failed check stops the call before any database work. On success, RegisterTaxibon
            ' runs before the trip update, so its effect stays even if the later update fails.
            If CheckTaxibon(Trip.pla_taxibon) = False Then
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = "TAXIBON INVALID"
                Return Confirmation
            Else
                'Taxibon is ok so we can use it and delete from open taxibons
                RegisterTaxibon(Trip.pla_taxibon, Trip.pla_id)
            End If
        End If

        Dim eventsource As String
        Dim eventlog As String
        Dim logline As String
        ' The log name and the source name are the same string, and the same pair is used by both
        ' delete methods.
        eventlog = "Taxis Garvolio Soap Server"
        eventsource = "Taxis Garvolio Soap Server"
        logline = "UpdateGarvolioTripTimeStatusV3 " + vbNewLine + _
            "Terminal: " & Terminal & vbCrLf & _
            "Logincode: " & Logincode & vbCrLf & _
            "Password: " & "********" & vbCrLf & _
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
        ' These event log calls sit outside any Try. An exception here, for example from
        ' CreateEventSource when the process lacks the rights to register a source, leaves the
        ' method and reaches the SOAP caller as a fault.
        If (System.Diagnostics.EventLog.SourceExists(eventsource) = False) Then
            System.Diagnostics.EventLog.CreateEventSource(eventsource, eventlog)
            'registers the source Taxis Garvolio Soap Server within the event log of the same name
        End If
        ' The password is masked in the entry, and every entry from this service uses event id
        ' 234.
        System.Diagnostics.EventLog.WriteEntry(eventsource, logline, EventLogEntryType.Information, 234)

        'Registre the soapversion
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        ' The address lookup checks the same credentials again. If the lookup fails (ResultCode
        ' -1), both names stay empty strings, so a geocoder outage never blocks the trip update.
        Dim GPSAddress As New GarvolioGPSLocation
        GPSAddress = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)
        Dim thoroughfarename, localityname As String
        thoroughfarename = ""
        localityname = ""
        If GPSAddress.ResultCode > -1 Then
            thoroughfarename = GPSAddress.ThoroughfareName
            localityname = GPSAddress.LocalityName
        End If

        'update the trip
        Dim tsql As String
        tsql = ""

        ' connect to the database
        Dim conn As New SqlClient.SqlConnection
        ' The Finally below closes conn on every path, including the early Returns in the Catch
        ' blocks.
        Try
            conn.ConnectionString = BuildServiceConnectionString()
            conn.Open()

            ' Only one status branch can match, and it chooses the SQL and pla_soap_status: K
            ' gives 12, V gives 13, L gives 14, W gives 10 and T gives 0. Any other status leaves
            ' tsql empty, so ExecuteNonQuery fails and the outer Catch returns -1 with the
            ' exception message.
            If Trip.pla_status = "K" Then
                'confirmation
                tsql = "Update planning set pla_barcode=@pla_barcode, pla_odo_start=@pla_odometer, pla_pasnummer=@pla_pasnummer, pla_oph_latitude = @pla_oph_latitude, pla_oph_longitude = @pla_oph_longitude, pla_status= @pla_status, pla_soap_status=12, pla_tijdstip_bestemmen = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                ' The transaction is recorded as soon as the status matches, before the UPDATE
                ' runs, so it is kept even when the update itself fails. W and T record no
                ' transaction.
                RegisterTransaction(999, 7, "", 0, 0, Trip.pla_id, 0)
            End If
            If Trip.pla_status = "V" Then
                'vrijmelden
                tsql = "Update planning set pla_barcode=@pla_barcode, pla_odo_stop=@pla_odometer, pla_bedrag_1=(@pla_bedrag/100), pla_bedrag_4=(@pla_bedrag_extra/100), pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=13, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 8, "", 0, 0, Trip.pla_id, 0)
            End If
            If Trip.pla_status = "L" Then
                'lopend
                tsql = "Update planning set pla_barcode=@pla_barcode, pla_odo_start=@pla_odometer, pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=14, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
                RegisterTransaction(999, 6, "", 0, 0, Trip.pla_id, 0)
            End If
            If Trip.pla_status = "W" Then
                tsql = "Update planning set pla_barcode=@pla_barcode, pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=10, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
            End If
            If Trip.pla_status = "T" Then
                'cancellation by DATA2IMEI so we can verify in this imei belongs to registered terminal
                tsql = "Update planning set pla_barcode=@pla_barcode, pla_pasnummer=@pla_pasnummer, pla_best_latitude = @pla_best_latitude, pla_best_longitude = @pla_best_longitude, pla_status= @pla_status, pla_soap_status=0, pla_tijdstip_vrijmelden = @TransactionTime  where (pla_id = @pla_id) and (pla_wagen = @pla_wagen)"
            End If

            ' All status branches share this one parameter list. Parameters that a given statement
            ' does not reference are still sent and are simply unused by SQL Server.
            Dim retourcmd As New SqlClient.SqlCommand(tsql, conn)
            retourcmd.Parameters.Add("@pla_id", System.Data.SqlDbType.Int).Value = Trip.pla_id
            ' The WHERE clause needs both pla_id and pla_wagen to match. A trip is changed only
            ' when it is planned on the vehicle that CheckImei resolves from this IMEI; otherwise
            ' zero rows change, and this is not reported.
            retourcmd.Parameters.Add("@pla_wagen", System.Data.SqlDbType.Int).Value = CheckImei(CarIMEI).ID
            ' The device's own action timestamp is stored, not the server time, in whichever
            ' pla_tijdstip_* column the chosen statement sets.
            retourcmd.Parameters.Add("@TransactionTime", System.Data.SqlDbType.DateTime).Value = Trip.pla_tijdstip_actie
            retourcmd.Parameters.Add("@pla_oph_latitude", System.Data.SqlDbType.Decimal).Value = Trip.pla_oph_latitude
            retourcmd.Parameters.Add("@pla_oph_longitude", System.Data.SqlDbType.Decimal).Value = Trip.pla_oph_longitude
            retourcmd.Parameters.Add("@pla_best_latitude", System.Data.SqlDbType.Decimal).Value = Trip.pla_best_latitude
            retourcmd.Parameters.Add("@pla_best_longitude", System.Data.SqlDbType.Decimal).Value = Trip.pla_best_longitude
            retourcmd.Parameters.Add("@pla_status", System.Data.SqlDbType.Text).Value = Trip.pla_status
            retourcmd.Parameters.Add("@pla_pasnummer", System.Data.SqlDbType.Text).Value = Trip.pla_cardnumber
            retourcmd.Parameters.Add("@pla_bedrag", System.Data.SqlDbType.Decimal).Value = Trip.pla_amount
            retourcmd.Parameters.Add("@pla_bedrag_extra", System.Data.SqlDbType.Decimal).Value = Trip.pla_amount_extra
            retourcmd.Parameters.Add("@pla_odometer", System.Data.SqlDbType.Decimal).Value = Trip.pla_odometer
            retourcmd.Parameters.Add("@pla_barcode", System.Data.SqlDbType.Text).Value = Barcode

            'voer de opdracht uit
            retourcmd.ExecuteNonQuery()
            ' The affected-row count is ignored, so UPDATED is returned even when no row matched
            ' the trip and vehicle.
            Confirmation.ResultCode = 1
            Confirmation.ResultMessage = "UPDATED"


            ' This flag is set by pla_id alone, without the vehicle condition, and it runs on the
            ' same open connection. A failure here returns -1 even though the main update has
            ' already been committed.
            Try
                tsql = "Update planning set pla_retour_rbs=1 where (pla_id = @pla_id)"
                Dim retourRbsCmd As New SqlClient.SqlCommand(tsql, conn)
                retourRbsCmd.Parameters.Add("@pla_id", System.Data.SqlDbType.Int).Value = Trip.pla_id
                retourRbsCmd.ExecuteNonQuery()
                Confirmation.ResultCode = 1
                Confirmation.ResultMessage = "UPDATED"
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                Return Confirmation
            End Try



        Catch ex As Exception
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        Finally
            ' Closing here runs before the early Returns above take effect, so the ritstaten step
            ' below always opens a second connection.
            conn.Close()
        End Try


        'update rstate
        Dim currentcar As New GarvolioWagen
        ' The vehicle is resolved again from the IMEI. Its ID is concatenated into the SQL as a
        ' number, not passed as a parameter.
        currentcar = CheckImei(CarIMEI)
        Dim conn2 As New SqlClient.SqlConnection
        ' connect to the database
        conn2.ConnectionString = BuildServiceConnectionString()
        tsql = ""
        ' The trip status maps to a ritstaten action: K to 'K', V to 'B' and L to 'L'. W and T
        ' leave tsql empty, and the step is skipped.
        If Trip.pla_status = "K" Then
            tsql = "update ritstaten set lsn_actie = 'K' where lsn_status=0 and lsn_wag_id=" & currentcar.ID
        End If
        If Trip.pla_status = "V" Then
            ' For V, only open rows (lsn_status 0) that also have lsn_route 0 are changed. K and L
            ' change every open row of the vehicle.
            tsql = "update ritstaten set lsn_actie = 'B' where lsn_status=0 and lsn_route=0 and lsn_wag_id=" & currentcar.ID
        End If
        If Trip.pla_status = "L" Then
            tsql = "update ritstaten set lsn_actie = 'L' where lsn_status=0 and lsn_wag_id=" & currentcar.ID
        End If
        ' When this step is skipped, the confirmation keeps the UPDATED result from the planning
        ' update.
        If Len(tsql) > 0 Then
            Try
                conn2.Open()
                Dim cmd As New SqlClient.SqlCommand(tsql, conn2)
                cmd.ExecuteNonQuery()
                ' A successful ritstaten update replaces the message UPDATED with SUCCESS, so K, V
                ' and L calls that reach this point report SUCCESS.
                Confirmation.ResultCode = 1
                Confirmation.ResultMessage = "SUCCESS"

            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                ' Returning here also skips the pending-route check that follows.
                Return Confirmation
            Finally
                'And finally, close the connection 
                conn2.Close()

            End Try
        End If

        'Now look for pending trips
        UpdateGarvolioPendingRoute(Terminal, Logincode, Password)

        'returns the confirmation to the client 
        Return Confirmation

    End Function

    ''' <summary>
    ''' Records a client's action code, version and odometer for the device through UpdateSoapUser.
    ''' It differs from the trip update in its success code: this method returns 0 for success.
    ''' </summary>
    <WebMethod(Description:="Update soap user account by action")> _
    Public Function UpdateGarvolioSoapUserByAction(ByVal Terminal As String, _
                                            ByVal Logincode As String, _
                                            ByVal Password As String, _
                                            ByVal IMEI As String, _
                                            ByVal ActieCode As Integer, _
                                            ByVal Versie As String, _
                                            ByVal Odometer As Double _
                                            ) As GarvolioConfirmation
        Dim Confirmation As New GarvolioConfirmation
        If CheckUser(Terminal, Logincode, Password) = False Then
            'The user is not correct , we return this with a resultcode -1
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "USER NOT FOUND"
            Return Confirmation
        End If
        ' When UpdateSoapUser returns False, execution falls through to the final Return. The
        ' confirmation then carries whatever ResultCode and ResultMessage a new
        ' GarvolioConfirmation holds.
        If UpdateSoapUser(Terminal, Logincode, IMEI, ActieCode, Versie, Odometer) = True Then
            Confirmation.ResultCode = 0
            Confirmation.ResultMessage = "SUCCESS"
            Return Confirmation
        End If
        Return Confirmation
    End Function

    ''' <summary>
    ''' Checks the credentials here, then passes the same credentials on to
    ''' CheckGarvolioExternalInfo. Its response is returned unchanged.
    ''' </summary>
    <WebMethod(Description:="Request trip status information by external id")> _
    Public Function RequestGarvolioTripExternalInfo(ByVal Terminal As String, _
                                            ByVal Logincode As String, _
                                            ByVal Password As String, _
                                            ByVal ExternalTripID As Integer) As GarvolioTripStatusInfoResponse
        Dim Confirmation As New GarvolioTripStatusInfoResponse
        If CheckUser(Terminal, Logincode, Password) = False Then
            'The user is not correct , we return this with a resultcode -1
            Confirmation.Resultcode = -1
            Confirmation.ResultMessage = "USER NOT FOUND"
            Return Confirmation
        End If
        ' The external trip id is passed on as given, with no check for 0 or negative values.
        Return CheckGarvolioExternalInfo(Terminal, Logincode, Password, ExternalTripID)
    End Function

    ''' <summary>
    ''' Marks a trip as deleted by writing a remark. The row stays in planning, and only trips still
    ''' in status W can be marked.
    ''' </summary>
    <WebMethod(Description:="Mark trip for deletion by internal trip id")> _
    Public Function DeleteGarvolioTripByInternalID(ByVal Terminal As String, _
                                            ByVal Logincode As String, _
                                            ByVal Password As String, _
                                            ByVal TripID As Integer) As GarvolioConfirmation
        'Mark a trip for deletion
        Dim Confirmation As New GarvolioConfirmation

        Dim eventlog As String
        Dim eventsource As String
        Dim logline As String
        eventlog = "Taxis Garvolio Soap Server"
        eventsource = "Taxis Garvolio Soap Server"
        ' Logging happens before the credential check, so rejected calls are also written to the
        ' event log.
        logline = "DeleteGarvolioTripByInternalID " + vbNewLine + _
            "Ritnummer: " & TripID & vbNewLine
        If (System.Diagnostics.EventLog.SourceExists(eventsource) = False) Then
            System.Diagnostics.EventLog.CreateEventSource(eventsource, eventlog)
            'registers the source Taxis Garvolio Soap Server within the event log of the same name
        End If
        System.Diagnostics.EventLog.WriteEntry(eventsource, logline, EventLogEntryType.Information, 234)

        Dim conn As New SqlClient.SqlConnection
        Dim tsql As String
        tsql = ""

        ' The connection has not been opened yet, so this early Return leaves nothing to close.
        If CheckUser(Terminal, Logincode, Password) = False Then
            'The user is not correct , we return this with a resultcode -1
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "USER NOT FOUND"
            Return Confirmation
        End If

        conn.ConnectionString = BuildServiceConnectionString()
        ' The integer TripID is concatenated into the SQL. The pla_status='W' condition limits the
        ' change to trips that are still waiting.
        tsql = "update planning set pla_opmerking=@pla_opmerking where pla_status='W' AND pla_id=" & TripID
        Try
            conn.Open()
            Dim cmd As New SqlClient.SqlCommand(tsql, conn)
            ' The remark names the caller's terminal in upper case. For example, terminal "ab12"
            ' produces "(VERWIJDERD DOOR AB12)".
            cmd.Parameters.AddWithValue("@pla_opmerking", "(VERWIJDERD DOOR " + UCase(Terminal) + ")")
            ' The affected-row count is not checked, so an unknown id, or a trip that has left
            ' status W, still returns MARKED and records a transaction.
            cmd.ExecuteNonQuery()
            Confirmation.ResultCode = 0
            Confirmation.ResultMessage = "MARKED"
            ' Action code 93 is recorded only after the UPDATE succeeds. If it throws, the Catch
            ' reports -1 even though the remark is already stored.
            RegisterTransaction(999, 93, "", 0, 0, TripID, 0)
            Return Confirmation

        Catch ex As Exception
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        Finally
            'And finally, close the connection 
            conn.Close()

        End Try
    End Function

    ''' <summary>
    ''' Works like the internal-id variant but matches on pla_extern_ritnummer, so one call marks
    ''' every waiting trip with that external number. TripID is used only for the log entry and the
    ''' transaction record.
    ''' </summary>
    <WebMethod(Description:="Mark trip for deletion by external trip id")> _
    Public Function DeleteGarvolioTripByExternalID(ByVal Terminal As String, _
                                            ByVal Logincode As String, _
                                            ByVal Password As String, _
                                            ByVal TripExternal As Integer, _
                                            ByVal TripID As Integer) As GarvolioConfirmation
        'Mark a trip for deletion by it's external id
        Dim Confirmation As New GarvolioConfirmation

        Dim eventlog As String
        Dim eventsource As String
        Dim logline As String
        eventlog = "Taxis Garvolio Soap Server"
        eventsource = "Taxis Garvolio Soap Server"
        logline = "DeleteGarvolioTripByExternalID " + vbNewLine + _
            "Ritnummer: " & TripID & vbNewLine
        If (System.Diagnostics.EventLog.SourceExists(eventsource) = False) Then
            System.Diagnostics.EventLog.CreateEventSource(eventsource, eventlog)
            'registers the source Taxis Garvolio Soap Server within the event log of the same name
        End If
        System.Diagnostics.EventLog.WriteEntry(eventsource, logline, EventLogEntryType.Information, 234)


        Dim conn As New SqlClient.SqlConnection
        Dim tsql As String
        tsql = ""

        If CheckUser(Terminal, Logincode, Password) = False Then
            'The user is not correct , we return this with a resultcode -1
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "USER NOT FOUND"
            Return Confirmation
        End If
        ' An external number of 0 is refused with NOT ALLOWED, so the call never runs with
        ' pla_extern_ritnummer = 0.
        If TripExternal = 0 Then
            'Not allowe to delete all trips
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "NOT ALLOWED"
            Return Confirmation
        End If

        conn.ConnectionString = BuildServiceConnectionString()
        ' As in the internal-id variant, only rows in status W are changed, and the external
        ' number is concatenated as an integer.
        tsql = "update planning set pla_opmerking=@pla_opmerking where pla_status='W' AND pla_extern_ritnummer=" & TripExternal
        Try
            conn.Open()
            Dim cmd As New SqlClient.SqlCommand(tsql, conn)
            cmd.Parameters.AddWithValue("@pla_opmerking", "(VERWIJDERD DOOR " + UCase(Terminal) + ")")
            cmd.ExecuteNonQuery()
            Confirmation.ResultCode = 0
            Confirmation.ResultMessage = "MARKED"
            ' The external number goes in the argument where the other calls pass an empty string,
            ' and it relies on VB's implicit conversion.
            RegisterTransaction(999, 93, TripExternal, 0, 0, TripID, 0)
            Return Confirmation

        Catch ex As Exception
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        Finally
            'And finally, close the connection 
            conn.Close()

        End Try
    End Function

    ''' <summary>
    ''' Reverse-geocodes a latitude and longitude pair through an HTTP service and copies selected
    ''' XML tag values into a GarvolioGPSLocation. Success returns ResultCode 0; bad credentials, a
    ''' non-200 code or any exception return -1.
    ''' </summary>
    <WebMethod(Description:="Request address from GPS position")> _
    Public Function RequestGarvolioAddressFromGPS(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Latitude As String, ByVal Longitude As String) As GarvolioGPSLocation
        Dim Location As New GarvolioGPSLocation
        If Not CheckUser(Terminal, Logincode, Password) Then
            Location.ResultCode = -1
            Location.ResultMessage = "USER NOT FOUND"
            Return Location
        End If
        Try
            ' The reverse-geocoding server's address is the last line of TaxisGarvolioGeocoder.dat.
            Dim Url As String = BuildServiceConnectionStringCloud("TaxisGarvolioGeocoder") & "?output=xml&q=" & Uri.EscapeDataString(Latitude & "," & Longitude)
            ' A new WebClient performs a blocking GET for each call. Network errors, HTTP errors
            ' and a missing or unreadable address file all land in the Catch below.
            Dim XML As String = New System.Net.WebClient().DownloadString(Url)
            ' The service's own status code sits inside the XML body, so success is judged by the
            ' text "200" in the code tag, not by the HTTP status. The query value is escaped, so
            ' for example "52.1,4.3" is sent as 52.1%2C4.3.
            If XMLGetTAG(XML, "<code>", "</code>") <> "200" Then
                Location.ResultCode = -1
                Location.ResultMessage = "ADDRESS NOT FOUND"
                Return Location
            End If
            With Location
                ' Each field is taken separately by tag text through XMLGetTAG. If the response
                ' holds more than one result, the values all come from whatever XMLGetTAG picks
                ' for each tag.
                .ThoroughfareName = XMLGetTAG(XML, "<ThoroughfareName>", "</ThoroughfareName>")
                .StreetNumber = XMLGetTAG(XML, "<StreetNumber>", "</StreetNumber>")
                .PostalCodeNumber = XMLGetTAG(XML, "<PostalCodeNumber>", "</PostalCodeNumber>")
                .LocalityName = XMLGetTAG(XML, "<LocalityName>", "</LocalityName>")
                .AdministrativeAreaName = XMLGetTAG(XML, "<AdministrativeAreaName>", "</AdministrativeAreaName>")
                .CountryNameCode = XMLGetTAG(XML, "<CountryNameCode>", "</CountryNameCode>")
                .CountryName = XMLGetTAG(XML, "<CountryName>", "</CountryName>")
                .ResultCode = 0
                .ResultMessage = "SUCCESS"
            End With
        Catch ex As Exception
            ' The exception text is returned as ResultMessage. Fields already filled in before the
            ' exception are kept in the returned Location.
            Location.ResultCode = -1
            Location.ResultMessage = ex.Message
        End Try
        Return Location
    End Function

End Class
