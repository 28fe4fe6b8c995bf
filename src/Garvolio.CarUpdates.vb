Imports System.Web.Services.Protocols
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region "Soap Services"

#Region "Trip Functions"
    ''' <summary>
    ''' Only flags a trip; no row is deleted. The caller's dossier must pass CheckDossier for the
    ''' debtor that the portal lookup returns for these credentials, and only then is the trip's
    ''' remark overwritten.
    ''' </summary>
    <WebMethod(Description:="Mark trip for deletion by dossier and trip id ")> _
    Public Function DeleteGarvolioTripFromDossier(ByVal Terminal As String, _
                                                ByVal Logincode As String, _
                                                ByVal Password As String, _
                                                ByVal Dossier As Integer, _
                                                ByVal TripID As Integer) As GarvolioConfirmation

        ' The confirmation is created before the credential check, but a failed check returns a
        ' fresh object instead.
        Dim Confirmation As New GarvolioConfirmation
        ' Credentials are checked before the event log entry, so rejected delete requests leave no
        ' log entry.
        If Not CheckUser(Terminal, Logincode, Password) Then Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "USER NOT FOUND"}

        Dim strMessage As String = String.Empty
        Dim strSource As String = "Taxis Garvolio Soap Server"
        Dim strLog As String = "Taxis Garvolio Soap Server"
        strMessage = "DeleteGarvolioTripFromDossier " & vbCrLf & _
                        "Terminal: " & Terminal & vbCrLf & _
                        "Logincode: " & Logincode & vbCrLf & _
                        "Password: ********" & vbCrLf & _
                        "Trip: " & TripID & vbCrLf & _
                        "Dossier: " & Dossier

        If Not System.Diagnostics.EventLog.SourceExists(strSource) Then
            System.Diagnostics.EventLog.CreateEventSource(strSource, strLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(strSource, strMessage, EventLogEntryType.Information, 234)

        Try
            ' This lookup and CheckDossier sit inside the Try, so an exception from either becomes
            ' a -1 confirmation carrying the exception message.
            Dim aDebiteur As GarvolioPortaal = CheckDebiteurFromPortaal(Logincode, Password)
            If Not CheckDossier(Dossier, aDebiteur.Debiteur) Then
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = "NO AUTORISATION"
                Return Confirmation
            End If
            ' A dossier of zero or below that passes CheckDossier skips the update and ends in the
            ' FAILED answer at the bottom.
            If Dossier > 0 Then
                Dim sqlCon As New SqlConnection
                sqlCon.ConnectionString = BuildServiceConnectionString()
                With sqlCon
                    Dim aSql As String = ""
                    ' The trip must also belong to the dossier through pla_eigenaar. If TripID
                    ' belongs to another dossier, ExecuteNonQuery returns 0, so the caller gets
                    ' ResultCode 0 with FLAGGED, not an error.
                    aSql = "update planning set pla_opmerking='(VERWIJDERD DOOR KLANT)' where pla_id=" & TripID & " and pla_eigenaar=@Dossier"
                    Try
                        .Open()
                        Dim sqlCmd As New SqlCommand(aSql, sqlCon)
                        ' The dossier is bound as a string, while TripID is concatenated into the
                        ' text.
                        sqlCmd.Parameters.AddWithValue("@Dossier", CStr(Dossier))
                        Confirmation.ResultCode = sqlCmd.ExecuteNonQuery
                        Confirmation.ResultMessage = "FLAGGED"
                        Return Confirmation
                    Catch ex As Exception
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        ' The Finally still runs after either Return, so the connection is closed
                        ' on both paths.
                        .Close()
                    End Try
                End With
            End If
        Catch ex As Exception
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        End Try
        ' Reached only when Dossier is zero or below, since every other path has already returned.
        Confirmation.ResultCode = -1
        Confirmation.ResultMessage = "FAILED"
        Return Confirmation
    End Function
#End Region

#Region "Update Functions"
    ''' <summary>
    ''' Records the car's taxi zone on its open driver sheet and answers with a queue position.
    ''' ShowPosition tells the device whether to display it.
    ''' </summary>
    <WebMethod(Description:="Send car zone update and receive zone position from the Taxis Garvolio network")> _
    Public Function UpdateGarvolioCarZoneV2(ByVal Terminal As String, _
                                        ByVal Logincode As String, _
                                        ByVal Password As String, _
                                        ByVal Status As Integer, _
                                        ByVal CarIMEI As String, _
                                        ByVal CarGPS As GarvolioGPS, _
                                        ByVal Zone As Integer) As GarvolioZoneConfirmation
        ' Credentials are checked before logging, so rejected calls are not written to the event
        ' log.
        If Not CheckUser(Terminal, Logincode, Password) Then Return New GarvolioZoneConfirmation With {.Position = 0, .ShowPosition = False, .ResultCode = -1, .ResultMessage = "USER NOT FOUND"}
        Dim strMessage As String = String.Empty
        Dim strSource As String = "Taxis Garvolio Soap Server"
        Dim strLog As String = "Taxis Garvolio Soap Server"
        strMessage = "UpdateGarvolioCarZoneV2 " & vbCrLf & _
                        "Terminal: " & Terminal & vbCrLf & _
                        "Logincode: " & Logincode & vbCrLf & _
                        "Password: ********" & vbCrLf & _
                        "CarIMEI: " & CarIMEI & vbCrLf & _
                        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
                        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
                        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
                        "Zone: " & Zone & vbCrLf & _
                        "Status: " & Status

        If Not System.Diagnostics.EventLog.SourceExists(strSource) Then
            System.Diagnostics.EventLog.CreateEventSource(strSource, strLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(strSource, strMessage, EventLogEntryType.Information, 234)
        ' Uses the same 104 code as the status and pickup calls.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)
        Try
            Dim Wagen As New GarvolioWagen
            Dim Confirmation As New GarvolioZoneConfirmation
            ' Read before the IMEI check. Only a value of 1 turns ShowPosition on.
            Dim aShowZonePosition As Integer = CheckShowZone()
            Wagen = CheckImei(CarIMEI)
            If Wagen.ID > 0 Then
                Dim sqlCon As New SqlConnection
                sqlCon.ConnectionString = BuildServiceConnectionString()
                With sqlCon
                    Dim aSql As String = ""
                    ' Only sheets with lsn_status 0 for this car are touched. With no open sheet
                    ' the update affects 0 rows, and the caller still gets SUCCESS with ResultCode
                    ' 0.
                    aSql = "update ritstaten set lsn_taxizone = " & Zone & ", lsn_taxizone_tijd = getdate() where lsn_status=0 and lsn_wag_id=" & Wagen.ID
                    Try
                        .Open()
                        Dim sqlCmd As New SqlCommand(aSql, sqlCon)
                        ' The position is computed before the update below executes. A counter of
                        ' 3 gives position 4. If CheckZoneCounter throws, the Catch resets the
                        ' answer to position 0 and -1.
                        Confirmation.Position = CheckZoneCounter(Zone) + 1
                        Confirmation.ShowPosition = (aShowZonePosition = 1)
                        Confirmation.ResultCode = sqlCmd.ExecuteNonQuery
                        Confirmation.ResultMessage = "SUCCESS"
                        Return Confirmation
                    Catch ex As Exception
                        Confirmation.Position = 0
                        Confirmation.ShowPosition = False
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        .Close()
                    End Try
                End With
            Else
                Confirmation.Position = 0
                Confirmation.ShowPosition = False
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = "NO AUTORISATION"
                Return Confirmation
            End If
        Catch ex As Exception
            ' A new object is built here because Confirmation is scoped inside the Try.
            Return New GarvolioZoneConfirmation With {.Position = 0, .ShowPosition = False, .ResultCode = -1, .ResultMessage = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Marks a chat message as processed and adds a status row for the car. The Status argument
    ''' selects that row's code.
    ''' </summary>
    <WebMethod(Description:="Send chat update to the Taxis Garvolio network")> _
    Public Function UpdateGarvolioChatMessage(ByVal Terminal As String, _
                                            ByVal Logincode As String, _
                                            ByVal Password As String, _
                                            ByVal Status As Integer, _
                                            ByVal CarIMEI As String, _
                                            ByVal CarGPS As GarvolioGPS, _
                                            ByVal MessageID As Integer) As GarvolioConfirmation
        If Not CheckUser(Terminal, Logincode, Password) Then Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "USER NOT FOUND"}
        Dim strMessage As String = String.Empty
        Dim strSource As String = "Taxis Garvolio Soap Server"
        Dim strLog As String = "Taxis Garvolio Soap Server"
        strMessage = "UpdateGarvolioChatMessage " & vbCrLf & _
                        "Terminal: " & Terminal & vbCrLf & _
                        "Logincode: " & Logincode & vbCrLf & _
                        "Password: ********" & vbCrLf & _
                        "CarIMEI: " & CarIMEI & vbCrLf & _
                        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
                        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
                        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
                        "Chat ID: " & MessageID
        If Not System.Diagnostics.EventLog.SourceExists(strSource) Then
            System.Diagnostics.EventLog.CreateEventSource(strSource, strLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(strSource, strMessage, EventLogEntryType.Information, 234)
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)
        Try
            Dim Wagen As New GarvolioWagen
            Dim Confirmation As New GarvolioConfirmation
            Wagen = CheckImei(CarIMEI)
            If Wagen.ID > 0 Then
                Dim sqlCon As New SqlConnection
                sqlCon.ConnectionString = BuildServiceConnectionString()
                With sqlCon
                    Dim aSql As String = ""
                    ' The message is matched by bbo_id alone. A MessageID that matches no row
                    ' gives ResultCode 0, and the method still goes on to the status insert.
                    aSql = "update berichtenbox set bbo_verwerkt=1, bbo_verwerking=getdate() where bbo_id=" & MessageID
                    Try
                        .Open()
                        Dim sqlCmd As New SqlCommand(aSql, sqlCon)
                        Confirmation.ResultCode = sqlCmd.ExecuteNonQuery
                        ' There is no Return on success, so this row count is overwritten by the
                        ' insert below.
                        Confirmation.ResultMessage = "SUCCESS"
                    Catch ex As Exception
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        .Close()
                    End Try
                    ' 97 is the default. Status 1 gives 96 and status 2 gives 95; any other value
                    ' keeps 97.
                    Dim aStatus As Integer = 97
                    If Status = 1 Then aStatus = 96
                    If Status = 2 Then aStatus = 95
                    ' Unlike the rows from SendGarvolioCarStatus, this row has no trip number. It
                    ' sets mel_actief to 1 and carries the remark 'Chatbericht'.
                    aSql = "insert into StatusMeldingen (mel_type, mel_status, mel_wagen, mel_chauffeur, mel_actief, mel_opmerking) values (1, " & aStatus & "," & Wagen.ID & ",0, 1,'Chatbericht')"
                    Try
                        .Open()
                        Dim sqlCmd As New SqlCommand(aSql, sqlCon)
                        Confirmation.ResultCode = sqlCmd.ExecuteNonQuery
                        Confirmation.ResultMessage = "SUCCESS"
                        ' The final ResultCode is the row count of this insert, not of the
                        ' berichtenbox update.
                        Return Confirmation
                    Catch ex As Exception
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        .Close()
                    End Try
                End With
            Else
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = "NO AUTORISATION"
                Return Confirmation
            End If
        Catch ex As Exception
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure proc_routestatus_controle for the car that CheckTerminalInfo links
    ''' to the terminal. UpdateGarvolioDriverStatus calls it for several driver statuses.
    ''' </summary>
    <WebMethod(Description:="Update pending route status on Taxis Garvolio server")> _
    Public Function UpdateGarvolioPendingRoute(ByVal Terminal As String, _
                                            ByVal Logincode As String, _
                                            ByVal Password As String) As GarvolioConfirmation
        ' Unlike the other methods, this one writes no event log entry and makes no UpdateSoapUser
        ' call.
        If Not CheckUser(Terminal, Logincode, Password) Then Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "USER NOT FOUND"}

        ' This lookup lies outside the Try, so its exceptions reach the caller. Inside
        ' UpdateGarvolioDriverStatus, the SD1, PAU and VIR calls and the last call at the end are
        ' not wrapped in a Try.
        Dim aTerminal As GarvolioTerminal = CheckTerminalInfo(Terminal, Logincode, Password)
        Dim Confirmation As New GarvolioConfirmation
        Dim sqlCon As New SqlConnection
        Dim sqlCmd As New SqlCommand

        Try
            With sqlCon
                sqlCon.ConnectionString = BuildServiceConnectionString()
                Dim Proc As String = "proc_routestatus_controle"
                .Open()
                sqlCmd = New SqlCommand
                With sqlCmd
                    .Connection = sqlCon
                    .CommandType = CommandType.StoredProcedure
                    ' Fifteen seconds before the command times out and the Catch returns -1.
                    .CommandTimeout = 15
                    .CommandText = Proc
                End With
                With sqlCmd
                    .Parameters.AddWithValue("@WAGEN", aTerminal.Wagen)
                    ' For a procedure, ExecuteNonQuery returns -1 when no row counts are reported.
                    ' A successful run can then carry the same ResultCode as a failure, and only
                    ' the message tells them apart.
                    Confirmation.ResultCode = .ExecuteNonQuery
                End With
                ' The trailing space makes this message differ from the plain "SUCCESS" of the
                ' other methods.
                Confirmation.ResultMessage = "SUCCESS "
                Return Confirmation
            End With
        Catch ex As Exception
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        Finally
            ' Closing is allowed even when Open never ran, so the Finally is harmless on early
            ' failures.
            sqlCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Logs the request, checks credentials and records the status code through UpdateSoapUser. It
    ''' then stores a GPS row and hands off by DriverStatus: ZON to the zone update, INS to the
    ''' pickup, SPR to the status-1 path, and every other code to Dienst.
    ''' </summary>
    <WebMethod(Description:="Update driver status on Taxis Garvolio server")> _
    Public Function UpdateGarvolioDriverStatus(ByVal Terminal As String, _
                                    ByVal Logincode As String, _
                                    ByVal Password As String, _
                                    ByVal CarIMEI As String, _
                                    ByVal CarGPS As GarvolioGPS, _
                                    ByVal DriverStatus As String, _
                                    ByVal DriverID As Integer) As GarvolioConfirmation

        ' These defaults are overwritten on every path that gets past the GPS insert, so FAILED is
        ' never what the caller receives.
        Dim Confirmation As New GarvolioConfirmation
        Confirmation.ResultCode = -1
        Confirmation.ResultMessage = "FAILED"
        Dim strMessage As String = String.Empty
        Dim strSource As String = "Taxis Garvolio Soap Server"
        Dim strLog As String = "Taxis Garvolio Soap Server"
        strMessage = "UpdateGarvolioDriverStatus " & vbCrLf & _
                        "Terminal: " & Terminal & vbCrLf & _
                        "Logincode: " & Logincode & vbCrLf & _
                        "Password: ********" & vbCrLf & _
                        "CarIMEI: " & CarIMEI & vbCrLf & _
                        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
                        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
                        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
                        "Driver status: " & DriverStatus & vbCrLf & _
                        "Driver ID: " & DriverID

        If Not System.Diagnostics.EventLog.SourceExists(strSource) Then
            System.Diagnostics.EventLog.CreateEventSource(strSource, strLog)
        End If
        ' This method logs before checking credentials, so rejected calls are recorded too.
        System.Diagnostics.EventLog.WriteEntry(strSource, strMessage, EventLogEntryType.Information, 234)

        If Not CheckUser(Terminal, Logincode, Password) Then Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "USER NOT FOUND"}
        ' The codes written are: OD1 1, SD1 2, PAU 105, PST 106, ALA 107, SPR 108, ZON and INS
        ' 109, and VIR 110.
        If DriverStatus = "OD1" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 1, SoapServerVersion, 0)
        If DriverStatus = "SD1" Then
            ' This result is replaced by the GPS insert's outcome below, so a pending-route
            ' failure does not reach the caller here.
            Confirmation = UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
            UpdateSoapUser(Terminal, Logincode, CarIMEI, 2, SoapServerVersion, 0)
        End If
        If DriverStatus = "PAU" Then
            Confirmation = UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
            UpdateSoapUser(Terminal, Logincode, CarIMEI, 105, SoapServerVersion, 0)
        End If
        If DriverStatus = "PST" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 106, SoapServerVersion, 0)
        If DriverStatus = "ALA" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 107, SoapServerVersion, 0)

        Dim sqlCon As New SqlConnection
        sqlCon.ConnectionString = BuildServiceConnectionString()
        With sqlCon
            Dim aSql As String = ""
            ' DriverStatus itself is stored as gps_statuscode. SPR and VIR then call
            ' SendGarvolioCarStatus, which inserts its own GPS row with code ATU, so each of those
            ' calls leaves two GPS rows.
            aSql = "insert into gps (gps_imei, gps_latitude, gps_longitude, gps_snelheid, gps_datum_utc, gps_statuscode, gos_bdr_id, gps_versie) VALUES (@Imei, @Latitude , @Longitude , @Speed , getutcdate(), @Status, (select top 1 wag_bdr_id from wagens where wag_imei=@Imei),'PI-01')"
            Try
                .Open()
                Dim sqlCmd As New SqlCommand(aSql, sqlCon)
                sqlCmd.Parameters.Add("@Imei", SqlDbType.NVarChar).Value = If(CarIMEI, "")
                sqlCmd.Parameters.Add("@Status", SqlDbType.NVarChar).Value = If(DriverStatus, "")
                sqlCmd.Parameters.Add("@Latitude", SqlDbType.Decimal).Value = CarGPS.Latitude
                sqlCmd.Parameters.Add("@Longitude", SqlDbType.Decimal).Value = CarGPS.Longitude
                sqlCmd.Parameters.Add("@Speed", SqlDbType.Int).Value = CarGPS.Speed
                sqlCmd.ExecuteNonQuery()
                ' ResultCode is 0 whatever the row count.
                Confirmation.ResultCode = 0
                Confirmation.ResultMessage = "SUCCESS"
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                ' A failed GPS insert ends the call before any dispatch by DriverStatus.
                Return Confirmation
            Finally
                .Close()
            End Try
        End With
        If DriverStatus = "SPR" Then
            UpdateSoapUser(Terminal, Logincode, CarIMEI, 108, SoapServerVersion, 0)
            ' Status 1 with trip 0 writes the raw status row plus the derived 1000 row. It also
            ' logs again and records code 104 after the 108 above.
            Confirmation = SendGarvolioCarStatus(Terminal, Logincode, Password, 1, CarIMEI, CarGPS, 0)
        End If

        If DriverStatus = "VIR" Then
            UpdateSoapUser(Terminal, Logincode, CarIMEI, 110, SoapServerVersion, 0)
            Confirmation = UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
            ' Status 22 has no derived row, so only the raw row is added. This result replaces the
            ' pending-route result.
            Confirmation = SendGarvolioCarStatus(Terminal, Logincode, Password, 22, CarIMEI, CarGPS, 0)
        End If


        ' DriverID is passed where the zone is expected, with status 21.
        If DriverStatus = "ZON" Then
            Try
                UpdateSoapUser(Terminal, Logincode, CarIMEI, 109, SoapServerVersion, 0)
                Return UpdateGarvolioCarZone(Terminal, Logincode, Password, 21, CarIMEI, CarGPS, DriverID)
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                Return Confirmation
            End Try
        ElseIf DriverStatus = "INS" Then 'Instap
            Try
                Confirmation = UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
                UpdateSoapUser(Terminal, Logincode, CarIMEI, 109, SoapServerVersion, 0)
                Return SendGarvolioPickup(Terminal, Logincode, Password, 21, CarIMEI, CarGPS, DriverID)
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                Return Confirmation
            End Try
        ElseIf Not DriverStatus = "SPR" And Not DriverStatus = "ZON" And Not DriverStatus = "INS" Then
            Try
                ' Dienst gets the IMEI, the driver ID and the raw status code, with 0 as the last
                ' argument.
                Return Dienst(CarIMEI, DriverID, DriverStatus, 0)
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                Return Confirmation
            End Try
        End If

        ' Only SPR reaches this point. The pending route runs a second time, but its result is
        ' ignored, and the SendGarvolioCarStatus confirmation is returned.
        UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
        Return Confirmation

    End Function
#End Region

#End Region

End Class
