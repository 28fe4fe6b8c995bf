Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' This reports a call status from the car. Every status registers a transaction, and only
    ''' status 0 also opens a Skype row for the trip. ResultCode is -1 on any failure.
    ''' </summary>
    <WebMethod(Description:="Send Skype Call trigger to the Taxis Garvolio network")> _
    Public Function SendGarvolioSkypeStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal TripID As Integer, ByVal PhoneNumber As String, ByVal Remark As String) As GarvolioConfirmation

        ' Status 0 carries the phone number itself. Statuses 3 and 4 replace it with a fixed Dutch
        ' status text, and 999 takes the remark. Any other status keeps the phone number. This
        ' text becomes the transaction remark.
        Dim pnum As String = PhoneNumber

        If Status = 0 Then
            pnum = PhoneNumber
        End If

        If Status = 3 Then
            pnum = "Oproep werd geplaatst"
        End If

        If Status = 4 Then
            pnum = "Telefoon werd niet opgenomen"
        End If

        If Status = 999 Then
            pnum = Remark
        End If

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim pbc As New GarvolioConfirmation
            With pbc
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return pbc
            Exit Function
        End If

        Dim source As String
        Dim infoline As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        infoline = "Taxis Garvolio Soap Server"
        outputlog = "SendGarvolioSkypeStatus " & vbCrLf & _
        "Terminal: " & Terminal & vbCrLf & _
        "Logincode: " & Logincode & vbCrLf & _
        "Password: ********" & vbCrLf & _
        "CarIMEI: " & CarIMEI & vbCrLf & _
        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
        "Trip ID: " & TripID & vbCrLf & _
        "Phone: " & PhoneNumber & vbCrLf & _
        "Status: " & Status & vbCrLf

        ' CreateEventSource needs administrative rights on the server. Source and log name are the
        ' same string, so entries go to a log of that name under event ID 234, as in every method
        ' here.
        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, infoline)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        ' This runs after the login check but before the IMEI check, so the user ping is updated
        ' even when the car turns out to be unknown.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim sthewagen As New GarvolioWagen
            Dim ritconfirmation As New GarvolioConfirmation
            sthewagen = CheckImei(CarIMEI)
            If sthewagen.ID > 0 Then
                ' Status 0 is registered as transaction 100 and every other status as 101, both
                ' with pnum as the remark.
                If Status = 0 Then
                    RegisterTransaction(999, 100, pnum, sthewagen.ID, 0, TripID, 0)
                Else
                    RegisterTransaction(999, 101, pnum, sthewagen.ID, 0, TripID, 0)
                End If

                ' Status 0 inserts a Skype row with SkypeResultByte 0. ResultCode is the number of
                ' inserted rows, normally 1.
                If Status = 0 Then
                    Dim sconnect As New SqlConnection
                    With sconnect
                        .ConnectionString = BuildServiceConnectionString()
                    End With
                    Dim cmd As SqlCommand
                    Dim sQuery As String = ""
                    sQuery = "insert into Skype (SkypeNumber, SkypeResultByte, SkypeRitnummer) VALUES (@PhoneNumber,0,@TripID)"
                    Try
                        sconnect.Open()
                        cmd = New SqlCommand(sQuery, sconnect)
                        ' A missing phone number is stored as an empty string, so SkypeNumber
                        ' never receives NULL from here.
                        cmd.Parameters.AddWithValue("@PhoneNumber", If(PhoneNumber, ""))
                        cmd.Parameters.AddWithValue("@TripID", TripID)
                        ritconfirmation.ResultCode = cmd.ExecuteNonQuery()
                        ritconfirmation.ResultMessage = "SUCCESS"
                        Return ritconfirmation
                        Exit Function
                    Catch ex As Exception
                        ritconfirmation.ResultCode = -1
                        ritconfirmation.ResultMessage = ex.Message
                        Return ritconfirmation
                        Exit Function
                    Finally
                        ' Finally runs after the Return inside Try or Catch, so the connection is
                        ' closed on both paths.
                        sconnect.Close()
                    End Try
                Else
                    ' Statuses other than 0 only register the transaction and answer 1.
                    ritconfirmation.ResultCode = 1
                    ritconfirmation.ResultMessage = "SUCCESS"
                    Return ritconfirmation
                    Exit Function
                End If
            Else
                ' An IMEI that gives no car ID above 0 gets NO AUTORISATION. By this point the
                ' event log and the user ping have already been written.
                ritconfirmation.ResultCode = -1
                ritconfirmation.ResultMessage = "NO AUTORISATION"
                Return ritconfirmation
            End If
        Catch ex As Exception
            Dim ritconfirmation As New GarvolioConfirmation
            ritconfirmation.ResultCode = -1
            ritconfirmation.ResultMessage = ex.Message
            Return ritconfirmation
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' This only checks the login and refreshes the user ping, then answers 0 SUCCESS. No event-log
    ''' entry is written and no database row is written here.
    ''' </summary>
    <WebMethod(Description:="Send taxameter update the Taxis Garvolio network")> _
    Public Function SendGarvolioTaxameterStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal TripID As Integer, ByVal Taxameter As GarvolioTaxameter) As GarvolioConfirmation


        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim pbc As New GarvolioConfirmation
            With pbc
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With

            Return pbc
            Exit Function
        End If

        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim ritconfirmation As New GarvolioConfirmation
            ritconfirmation.ResultCode = 0
            ritconfirmation.ResultMessage = "SUCCESS"

            Return ritconfirmation
            Exit Function
        Catch ex As Exception
            Dim ritconfirmation As New GarvolioConfirmation
            ritconfirmation.ResultCode = -1
            ritconfirmation.ResultMessage = ex.Message
            Return ritconfirmation
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' This registers a transaction for the car found by IMEI, using the caller's status and
    ''' remark.
    ''' </summary>
    <WebMethod(Description:="Send transaction status to the Taxis Garvolio network")> _
    Public Function SendGarvolioTransactionStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal TripID As Integer, ByVal Remark As String) As GarvolioConfirmation

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim pbc As New GarvolioConfirmation
            With pbc
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return pbc
            Exit Function
        End If

        Dim source As String
        Dim infoline As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        infoline = "Taxis Garvolio Soap Server"
        outputlog = "SendGarvolioTransactionStatus " & vbCrLf & _
        "Terminal: " & Terminal & vbCrLf & _
        "Logincode: " & Logincode & vbCrLf & _
        "Password: ********" & vbCrLf & _
        "CarIMEI: " & CarIMEI & vbCrLf & _
        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
        "Trip ID: " & TripID & vbCrLf & _
        "Status: " & Status & vbCrLf

        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, infoline)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim sthewagen As New GarvolioWagen
            Dim ritconfirmation As New GarvolioConfirmation
            sthewagen = CheckImei(CarIMEI)
            If sthewagen.ID > 0 Then
                ' Status is passed straight through as the transaction code, unlike the Skype
                ' call, which maps status to 100 or 101.
                RegisterTransaction(999, Status, Remark, sthewagen.ID, 0, TripID, 0)
                ritconfirmation.ResultMessage = "SUCCESS"
                Return ritconfirmation
            Else
                ritconfirmation.ResultCode = -1
                ritconfirmation.ResultMessage = "NO AUTORISATION"
                Return ritconfirmation
            End If
        Catch ex As Exception
            Dim ritconfirmation As New GarvolioConfirmation
            ritconfirmation.ResultCode = -1
            ritconfirmation.ResultMessage = ex.Message
            Return ritconfirmation
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' This marks a planned trip as undocked by setting pla_soap_status to -2, and registers
    ''' transaction 113.
    ''' </summary>
    <WebMethod(Description:="Undock Garvolio trip record from mobile device on Taxis Garvolio server")> _
    Public Function UndockGarvolioMobileTrip(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TripID As Integer, ByVal CarGPS As GarvolioGPS, ByVal CarIMEI As String) As GarvolioConfirmation


        Dim pbc As New GarvolioConfirmation

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            pbc.ResultCode = -1
            pbc.ResultMessage = "USER NOT FOUND"
            Return pbc
            Exit Function
        End If

        Dim source As String
        Dim infoline As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        infoline = "Taxis Garvolio Soap Server"
        outputlog = "UndockGarvolioMobileTrip " & vbCrLf & _
        "Terminal: " & Terminal & vbCrLf & _
        "Logincode: " & Logincode & vbCrLf & _
        "Password: ********" & vbCrLf & _
        "CarIMEI: " & CarIMEI & vbCrLf & _
        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
        "Trip ID: " & TripID & vbCrLf

        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, infoline)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        'undock trip
        Dim GPSAdres As New GarvolioGPSLocation

        ' The address lookup uses the caller's own credentials. A ResultCode of -1 leaves the
        ' street and locality empty.
        GPSAdres = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)

        Dim vAdres As String = ""
        Dim vLocatie As String = ""
        If GPSAdres.ResultCode > -1 Then
            vAdres = GPSAdres.ThoroughfareName
            vLocatie = GPSAdres.LocalityName
        End If

        Dim sthewagen As New GarvolioWagen

        sthewagen = CheckImei(CarIMEI)
        If sthewagen.ID = 0 Then
            pbc.ResultCode = -1
            pbc.ResultMessage = "NO AUTORISATION"
            Return pbc
        End If

        Dim sconnect As New SqlConnection
        With sconnect
            .ConnectionString = BuildServiceConnectionString()
        End With
        Dim sQuery As String
        sQuery = ""

        ' The update is limited to rows where pla_wagen matches the car found by IMEI.
        sQuery = "update planning set pla_soap_status=-2 where pla_id=@TripID and pla_wagen=@WagenID"

        ' Transaction 113 is registered before the update runs, so it is recorded even when the
        ' update fails.
        RegisterTransaction(999, 113, "SOAP SERVER", sthewagen.ID, 0, TripID, 0)

        If Len(sQuery) > 0 Then
            Dim cmd As SqlCommand
            Try
                sconnect.Open()
                cmd = New SqlCommand(sQuery, sconnect)
                cmd.Parameters.AddWithValue("@TripID", TripID)
                cmd.Parameters.AddWithValue("@WagenID", sthewagen.ID)
                cmd.ExecuteNonQuery()
                ' This answers 1 even when no planning row matched the trip and car.
                pbc.ResultCode = 1
                pbc.ResultMessage = "SUCCESS"
            Catch ex As Exception
                pbc.ResultCode = -1
                pbc.ResultMessage = ex.Message
                Return pbc
                Exit Function
            Finally
                sconnect.Close()
            End Try
        End If

        Return pbc

    End Function

    ''' <summary>
    ''' This stores a GPS position for the IMEI. Unlike the other car calls, it does not look the
    ''' car up with CheckImei before inserting.
    ''' </summary>
    <WebMethod(Description:="Update car GPS on Taxis Garvolio server")> _
    Public Function UpdateGarvolioCarGPS(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal CarStatus As String, ByVal TripID As Integer) As GarvolioConfirmation

        Dim source As String
        Dim infoline As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        infoline = "Taxis Garvolio Soap Server"
        ' This first entry is written before the login check, under the heading CheckUser, so
        ' rejected calls are logged as well. A second entry follows once the login passes.
        outputlog = "CheckUser " & vbCrLf & _
        "Terminal: " & Terminal & vbCrLf & _
        "Logincode: " & Logincode & vbCrLf & _
        "Password: ********" & vbCrLf & _
        "CarIMEI: " & CarIMEI & vbCrLf & _
        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
        "Car status: " & CarStatus & vbCrLf & _
        "Trip ID: " & TripID

        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, infoline)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim pbc As New GarvolioConfirmation
            With pbc
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With

            Return pbc
            Exit Function
        End If

        source = "Taxis Garvolio Soap Server"
        infoline = "Taxis Garvolio Soap Server"
        outputlog = "UpdateGarvolioCarGPS " & vbCrLf & _
        "Terminal: " & Terminal & vbCrLf & _
        "Logincode: " & Logincode & vbCrLf & _
        "Password: ********" & vbCrLf & _
        "CarIMEI: " & CarIMEI & vbCrLf & _
        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
        "Car status: " & CarStatus & vbCrLf & _
        "Trip ID: " & TripID

        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, infoline)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        'nieuwe ping wagen status laten weten aan het portaal
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        'insert gps

        Dim sconnect As New SqlConnection
        With sconnect
            .ConnectionString = BuildServiceConnectionString()
        End With

        Dim cmd As SqlCommand
        Dim sQuery As String = ""

        ' The company id comes from a scalar subquery on the IMEI. An unknown IMEI stores NULL in
        ' gos_bdr_id. With duplicate IMEIs, TOP 1 without ORDER BY picks any one of the rows.
        sQuery = "insert into gps (gps_imei, gps_latitude, gps_longitude, gps_snelheid, gps_datum_utc, gps_statuscode, gos_bdr_id, gps_versie) " & _
                 "VALUES (@CarIMEI, @Latitude, @Longitude , @Speed , getutcdate(), @CarStatus, (select top 1 wag_bdr_id from wagens where wag_imei=@CarIMEI),'PI-01')"


        Try
            sconnect.Open()
            cmd = New SqlCommand(sQuery, sconnect)
            cmd.Parameters.AddWithValue("@CarIMEI", If(CarIMEI, ""))
            cmd.Parameters.AddWithValue("@CarStatus", If(CarStatus, ""))
            cmd.Parameters.Add("@Latitude", SqlDbType.Decimal).Value = CarGPS.Latitude
            cmd.Parameters.Add("@Longitude", SqlDbType.Decimal).Value = CarGPS.Longitude
            cmd.Parameters.Add("@Speed", SqlDbType.Int).Value = CarGPS.Speed
            cmd.ExecuteNonQuery()
            Dim pbc As New GarvolioConfirmation
            With pbc
                ' A successful insert answers 0, not the row count.
                .ResultCode = 0
                .ResultMessage = "SUCCESS"
            End With
            Return pbc
            Exit Function
        Catch ex As Exception
            Dim pbc As New GarvolioConfirmation
            With pbc
                .ResultCode = -1
                .ResultMessage = ex.Message
            End With
            Return pbc
            Exit Function
        Finally
            sconnect.Close()
        End Try

    End Function

    ''' <summary>
    ''' This sets the taxi zone and zone time on the car's open ritstaten.
    ''' </summary>
    <WebMethod(Description:="Send car zone update to the Taxis Garvolio network")> _
    Public Function UpdateGarvolioCarZone(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal Zone As Integer) As GarvolioConfirmation


        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim pbc As New GarvolioConfirmation
            With pbc
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return pbc
            Exit Function
        End If

        Dim source As String
        Dim infoline As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        infoline = "Taxis Garvolio Soap Server"
        outputlog = "UpdateGarvolioCarZone " & vbCrLf & _
        "Terminal: " & Terminal & vbCrLf & _
        "Logincode: " & Logincode & vbCrLf & _
        "Password: ********" & vbCrLf & _
        "CarIMEI: " & CarIMEI & vbCrLf & _
        "GPS Latitude: " & CarGPS.Latitude & vbCrLf & _
        "GPS Longitude: " & CarGPS.Longitude & vbCrLf & _
        "GPS Speed: " & CarGPS.Speed & vbCrLf & _
        "Zone: " & Zone

        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, infoline)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)


        Try
            Dim sthewagen As New GarvolioWagen
            Dim ritconfirmation As New GarvolioConfirmation
            sthewagen = CheckImei(CarIMEI)
            If sthewagen.ID > 0 Then

                Dim sconnect As New SqlConnection
                With sconnect
                    .ConnectionString = BuildServiceConnectionString()
                End With
                Dim cmd As SqlCommand
                Dim sQuery As String = ""
                ' Only open ritstaten (lsn_status = 0) of this car are changed. ResultCode is the
                ' number of rows changed, which is 0 when the car has none, and the answer is
                ' still SUCCESS.
                sQuery = "update ritstaten set lsn_taxizone = @Zone, lsn_taxizone_tijd = getdate() where lsn_status=0 and lsn_wag_id=@WagenID"

                Try
                    sconnect.Open()
                    cmd = New SqlCommand(sQuery, sconnect)
                    cmd.Parameters.AddWithValue("@Zone", Zone)
                    cmd.Parameters.AddWithValue("@WagenID", sthewagen.ID)
                    ritconfirmation.ResultCode = cmd.ExecuteNonQuery()
                    ritconfirmation.ResultMessage = "SUCCESS"
                    Return ritconfirmation
                    Exit Function
                Catch ex As Exception
                    ritconfirmation.ResultCode = -1
                    ritconfirmation.ResultMessage = ex.Message
                    Return ritconfirmation
                    Exit Function
                Finally
                    sconnect.Close()
                End Try
            Else
                ritconfirmation.ResultCode = -1
                ritconfirmation.ResultMessage = "NO AUTORISATION"
                Return ritconfirmation
            End If
        Catch ex As Exception
            Dim ritconfirmation As New GarvolioConfirmation
            ritconfirmation.ResultCode = -1
            ritconfirmation.ResultMessage = ex.Message
            Return ritconfirmation
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' This closes a customer dossier by setting dos_status_planning to 0 and dos_sluitverwacht to
    ''' the server's current time. Unlike the car calls, it sends no UpdateSoapUser ping.
    ''' </summary>
    <WebMethod(Description:="Close dossier on Taxis Garvolio network")> _
    Public Function CloseGarvolioDossier(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Dossier As Integer) As GarvolioConfirmation

        Dim pbc As New GarvolioConfirmation

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim pbc_ As New GarvolioConfirmation
            With pbc_
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return pbc_
            Exit Function
        End If

        Dim source As String
        Dim infoline As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        infoline = "Taxis Garvolio Soap Server"
        outputlog = "CloseGarvolioDossier " & vbCrLf & _
        "Terminal: " & Terminal & vbCrLf & _
        "Logincode: " & Logincode & vbCrLf & _
        "Password: ********" & vbCrLf & _
        "Dossier: " & Dossier

        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, infoline)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        Dim portaaluser As GarvolioPortaal

        Try


            'debiteur ophalen

            portaaluser = CheckDebiteurFromPortaal(Logincode, Password)

            ' CheckDossier runs before the Dossier > 0 test, so the dossier must belong to the
            ' debiteur of this portal login before anything is changed.
            If CheckDossier(Dossier, portaaluser.Debiteur) = False Then
                pbc.ResultCode = -1
                pbc.ResultMessage = "NO AUTORISATION"
                Return pbc
                Exit Function
            End If

            ' A Dossier of 0 or below skips the update and falls through to the FAILED answer at
            ' the end.
            If Dossier > 0 Then
                Dim sconnect As New SqlConnection
                With sconnect
                    .ConnectionString = BuildServiceConnectionString()
                End With

                Dim cmd As SqlCommand
                Dim sQuery As String = ""
                sQuery = "update dossiers set dos_status_planning = 0, dos_sluitverwacht = getdate() where dos_id=@Dossier"
                Try
                    sconnect.Open()
                    cmd = New SqlCommand(sQuery, sconnect)
                    cmd.Parameters.AddWithValue("@Dossier", Dossier)
                    ' ResultCode is the number of dossier rows updated.
                    pbc.ResultCode = cmd.ExecuteNonQuery()
                    pbc.ResultMessage = "SUCCESS"
                    Return pbc
                    Exit Function
                Catch ex As Exception
                    pbc.ResultCode = -1
                    pbc.ResultMessage = ex.Message
                    Return pbc
                    Exit Function
                Finally
                    sconnect.Close()
                End Try
            End If
        Catch ex As Exception
            pbc.ResultCode = -1
            pbc.ResultMessage = ex.Message
            Return pbc
            Exit Function
        End Try

        ' This is reached only when Dossier is 0 or negative.
        pbc.ResultCode = -1
        pbc.ResultMessage = "FAILED"
        Return pbc

    End Function

End Class
