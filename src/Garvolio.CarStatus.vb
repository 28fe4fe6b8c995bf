' Implements four SOAP web methods of the Garvolio service. Each method first checks the caller's
' credentials with CheckUser and reports failure as a GarvolioConfirmation with ResultCode -1 and
' a message, not as an exception. A car status report writes rows to StatusMeldingen and one row
' to gps. A pickup report geocodes the car's position, creates a trip through InsertGarvolioTrip,
' and links that trip to the driver's sheet in planning and ritstaten. The status, registration
' and pickup methods log each request to the Windows event log under one fixed source, and each
' statement reuses a single SqlConnection that is opened and closed around it.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.Math
Imports System.Web
Imports System.Data
Imports System.Data.Odbc
Imports System.ServiceModel
Imports System.Data.Common
Imports System.Web.Services.Description
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Records a car status report. Credentials are checked before anything is logged, so a
    ''' rejected login leaves no event log entry. On success, ResultCode holds the row count of the
    ''' last statement run, which is the gps insert. CarGPS is read while building the log text,
    ''' outside any Try, so a Nothing CarGPS raises an exception to the SOAP caller instead of
    ''' returning a confirmation.
    ''' </summary>
    <WebMethod(Description:="Send new car status to the Taxis Garvolio network")> _
    Public Function SendGarvolioCarStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal TripID As Integer) As GarvolioConfirmation
        ' A failed credential check returns -1 with "USER NOT FOUND" before any logging,
        ' UpdateSoapUser call or database write.
        If Not CheckUser(Terminal, Logincode, Password) Then
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return Confirmation

        End If
        Dim sSource As String
        Dim sLog As String
        Dim sEvent As String
        ' Every event log entry written in this file uses event ID 234 and the same source and log
        ' name.
        Dim iEventID As Integer = 234

        sSource = "Taxis Garvolio Soap Server"
        sLog = "Taxis Garvolio Soap Server"
        ' The password is written as a fixed mask, and the other fields are concatenated as
        ' received; numeric GPS values are converted to text with the server's culture settings.
        sEvent = "SendGarvolioCarStatus " & vbCrLf & "Terminal: " & Terminal & vbCrLf + "Logincode: " + Logincode & vbCrLf + _
                    "Password: ********" & vbCrLf + _
                    "CarIMEI: " & CarIMEI & vbCrLf + _
                    "GPS Latitude: " & CarGPS.Latitude & vbCrLf + _
                    "GPS Longitude: " & CarGPS.Longitude & vbCrLf + _
                    "GPS Speed: " & CarGPS.Speed & vbCrLf + _
                    "Trip ID: " & TripID

        ' CreateEventSource fails if the source already exists, so it is created only on the first
        ' call that finds it missing; creating a source usually needs administrative rights on the
        ' server.
        If Not System.Diagnostics.EventLog.SourceExists(sSource) Then
            System.Diagnostics.EventLog.CreateEventSource(sSource, sLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(sSource, sEvent, EventLogEntryType.Information, iEventID)
        ' This runs before the IMEI lookup, so activity is recorded even for a device whose IMEI
        ' CheckImei rejects.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim Wagen As New GarvolioWagen
            Dim Confirmation As New GarvolioConfirmation
            ' Only a Wagen.ID above zero counts as a known car; any other value skips all inserts
            ' and returns "NO AUTORISATION".
            Wagen = CheckImei(CarIMEI)
            If Wagen.ID > 0 Then
                Dim sConn As New SqlConnection()
                sConn.ConnectionString = BuildServiceConnectionString()
                ' Each statement below reopens this one connection; the Close in every Finally is
                ' what lets the next Open succeed.
                Dim SqlStr As String = ""

                ' Status, TripID and Wagen.ID are Integers, so concatenating them gives plain
                ' numeric literals. For example, Status 3, TripID 5012 and car 17 give VALUES (1,
                ' 3,5012,17,0,'').
                SqlStr = "insert into StatusMeldingen (mel_type, mel_status, mel_ritnummer, mel_wagen, mel_chauffeur, mel_opmerking) VALUES (1, " & Status & "," & TripID & "," & Wagen.ID & ",0,'')"
                Try
                    sConn.Open()
                    ' ResultCode takes the affected row count here, and each later statement
                    ' overwrites it.
                    Confirmation.ResultCode = New SqlCommand(SqlStr, sConn).ExecuteNonQuery
                    Confirmation.ResultMessage = "SUCCESS"
                Catch ex As Exception
                    Confirmation.ResultCode = -1
                    Confirmation.ResultMessage = ex.Message
                    ' The Finally still closes the connection on this early return. Rows inserted
                    ' by earlier statements stay in place because the statements run without a
                    ' transaction.
                    Return Confirmation
                Finally
                    sConn.Close()
                End Try

                ' A status of 1 adds a second StatusMeldingen row with status 1000 for the same
                ' trip and car. Status 1, 2 and 7–9 have disjoint conditions, so at most one extra
                ' row is written per call.
                If Status = 1 Then
                    SqlStr = "insert into StatusMeldingen (mel_type, mel_status, mel_ritnummer, mel_wagen, mel_chauffeur, mel_opmerking) VALUES (1, 1000," & TripID & "," & Wagen.ID & ",0,'')"
                    Try
                        sConn.Open()
                        Confirmation.ResultCode = New SqlCommand(SqlStr, sConn).ExecuteNonQuery
                        Confirmation.ResultMessage = "SUCCESS"
                    Catch ex As Exception
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        sConn.Close()
                    End Try
                End If

                ' Example: Status 2 on trip 5012 leaves two rows, one with status 2 and one with
                ' status 1001.
                If Status = 2 Then
                    SqlStr = "insert into StatusMeldingen (mel_type, mel_status, mel_ritnummer, mel_wagen, mel_chauffeur, mel_opmerking) VALUES (1, 1001," & TripID & "," & Wagen.ID & ",0,'')"
                    Try
                        sConn.Open()
                        Confirmation.ResultCode = New SqlCommand(SqlStr, sConn).ExecuteNonQuery
                        Confirmation.ResultMessage = "SUCCESS"
                    Catch ex As Exception
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        sConn.Close()
                    End Try
                End If

                ' VB's Or evaluates all three comparisons, which makes no difference for plain
                ' integers; statuses 7, 8 and 9 all add a row with status 1003.
                If Status = 7 Or Status = 8 Or Status = 9 Then
                    SqlStr = "insert into StatusMeldingen (mel_type, mel_status, mel_ritnummer, mel_wagen, mel_chauffeur, mel_opmerking) VALUES (1, 1003," & TripID & "," & Wagen.ID & ",0,'')"
                    Try
                        sConn.Open()
                        Confirmation.ResultCode = New SqlCommand(SqlStr, sConn).ExecuteNonQuery
                        Confirmation.ResultMessage = "SUCCESS"
                    Catch ex As Exception
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        sConn.Close()
                    End Try
                End If

                ' Set activity code
                Dim ActionCode As String = "ATU"
                ' The status values tested here are all different, so at most one If matches. Any
                ' other status, including 1, 2 and 7–9, keeps the default "ATU".
                If Status = 4 Then
                    ActionCode = "TRA"
                End If
                If Status = 15 Then
                    ActionCode = "ACC"
                End If
                If Status = 6 Then
                    ActionCode = "ALA"
                End If
                If Status = 16 Then
                    ActionCode = "AMB"
                End If
                If Status = 17 Then
                    ActionCode = "CWA"
                End If
                If Status = 18 Then
                    ActionCode = "CWO"
                End If
                If Status = 19 Then
                    ActionCode = "SET"
                End If
                If Status = 20 Then
                    ActionCode = "RES"
                End If

                ' ActionCode is concatenated into the SQL, but it can only hold one of the fixed
                ' literals set above; the IMEI and GPS values are bound as parameters.
                ' gps_datum_utc comes from the database server's UTC clock. gos_bdr_id comes from
                ' the first wagens row with the same IMEI, and becomes NULL if no row matches.
                SqlStr = "insert into gps (gps_imei, gps_latitude, gps_longitude, gps_snelheid, gps_datum_utc, gps_statuscode, gos_bdr_id, gps_versie) VALUES (@IMEI, " & _
                        "@Latitude , @Longitude , @Speed , getutcdate(), '" & ActionCode & "', (select top 1 wag_bdr_id from wagens where wag_imei=@IMEI),'PI-01')"
                Try
                    sConn.Open()
                    Dim NewRecord As New SqlCommand(SqlStr, sConn)
                    ' A Nothing IMEI is bound as an empty string, so the subquery then looks for
                    ' wag_imei = ''.
                    NewRecord.Parameters.Add("@IMEI", SqlDbType.NVarChar).Value = If(CarIMEI, "")
                    NewRecord.Parameters.Add("@Latitude", SqlDbType.Decimal).Value = CarGPS.Latitude
                    NewRecord.Parameters.Add("@Longitude", SqlDbType.Decimal).Value = CarGPS.Longitude
                    NewRecord.Parameters.Add("@Speed", SqlDbType.Int).Value = CarGPS.Speed
                    Confirmation.ResultCode = NewRecord.ExecuteNonQuery
                    Confirmation.ResultMessage = "SUCCESS"
                Catch ex As Exception
                    Confirmation.ResultCode = -1
                    Confirmation.ResultMessage = ex.Message
                    Return Confirmation
                Finally
                    sConn.Close()
                End Try
                ' Reached only when every insert succeeded; the caller sees only the gps insert's
                ' row count.
                Return Confirmation
            Else
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = "NO AUTORISATION"
                Return Confirmation
            End If
        Catch ex As Exception
            Dim Confirmation As New GarvolioConfirmation
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        End Try
    End Function

    ''' <summary>
    ''' Records a device activation request. Unlike the other methods, it logs the request before
    ''' checking credentials, so rejected attempts are logged too. After a successful check it calls
    ''' UpdateSoapUser, writes a second log entry and returns 0 with "SUCCESS"; nothing else is
    ''' written to the database here.
    ''' </summary>
    <WebMethod(Description:="Send mobile device activation request to Taxis Garvolio network")> _
    Public Function SendGarvolioDeviceRegistration(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal GSM As String, ByVal IMEI As String) As GarvolioConfirmation
        Dim sSource As String
        Dim sLog As String
        Dim sEvent As String
        Dim iEventID As Integer = 234

        sSource = "Taxis Garvolio Soap Server"
        sLog = "Taxis Garvolio Soap Server"
        sEvent = "SendGarvolioDeviceRegistration " & vbCrLf & "Terminal: " & Terminal & vbCrLf + "Logincode: " + Logincode & vbCrLf + _
                    "Password: ********" & vbCrLf + _
                    "CarIMEI: " & IMEI & vbCrLf + _
                    "GSM: " & GSM

        If Not System.Diagnostics.EventLog.SourceExists(sSource) Then
            System.Diagnostics.EventLog.CreateEventSource(sSource, sLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(sSource, sEvent, EventLogEntryType.Information, iEventID)
        Dim Confirmation As New GarvolioConfirmation
        ' The confirmation is created before the check and returned with -1 and "USER NOT FOUND"
        ' when the credentials fail.
        If Not CheckUser(Terminal, Logincode, Password) Then
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return Confirmation

        End If

        ' GSM goes in the argument position where the status and pickup methods pass
        ' SoapServerVersion, and the code 103 is used here where they pass 104.
        UpdateSoapUser(Terminal, Logincode, IMEI, 103, GSM, 0)

        sSource = "Taxis Garvolio Soap Server"
        sLog = "Taxis Garvolio Soap Server"
        ' The second entry holds the same data as the first, with the GSM line placed before the
        ' IMEI line.
        sEvent = "SendGarvolioDeviceRegistration " & vbCrLf & "Terminal: " & Terminal & vbCrLf + "Logincode: " + Logincode & vbCrLf + _
                    "Password: ********" & vbCrLf + _
                    "GSM: " & GSM & vbCrLf + "IMEI: " & IMEI

        If Not System.Diagnostics.EventLog.SourceExists(sSource) Then
            System.Diagnostics.EventLog.CreateEventSource(sSource, sLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(sSource, sEvent, EventLogEntryType.Information, iEventID)

        Try
            With Confirmation
                .ResultCode = 0
                .ResultMessage = "SUCCESS"
            End With
        Catch ex As Exception
            With Confirmation
                .ResultCode = -1
                .ResultMessage = ex.Message
            End With
        End Try
        Return Confirmation
    End Function

    ''' <summary>
    ''' Registers a passenger pickup as a new trip. The car is looked up by IMEI, and its driver
    ''' sheet and a geocoded address for the GPS position are fetched. A planning record is built
    ''' and passed to InsertGarvolioTrip, and the newest trip for that car is then tied to the
    ''' driver sheet in planning and ritstaten. Each step that fails returns -1 at once, without
    ''' undoing the steps before it.
    ''' </summary>
    <WebMethod(Description:="Register customer pickup on the Taxis Garvolio network")> _
    Public Function SendGarvolioPickup(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal Zone As Integer) As GarvolioConfirmation
        If Not CheckUser(Terminal, Logincode, Password) Then
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return Confirmation
        End If
        Dim sSource As String
        Dim sLog As String
        Dim sEvent As String
        Dim iEventID As Integer = 234

        sSource = "Taxis Garvolio Soap Server"
        sLog = "Taxis Garvolio Soap Server"
        sEvent = "SendGarvolioPickup " & vbCrLf & "Terminal: " & Terminal & vbCrLf + "Logincode: " + Logincode & vbCrLf + _
                    "Password: ********" & vbCrLf + _
                    "CarIMEI: " & CarIMEI & vbCrLf + _
                    "GPS Latitude: " & CarGPS.Latitude & vbCrLf + _
                    "GPS Longitude: " & CarGPS.Longitude & vbCrLf + _
                    "GPS Speed: " & CarGPS.Speed & vbCrLf + _
                    "Zone: " & Zone

        If Not System.Diagnostics.EventLog.SourceExists(sSource) Then
            System.Diagnostics.EventLog.CreateEventSource(sSource, sLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(sSource, sEvent, EventLogEntryType.Information, iEventID)
        ' Same activity recording as the status method, also made before the IMEI is validated.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim Wagen As New GarvolioWagen
            Dim Confirmation As New GarvolioConfirmation
            Wagen = CheckImei(CarIMEI)
            If Wagen.ID > 0 Then
                Try

                    Dim DriverSheet As New GarvolioDriverSheetInfo
                    ' lsn_chf_id supplies the trip's driver below, and lsn_id is used in both
                    ' updates at the end.
                    DriverSheet = CheckDriverSheetInfoByCarNumber(Wagen.ID)

                    Dim GarvolioGeoCoded As New GarvolioGPSLocation
                    ' The same credentials are passed on to the geocoding call.
                    GarvolioGeoCoded = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)
                    ' Only -1 stops the pickup; any other code continues with whatever address
                    ' fields the geocoder returned.
                    If GarvolioGeoCoded.ResultCode = -1 Then
                        Confirmation.ResultCode = GarvolioGeoCoded.ResultCode
                        Confirmation.ResultMessage = GarvolioGeoCoded.ResultMessage
                        Return Confirmation
                    End If

                    Dim sConn As New SqlConnection()
                    sConn.ConnectionString = BuildServiceConnectionString()

                    Dim GarvolioPlanning As New GarvolioPlanning
                    ' Fields assigned after InitGarvolioPlanning override whatever it set.
                    GarvolioPlanning = InitGarvolioPlanning(GarvolioPlanning)
                    ' The company id is fixed to 1 here. The GPS insert in the status method
                    ' instead takes it from wagens.
                    GarvolioPlanning.pla_bdr_id = 1
                    GarvolioPlanning.pla_ophstraat = GarvolioGeoCoded.ThoroughfareName
                    GarvolioPlanning.pla_ophstad = GarvolioGeoCoded.LocalityName
                    GarvolioPlanning.pla_ophpostcode = GarvolioGeoCoded.PostalCodeNumber
                    GarvolioPlanning.pla_wagen = Wagen.ID
                    GarvolioPlanning.pla_txtext_ontvanger = Terminal
                    ' All four timestamps use DateTime.Now, the web server's local time, while the
                    ' GPS insert uses the database server's UTC time.
                    GarvolioPlanning.pla_tijdstip_toewijzen = DateTime.Now
                    GarvolioPlanning.pla_tijdstip_bestemmen = DateTime.Now
                    GarvolioPlanning.pla_rc = 0
                    GarvolioPlanning.pla_bedrag = 0
                    GarvolioPlanning.pla_datum = DateTime.Now
                    GarvolioPlanning.pla_tijdstip = DateTime.Now
                    ' Coordinates are stored only when Wagen.GPS is exactly 1; any other value
                    ' stores 0.0 for both.
                    If Wagen.GPS = 1 Then
                        GarvolioPlanning.pla_oph_latitude = CarGPS.Latitude
                        GarvolioPlanning.pla_oph_longitude = CarGPS.Longitude
                    Else
                        GarvolioPlanning.pla_oph_latitude = 0.0
                        GarvolioPlanning.pla_oph_longitude = 0.0
                    End If
                    GarvolioPlanning.pla_lopers = 1
                    GarvolioPlanning.pla_opmerking = "Instaprit"
                    GarvolioPlanning.pla_begeleiding = 0
                    GarvolioPlanning.pla_uzovi = 0
                    GarvolioPlanning.pla_van = 0
                    ' Status "K" matches the lsn_actie 'K' written to ritstaten at the end.
                    GarvolioPlanning.pla_status = "K"
                    GarvolioPlanning.pla_oph_land = GarvolioGeoCoded.CountryNameCode
                    GarvolioPlanning.pla_soortrit = "S"
                    GarvolioPlanning.pla_soortvervoer = "P"
                    GarvolioPlanning.pla_soortwagen = "T"
                    GarvolioPlanning.pla_voorin = 0
                    GarvolioPlanning.pla_reiziger = 0
                    GarvolioPlanning.pla_extern = 0
                    GarvolioPlanning.pla_extern_ritnummer = 0
                    GarvolioPlanning.pla_rollers = 0
                    GarvolioPlanning.pla_km_sqr = 0
                    GarvolioPlanning.pla_taxis = 0
                    ' The driver comes from the car's current sheet, not from the caller.
                    GarvolioPlanning.pla_chauffeur = DriverSheet.lsn_chf_id
                    GarvolioPlanning.pla_soap_status = 0

                    ' Confirmation is replaced with the object InsertGarvolioTrip returns. Only a
                    ' ResultCode of -1 stops the flow; any other code continues to the updates.
                    Confirmation = InsertGarvolioTrip(Terminal, Logincode, Password, GarvolioPlanning)
                    If Confirmation.ResultCode = -1 Then
                        Return Confirmation
                    End If
                    sSource = "Taxis Garvolio Soap Server"
                    sLog = "Taxis Garvolio Soap Server"
                    sEvent = "InsertGarvolioTrip " & vbCrLf & "Terminal: " & Terminal & vbCrLf + "Logincode: " + Logincode & vbCrLf + _
                                "Password: ********" & vbCrLf + _
                                "CarIMEI: " & CarIMEI & vbCrLf + _
                                "GPS Latitude: " & CarGPS.Latitude & vbCrLf + _
                                "GPS Longitude: " & CarGPS.Longitude & vbCrLf + _
                                "GPS Speed: " & CarGPS.Speed & vbCrLf + _
                                "Street: " & GarvolioPlanning.pla_ophstraat

                    If Not System.Diagnostics.EventLog.SourceExists(sSource) Then
                        System.Diagnostics.EventLog.CreateEventSource(sSource, sLog)
                    End If
                    ' This second log entry is written only after the trip insert did not report
                    ' -1.
                    System.Diagnostics.EventLog.WriteEntry(sSource, sEvent, EventLogEntryType.Information, iEventID)

                    Dim SqlStr As String = ""
                    ' The latest pla_id for this car is taken to be the trip InsertGarvolioTrip
                    ' just created. Another trip inserted for the same car in between would be
                    ' updated instead.
                    SqlStr = "update planning set pla_lsn = " & DriverSheet.lsn_id & " where pla_id = (select max(pla_id) As waarde from planning where pla_wagen=" & Wagen.ID & ")"
                    ' Example: sheet 88 and car 17 give "update planning set pla_lsn = 88 where
                    ' pla_id = (select max(pla_id) … where pla_wagen=17)".
                    Try
                        sConn.Open()
                        Confirmation.ResultCode = New SqlCommand(SqlStr, sConn).ExecuteNonQuery
                        Confirmation.ResultMessage = "SUCCESS"
                    Catch ex As Exception
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        sConn.Close()
                    End Try

                    ' This repeats the same max(pla_id) subquery, so the sheet points at the trip
                    ' just updated unless another trip for the car lands between the two
                    ' statements.
                    SqlStr = "update ritstaten set lsn_actie = 'K', lsn_rit = (select max(pla_id) As waarde from planning where pla_wagen=" & Wagen.ID & ") where lsn_id = " & DriverSheet.lsn_id
                    Try
                        sConn.Open()
                        Confirmation.ResultCode = New SqlCommand(SqlStr, sConn).ExecuteNonQuery
                        Confirmation.ResultMessage = "SUCCESS"
                        ' A successful pickup returns here with the row count of the ritstaten
                        ' update; the Finally closes the connection first.
                        Return Confirmation
                    Catch ex As Exception
                        Confirmation.ResultCode = -1
                        Confirmation.ResultMessage = ex.Message
                        Return Confirmation
                    Finally
                        sConn.Close()
                    End Try

                Catch ex As Exception
                    ' Catches failures in the driver-sheet lookup, geocoding, planning setup and
                    ' trip insert, which all run inside this inner Try.
                    Confirmation.ResultCode = -1
                    Confirmation.ResultMessage = ex.Message
                    Return Confirmation
                End Try

                Return Confirmation
            Else
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = "NO AUTORISATION"
                Return Confirmation
            End If
        Catch ex As Exception
            Dim Confirmation As New GarvolioConfirmation
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        End Try
    End Function

    ''' <summary>
    ''' Credentials that fail CheckUser give "USER NOT FOUND". Callers that pass the check always
    ''' get -1 with "NO AUTORISATION", so a client can tell the two cases apart. This method writes
    ''' no event log entry.
    ''' </summary>
    <WebMethod(Description:="Send SMS message over the Taxis Garvolio network")> _
    Public Function SendGarvolioSMS(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal SMS As GarvolioSMS) As GarvolioConfirmation
        If Not CheckUser(Terminal, Logincode, Password) Then
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return Confirmation
        End If
        Try
            Dim Confirmation As New GarvolioConfirmation
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "NO AUTORISATION"
            Return Confirmation
        Catch ex As Exception
            Dim Confirmation As New GarvolioConfirmation
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        End Try
    End Function

End Class
