' Web methods that in-car terminals and portal clients call to report call status, taximeter and
' transaction events, undock trips, post GPS fixes, update zones and close dossiers. Most methods
' follow the same path: CheckUser validates the credentials, an Information entry with the
' password masked goes to the event log, UpdateSoapUser records the call, and CheckImei resolves
' the car. Then RegisterTransaction and/or one parameterized SQL statement runs on a connection
' built by BuildServiceConnectionString. Every method answers with a GarvolioConfirmation whose
' ResultCode is -1 and whose ResultMessage names the reason on failure.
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
    ''' Status picks the remark stored with the transaction, and only status 0 also inserts a Skype
    ''' row. Other statuses only register the transaction and report ResultCode 1.
    ''' </summary>
    <WebMethod(Description:="Send Skype Call trigger to the Taxis Garvolio network")> _
    Public Function SendGarvolioSkypeStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal TripID As Integer, ByVal PhoneNumber As String, ByVal Remark As String) As GarvolioConfirmation

        ' The remark defaults to the phone number. Statuses 3 and 4 replace it with fixed text and
        ' 999 uses the caller's Remark. Any other status, for example 7, keeps the phone number,
        ' so the status 0 branch below assigns the value it already has.
        Dim TransactionRemark As String = PhoneNumber

        If Status = 0 Then
            TransactionRemark = PhoneNumber
        End If

        If Status = 3 Then
            TransactionRemark = "Oproep werd geplaatst"
        End If

        If Status = 4 Then
            TransactionRemark = "Telefoon werd niet opgenomen"
        End If

        If Status = 999 Then
            TransactionRemark = Remark
        End If

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            ' A failed login returns before logging, UpdateSoapUser or any database work, so
            ' rejected calls leave no event log entry from this method.
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return Confirmation
        End If

        Dim source As String
        Dim logName As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        logName = "Taxis Garvolio Soap Server"
        ' Each input is written on its own CRLF-terminated line, and the password is always
        ' replaced by asterisks so it never reaches the event log.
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

        ' The source is created only when missing, so only the first call on a machine creates it
        ' and later calls just write. Every entry in this class uses event ID 234.
        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, logName)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        ' This runs after a successful login but before the IMEI lookup, so the user record is
        ' updated even when the car turns out to be unknown.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim Wagen As New GarvolioWagen
            Dim ritconfirmation As New GarvolioConfirmation
            ' CheckImei's result counts as a registered car only when its ID is positive. Any
            ' other ID ends the call with "NO AUTORISATION" and registers no transaction.
            Wagen = CheckImei(CarIMEI)
            If Wagen.ID > 0 Then
                ' Status 0 is registered as transaction 100 and every other status as 101, both
                ' with TransactionRemark as the remark.
                If Status = 0 Then
                    RegisterTransaction(999, 100, TransactionRemark, Wagen.ID, 0, TripID, 0)
                Else
                    RegisterTransaction(999, 101, TransactionRemark, Wagen.ID, 0, TripID, 0)
                End If

                ' Only status 0 inserts into Skype, with result byte 0 and the trip number.
                ' ResultCode then becomes the number of rows inserted, normally 1.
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
                        ' If() turns a Nothing phone number into an empty string, because
                        ' AddWithValue with a Nothing value leaves the parameter without a value
                        ' and the command fails.
                        cmd.Parameters.AddWithValue("@PhoneNumber", If(PhoneNumber, ""))
                        cmd.Parameters.AddWithValue("@TripID", TripID)
                        ritconfirmation.ResultCode = cmd.ExecuteNonQuery()
                        ritconfirmation.ResultMessage = "SUCCESS"
                        Return ritconfirmation
                    Catch ex As Exception
                        ritconfirmation.ResultCode = -1
                        ritconfirmation.ResultMessage = ex.Message
                        Return ritconfirmation
                    Finally
                        ' Finally runs before either Return inside the Try completes, so the
                        ' connection is closed on both success and error.
                        sconnect.Close()
                    End Try
                Else
                    ritconfirmation.ResultCode = 1
                    ritconfirmation.ResultMessage = "SUCCESS"
                    Return ritconfirmation
                End If
            Else
                ritconfirmation.ResultCode = -1
                ritconfirmation.ResultMessage = "NO AUTORISATION"
                Return ritconfirmation
            End If
        Catch ex As Exception
            ' This outer handler catches exceptions from CheckImei or RegisterTransaction and
            ' turns them into a -1 confirmation with the exception text instead of a SOAP fault.
            Dim ritconfirmation As New GarvolioConfirmation
            ritconfirmation.ResultCode = -1
            ritconfirmation.ResultMessage = ex.Message
            Return ritconfirmation
        End Try


    End Function

    ''' <summary>
    ''' Once the login passes, this method records the call through UpdateSoapUser and returns
    ''' ResultCode 0 with "SUCCESS". It writes no event log entry, transaction or table row.
    ''' </summary>
    <WebMethod(Description:="Send taxameter update the Taxis Garvolio network")> _
    Public Function SendGarvolioTaxameterStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal TripID As Integer, ByVal Taxameter As GarvolioTaxameter) As GarvolioConfirmation


        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With

            Return Confirmation
        End If

        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim ritconfirmation As New GarvolioConfirmation
            ' The success code here is 0, while the call-status method answers 1 or a row count
            ' for success.
            ritconfirmation.ResultCode = 0
            ritconfirmation.ResultMessage = "SUCCESS"

            Return ritconfirmation
        Catch ex As Exception
            Dim ritconfirmation As New GarvolioConfirmation
            ritconfirmation.ResultCode = -1
            ritconfirmation.ResultMessage = ex.Message
            Return ritconfirmation
        End Try


    End Function

    ''' <summary>
    ''' The caller's Status goes straight through as the transaction code, unlike the call-status
    ''' method, which maps statuses to 100 or 101.
    ''' </summary>
    <WebMethod(Description:="Send transaction status to the Taxis Garvolio network")> _
    Public Function SendGarvolioTransactionStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal TripID As Integer, ByVal Remark As String) As GarvolioConfirmation

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return Confirmation
        End If

        Dim source As String
        Dim logName As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        logName = "Taxis Garvolio Soap Server"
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
            EventLog.CreateEventSource(source, logName)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim Wagen As New GarvolioWagen
            Dim ritconfirmation As New GarvolioConfirmation
            Wagen = CheckImei(CarIMEI)
            If Wagen.ID > 0 Then
                ' Remark goes through unchanged as the transaction remark. Only the message is set
                ' on success, so ResultCode keeps whatever a new GarvolioConfirmation holds.
                RegisterTransaction(999, Status, Remark, Wagen.ID, 0, TripID, 0)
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
        End Try


    End Function

    <WebMethod(Description:="Undock Garvolio trip record from mobile device on Taxis Garvolio server")> _
    Public Function UndockGarvolioMobileTrip(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TripID As Integer, ByVal CarGPS As GarvolioGPS, ByVal CarIMEI As String) As GarvolioConfirmation


        ' One confirmation object is shared by every exit path of this method and filled in just
        ' before each return.
        Dim Confirmation As New GarvolioConfirmation

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "USER NOT FOUND"
            Return Confirmation
        End If

        Dim source As String
        Dim logName As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        logName = "Taxis Garvolio Soap Server"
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
            EventLog.CreateEventSource(source, logName)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        'undock trip
        Dim GPSAdres As New GarvolioGPSLocation

        ' The position is reverse-geocoded with the caller's own credentials. A ResultCode of -1
        ' or lower leaves street and locality as empty strings.
        GPSAdres = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)

        Dim vAdres As String = ""
        Dim vLocatie As String = ""
        If GPSAdres.ResultCode > -1 Then
            vAdres = GPSAdres.ThoroughfareName
            vLocatie = GPSAdres.LocalityName
        End If

        Dim Wagen As New GarvolioWagen

        Wagen = CheckImei(CarIMEI)
        ' Here only an ID of exactly 0 is rejected. CheckImei and RegisterTransaction run outside
        ' any Try in this method, so an exception from them is not turned into a confirmation.
        If Wagen.ID = 0 Then
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "NO AUTORISATION"
            Return Confirmation
        End If

        Dim sconnect As New SqlConnection
        With sconnect
            .ConnectionString = BuildServiceConnectionString()
        End With
        Dim sQuery As String
        sQuery = ""

        ' The update is limited to rows where pla_wagen matches the car found by IMEI.
        sQuery = "update planning set pla_soap_status=-2 where pla_id=@TripID and pla_wagen=@WagenID"

        ' Transaction 113 is registered before the update runs, so it is recorded even if the
        ' update later fails or matches no row.
        RegisterTransaction(999, 113, "SOAP SERVER", Wagen.ID, 0, TripID, 0)

        If Len(sQuery) > 0 Then
            Dim cmd As SqlCommand
            Try
                sconnect.Open()
                cmd = New SqlCommand(sQuery, sconnect)
                cmd.Parameters.AddWithValue("@TripID", TripID)
                cmd.Parameters.AddWithValue("@WagenID", Wagen.ID)
                ' The row count is ignored: ResultCode is 1 even when no planning row has this
                ' trip ID on this car. An exception returns -1 with the exception text instead.
                cmd.ExecuteNonQuery()
                Confirmation.ResultCode = 1
                Confirmation.ResultMessage = "SUCCESS"
            Catch ex As Exception
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = ex.Message
                Return Confirmation
            Finally
                sconnect.Close()
            End Try
        End If

        ' This point is reached after the update succeeds, and the confirmation then holds 1 and
        ' "SUCCESS".
        Return Confirmation

    End Function

    <WebMethod(Description:="Update car GPS on Taxis Garvolio server")> _
    Public Function UpdateGarvolioCarGPS(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal CarStatus As String, ByVal TripID As Integer) As GarvolioConfirmation

        Dim source As String
        Dim logName As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        logName = "Taxis Garvolio Soap Server"
        ' This first entry is labelled CheckUser and is written before the credentials are
        ' checked, so every call leaves an entry. A call that passes the login writes a second
        ' entry under the method's own name.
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
            EventLog.CreateEventSource(source, logName)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With

            Return Confirmation
        End If

        source = "Taxis Garvolio Soap Server"
        logName = "Taxis Garvolio Soap Server"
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
            EventLog.CreateEventSource(source, logName)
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

        ' The timestamp is the database server's UTC time, not the device's. The company column
        ' comes from the first wagens row with the same IMEI; with no matching car the subquery
        ' yields NULL. Every row gets the fixed version tag 'PI-01'.
        sQuery = "insert into gps (gps_imei, gps_latitude, gps_longitude, gps_snelheid, gps_datum_utc, gps_statuscode, gos_bdr_id, gps_versie) " & _
                 "VALUES (@CarIMEI, @Latitude, @Longitude , @Speed , getutcdate(), @CarStatus, (select top 1 wag_bdr_id from wagens where wag_imei=@CarIMEI),'PI-01')"


        Try
            sconnect.Open()
            cmd = New SqlCommand(sQuery, sconnect)
            ' Nothing IMEI or status strings become empty strings so that AddWithValue always has
            ' a value to send.
            cmd.Parameters.AddWithValue("@CarIMEI", If(CarIMEI, ""))
            cmd.Parameters.AddWithValue("@CarStatus", If(CarStatus, ""))
            ' Coordinates are sent as Decimal and speed as Int with explicit types, instead of
            ' letting AddWithValue infer them from the GarvolioGPS fields.
            cmd.Parameters.Add("@Latitude", SqlDbType.Decimal).Value = CarGPS.Latitude
            cmd.Parameters.Add("@Longitude", SqlDbType.Decimal).Value = CarGPS.Longitude
            cmd.Parameters.Add("@Speed", SqlDbType.Int).Value = CarGPS.Speed
            cmd.ExecuteNonQuery()
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                ' A stored fix answers ResultCode 0, and any insert error answers -1 with the
                ' exception text. The Finally closes the connection in both cases.
                .ResultCode = 0
                .ResultMessage = "SUCCESS"
            End With
            Return Confirmation
        Catch ex As Exception
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = ex.Message
            End With
            Return Confirmation
        Finally
            sconnect.Close()
        End Try

    End Function

    ''' <summary>
    ''' The zone is stored on the car's open trip-state rows only after the login and the IMEI check
    ''' both pass.
    ''' </summary>
    <WebMethod(Description:="Send car zone update to the Taxis Garvolio network")> _
    Public Function UpdateGarvolioCarZone(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal Zone As Integer) As GarvolioConfirmation


        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim Confirmation As New GarvolioConfirmation
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return Confirmation
        End If

        Dim source As String
        Dim logName As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        logName = "Taxis Garvolio Soap Server"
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
            EventLog.CreateEventSource(source, logName)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)


        Try
            Dim Wagen As New GarvolioWagen
            Dim ritconfirmation As New GarvolioConfirmation
            Wagen = CheckImei(CarIMEI)
            If Wagen.ID > 0 Then

                Dim sconnect As New SqlConnection
                With sconnect
                    .ConnectionString = BuildServiceConnectionString()
                End With
                Dim cmd As SqlCommand
                Dim sQuery As String = ""
                ' Every ritstaten row for this car with lsn_status 0 gets the zone and the
                ' server's local time. With several such rows all are updated, and with none the
                ' call still reports "SUCCESS".
                sQuery = "update ritstaten set lsn_taxizone = @Zone, lsn_taxizone_tijd = getdate() where lsn_status=0 and lsn_wag_id=@WagenID"

                Try
                    sconnect.Open()
                    cmd = New SqlCommand(sQuery, sconnect)
                    cmd.Parameters.AddWithValue("@Zone", Zone)
                    cmd.Parameters.AddWithValue("@WagenID", Wagen.ID)
                    ' ResultCode carries the number of rows updated, so 0 means the car had no row
                    ' with status 0, not an error.
                    ritconfirmation.ResultCode = cmd.ExecuteNonQuery()
                    ritconfirmation.ResultMessage = "SUCCESS"
                    Return ritconfirmation
                Catch ex As Exception
                    ritconfirmation.ResultCode = -1
                    ritconfirmation.ResultMessage = ex.Message
                    Return ritconfirmation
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
        End Try


    End Function

    ''' <summary>
    ''' This method authorizes by portal debtor instead of by car: it calls neither UpdateSoapUser
    ''' nor CheckImei.
    ''' </summary>
    <WebMethod(Description:="Close dossier on Taxis Garvolio network")> _
    Public Function CloseGarvolioDossier(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Dossier As Integer) As GarvolioConfirmation

        Dim Confirmation As New GarvolioConfirmation

        'check login
        If CheckUser(Terminal, Logincode, Password) = False Then
            With Confirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return Confirmation
        End If

        Dim source As String
        Dim logName As String
        Dim outputlog As String
        source = "Taxis Garvolio Soap Server"
        logName = "Taxis Garvolio Soap Server"
        outputlog = "CloseGarvolioDossier " & vbCrLf & _
        "Terminal: " & Terminal & vbCrLf & _
        "Logincode: " & Logincode & vbCrLf & _
        "Password: ********" & vbCrLf & _
        "Dossier: " & Dossier

        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, logName)
        End If
        EventLog.WriteEntry(source, outputlog, EventLogEntryType.Information, 234)

        Dim portaaluser As GarvolioPortaal

        Try


            'debiteur ophalen

            portaaluser = CheckDebiteurFromPortaal(Logincode, Password)

            ' CheckDossier must confirm the dossier for the debtor that CheckDebiteurFromPortaal
            ' returns for these credentials. Any exception from either call is caught by the outer
            ' handler below.
            If CheckDossier(Dossier, portaaluser.Debiteur) = False Then
                Confirmation.ResultCode = -1
                Confirmation.ResultMessage = "NO AUTORISATION"
                Return Confirmation
            End If

            ' A dossier number of 0 or less that passes the ownership check skips the update and
            ' ends with "FAILED" below.
            If Dossier > 0 Then
                Dim sconnect As New SqlConnection
                With sconnect
                    .ConnectionString = BuildServiceConnectionString()
                End With

                Dim cmd As SqlCommand
                Dim sQuery As String = ""
                ' Closing sets the planning status to 0 and the expected close time to the
                ' database server's local time.
                sQuery = "update dossiers set dos_status_planning = 0, dos_sluitverwacht = getdate() where dos_id=@Dossier"
                Try
                    sconnect.Open()
                    cmd = New SqlCommand(sQuery, sconnect)
                    cmd.Parameters.AddWithValue("@Dossier", Dossier)
                    ' ResultCode is the number of dossier rows updated, so 0 means no row had this
                    ' ID even though the message says "SUCCESS".
                    Confirmation.ResultCode = cmd.ExecuteNonQuery()
                    Confirmation.ResultMessage = "SUCCESS"
                    Return Confirmation
                Catch ex As Exception
                    Confirmation.ResultCode = -1
                    Confirmation.ResultMessage = ex.Message
                    Return Confirmation
                Finally
                    sconnect.Close()
                End Try
            End If
        Catch ex As Exception
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = ex.Message
            Return Confirmation
        End Try

        ' Only a non-positive dossier number that passed CheckDossier reaches this point, because
        ' every other path has already returned.
        Confirmation.ResultCode = -1
        Confirmation.ResultMessage = "FAILED"
        Return Confirmation

    End Function

End Class
