Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService
    
    ''' <summary>
    ''' Takes a driver status report. It logs the input, checks the credentials, stamps the user
    ''' record with a numeric code for some statuses, and inserts one GPS row. It then hands off to
    ''' a follow-up call picked by the status string and returns that call's result. Rejected
    ''' credentials and caught exceptions give ResultCode -1 with a message.
    ''' </summary>
    <WebMethod(Description:="Update driver status and odometer on Taxis Garvolio server")> _
    Public Function UpdateGarvolioDriverStatusV2(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal DriverStatus As String, ByVal DriverID As Integer, ByVal Odometer As Double) As GarvolioConfirmation
        ' The starting result. Every path below sets its own code and message or replaces the
        ' object before returning.
        Dim result As New GarvolioConfirmation
        result.ResultCode = -1
        result.ResultMessage = "FAILED"
        
        'Log input parameters
        Dim sSource As String = "Taxis Garvolio Soap Server"
        Dim sLog As String = "Taxis Garvolio Soap Server"
        ' The password is masked here. The & operator treats a Nothing string as empty, but a
        ' Nothing CarGPS throws on its first member access, before any Try, so that exception goes
        ' straight back to the SOAP caller.
        Dim EventMessage As String = "UpdateGarvolioDriverStatusV2 " & ControlChars.NewLine & "Terminal: " & Terminal & ControlChars.NewLine & "Logincode: " & Logincode & ControlChars.NewLine & "Password: ********" & ControlChars.NewLine & "CarIMEI: " & CarIMEI & ControlChars.NewLine & "GPS Latitude: " & CarGPS.Latitude & ControlChars.NewLine & "GPS Longitude: " & CarGPS.Longitude & ControlChars.NewLine & "GPS Speed: " & CarGPS.Speed & ControlChars.NewLine & "Driver status: " & DriverStatus & ControlChars.NewLine & "Driver ID: " & DriverID
        ' Registering a new event source needs administrative rights. If that throws, the call
        ' ends before the user check, and the same applies to each logging block below.
        If Not EventLog.SourceExists(sSource) Then EventLog.CreateEventSource(sSource, sLog)
        EventLog.WriteEntry(sSource, EventMessage, EventLogEntryType.Information, 234)
        
        'Check for existing users
        If Not CheckUser(Terminal, Logincode, Password) Then
            ' Credentials failed: the call returns before any user update or GPS insert, and logs
            ' a warning without the GPS data.
            result.ResultCode = -1
            result.ResultMessage = "USER NOT FOUND"
            EventMessage = "UpdateGarvolioDriverStatusV2 " & ControlChars.NewLine & "Terminal: " & Terminal & ControlChars.NewLine & "Logincode: " & Logincode & ControlChars.NewLine & "Password: ********" & ControlChars.NewLine
            If Not EventLog.SourceExists(sSource) Then EventLog.CreateEventSource(sSource, sLog)
            EventLog.WriteEntry(sSource, EventMessage, EventLogEntryType.Warning, 234)
            Return result
        End If
        
        'Let's insert a GPS record
        If DriverStatus = "OD1" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 1, SoapServerVersion, Odometer)
        ' Together with the OD1 line above, the statuses OD1, SD1, PAU, PST and ALA map to codes
        ' 1, 2, 105, 106 and 107 before the insert. String = treats a Nothing DriverStatus as
        ' empty, so it matches none of them and raises no exception.
        If DriverStatus = "SD1" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 2, SoapServerVersion, Odometer)
        If DriverStatus = "PAU" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 105, SoapServerVersion, Odometer)
        If DriverStatus = "PST" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 106, SoapServerVersion, Odometer)
        If DriverStatus = "ALA" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 107, SoapServerVersion, Odometer)


        Dim myDBConnection As New SqlClient.SqlConnection
        myDBConnection.ConnectionString = BuildServiceConnectionString()
        Dim strSQL As String = ""
        ' gps_datum_utc comes from the server clock rather than the device. The company column is
        ' filled by a subquery on the wagens row for this IMEI, which yields NULL when no row
        ' matches. With several matching rows, TOP 1 without ORDER BY picks an unspecified one.
        strSQL = "insert into gps (gps_imei, gps_latitude, gps_longitude, gps_snelheid, gps_datum_utc, gps_statuscode, gos_bdr_id, gps_versie) VALUES (@IMEI, @Latitude , @Longitude , @Speed , getutcdate(), @Status, (select top 1 wag_bdr_id from wagens where wag_imei=@IMEI),'PI-01')"
        
        Try
            myDBConnection.Open()
            
            Dim cmdDBWork As New SqlClient.SqlCommand(strSQL, myDBConnection)
            cmdDBWork.Parameters.Add("@Latitude", SqlDbType.Decimal).Value = CarGPS.Latitude
            cmdDBWork.Parameters.Add("@Longitude", SqlDbType.Decimal).Value = CarGPS.Longitude
            cmdDBWork.Parameters.Add("@Speed", SqlDbType.Int).Value = CarGPS.Speed
            ' A parameter whose Value is Nothing counts as not supplied and makes the command
            ' fail. Coalescing to an empty string keeps the insert running for a missing IMEI or
            ' status.
            cmdDBWork.Parameters.Add("@IMEI", SqlDbType.NVarChar).Value = If(CarIMEI, "")
            cmdDBWork.Parameters.Add("@Status", SqlDbType.NVarChar).Value = If(DriverStatus, "")
            cmdDBWork.ExecuteNonQuery()
            ' SUCCESS here only covers the GPS insert. Most statuses replace this result further
            ' down with the result of the follow-up call.
            result.ResultCode = 0
            result.ResultMessage = "SUCCESS"
        Catch ex As Exception
            result.ResultCode = -1
            ' A failed insert returns at once, so none of the status-specific calls below run for
            ' this report.
            result.ResultMessage = ex.Message
            EventMessage = "UpdateGarvolioDriverStatusV2 " & ControlChars.NewLine & ex.Message
            If Not EventLog.SourceExists(sSource) Then EventLog.CreateEventSource(sSource, sLog)
            EventLog.WriteEntry(sSource, EventMessage, EventLogEntryType.Warning, 234)
            Return result
        Finally
            ' Runs on both the normal path and the Return inside Catch, so the connection is
            ' closed either way.
            myDBConnection.Close()
        End Try

        ' In a single-line If, every statement joined by a colon depends on the condition. So for
        ' SPR the user gets code 108 and result becomes the car status call with status 1.
        If DriverStatus = "SPR" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 108, SoapServerVersion, Odometer) : result = SendGarvolioCarStatus(Terminal, Logincode, Password, 1, CarIMEI, CarGPS, 0)
        ' For VIR, the pending-route result is replaced at once by the car status call with status
        ' 22. VIR then also falls into the third branch below, where Dienst's result replaces
        ' both.
        If DriverStatus = "VIR" Then UpdateSoapUser(Terminal, Logincode, CarIMEI, 110, SoapServerVersion, Odometer) : result = UpdateGarvolioPendingRoute(Terminal, Logincode, Password) : result = SendGarvolioCarStatus(Terminal, Logincode, Password, 22, CarIMEI, CarGPS, 0)
        ' ZON and INS both stamp code 109. They then return the zone or pickup call directly,
        ' passing 21 and the driver ID. An exception from either step comes back as -1 with its
        ' message.
        If DriverStatus = "ZON" Then
            Try
                UpdateSoapUser(Terminal, Logincode, CarIMEI, 109, SoapServerVersion, Odometer)
                Return UpdateGarvolioCarZone(Terminal, Logincode, Password, 21, CarIMEI, CarGPS, DriverID)

            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            End Try
        ElseIf DriverStatus = "INS" Then
            Try
                UpdateSoapUser(Terminal, Logincode, CarIMEI, 109, SoapServerVersion, Odometer)
                Return SendGarvolioPickup(Terminal, Logincode, Password, 21, CarIMEI, CarGPS, DriverID)

            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            End Try
        ElseIf (Not DriverStatus = "SPR") And (Not DriverStatus = "ZON") And (Not DriverStatus = "INS") Then
            Try
                result = Dienst(CarIMEI, DriverID, DriverStatus, Odometer)
                EventMessage = "UpdateGarvolioDriverStatusV2 status " & ControlChars.NewLine & result.ResultMessage
                If Not EventLog.SourceExists(sSource) Then EventLog.CreateEventSource(sSource, sLog)
                EventLog.WriteEntry(sSource, EventMessage, EventLogEntryType.Information, 234)
                Return result

            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                EventMessage = "UpdateGarvolioDriverStatusV2 status " & ControlChars.NewLine & result.ResultMessage
                If Not EventLog.SourceExists(sSource) Then EventLog.CreateEventSource(sSource, sLog)
                EventLog.WriteEntry(sSource, EventMessage, EventLogEntryType.Warning, 234)
                Return result
            End Try
        Else
            ' Reached only for SPR. The pending-route call's result is discarded, and the returned
            ' value is the car status result set in the SPR step after the insert.
            UpdateGarvolioPendingRoute(Terminal, Logincode, Password)
            Return result
        End If
    End Function
    
    ''' <summary>
    ''' Records that a workstation is active for an installation code and module. CheckStation
    ''' decides whether to insert a new SoapActiviteit row or update the existing one. On the update
    ''' path, CheckStationBlocking can turn the answer into -2 BLOCKED. No user credentials are
    ''' checked in this method.
    ''' </summary>
    <WebMethod(Description:="Update workstation status on Taxis Garvolio network")> _
    Public Function UpdateGarvolioStation(ByVal Installatiecode As String, ByVal Gebruiker As String, ByVal Computer As String, ByVal Pakketcode As Integer, ByVal Actie As Integer, ByVal Versie As String, ByVal Licentie As DateTime) As GarvolioConfirmation
        Dim result As New GarvolioConfirmation

        'Log input parameters
        Dim sSource As String = "Taxis Garvolio Soap Server"
        Dim sLog As String = "Taxis Garvolio Soap Server"
        Dim EventMessage As String = "UpdateGarvolioStation " & ControlChars.NewLine & "InstallatieCode: " & Installatiecode & ControlChars.NewLine & "PakketCode: " & Pakketcode & ControlChars.NewLine & "Gebruiker: " & Gebruiker & ControlChars.NewLine & "Versie: " & Versie & ControlChars.NewLine & "Computer: " & Computer
        If Not EventLog.SourceExists(sSource) Then EventLog.CreateEventSource(sSource, sLog)
        EventLog.WriteEntry(sSource, EventMessage, EventLogEntryType.Information, 234)

        Dim myDBConnection As New SqlClient.SqlConnection
        Dim strSQL As String = ""

        'Check for existing users
        If Not CheckStation(Installatiecode, Pakketcode) Then
            'This is a new workstation
            myDBConnection.ConnectionString = BuildServiceConnectionString()
            ' Pakketcode and Actie are Integers, so the concatenation writes plain digits into the
            ' SQL text. All string inputs and the licence date go through parameters.
            strSQL = "insert into SoapActiviteit (soa_installatiecode, soa_module, soa_datum, soa_actie, soa_computer, soa_gebruiker, soa_versie, soa_licentie) values (@installatiecode," & Pakketcode & ", getdate()," & Actie & ",@computer,@gebruiker,@versie, @datum )"
            
            Try
                myDBConnection.Open()
                
                Dim cmdDBWork As New SqlClient.SqlCommand(strSQL, myDBConnection)
                ' SqlDbType.DateTime only holds dates from 1753 onward. An unset Licentie
                ' (DateTime.MinValue, year 1) therefore fails on execute, and the Catch returns -1
                ' with the SQL message.
                cmdDBWork.Parameters.Add("@datum", SqlDbType.DateTime).Value = Licentie
                cmdDBWork.Parameters.Add("@installatiecode", SqlDbType.NVarChar).Value = If(Installatiecode, "")
                cmdDBWork.Parameters.Add("@computer", SqlDbType.NVarChar).Value = If(Computer, "")
                cmdDBWork.Parameters.Add("@gebruiker", SqlDbType.NVarChar).Value = If(Gebruiker, "")
                cmdDBWork.Parameters.Add("@versie", SqlDbType.NVarChar).Value = If(Versie, "")
                ' The code is the number of rows inserted, 1 on success. Callers can tell INSERTED
                ' from UPDATED only by the message.
                result.ResultCode = cmdDBWork.ExecuteNonQuery()
                result.ResultMessage = "INSERTED"
                Return result
            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            Finally
                myDBConnection.Close()
            End Try
        Else
            'This is an old workstation
            myDBConnection.ConnectionString = BuildServiceConnectionString()
            ' Matches every row with this installation code and module number. If several rows
            ' share that pair, all of them are updated and the count reflects that.
            strSQL = "update SoapActiviteit set soa_datum=getdate(), soa_actie=" & Actie & ",soa_computer=@computer,soa_gebruiker=@gebruiker, soa_versie=@versie, soa_licentie=@datum where soa_installatiecode=@installatiecode and soa_module=" & Pakketcode
            
            Try
                myDBConnection.Open()
                Dim cmdDBWork As New SqlClient.SqlCommand(strSQL, myDBConnection)
                cmdDBWork.Parameters.Add("@datum", SqlDbType.DateTime).Value = Licentie
                cmdDBWork.Parameters.Add("@installatiecode", SqlDbType.NVarChar).Value = If(Installatiecode, "")
                cmdDBWork.Parameters.Add("@computer", SqlDbType.NVarChar).Value = If(Computer, "")
                cmdDBWork.Parameters.Add("@gebruiker", SqlDbType.NVarChar).Value = If(Gebruiker, "")
                cmdDBWork.Parameters.Add("@versie", SqlDbType.NVarChar).Value = If(Versie, "")
                result.ResultCode = cmdDBWork.ExecuteNonQuery()
                result.ResultMessage = "UPDATED"
                ' The blocking check runs after the update has been written. A blocked station
                ' still gets its date, action and version refreshed. The -2 code keeps a block
                ' apart from the -1 used for errors.
                If CheckStationBlocking(Installatiecode, Pakketcode) Then
                    result.ResultCode = -2
                    result.ResultMessage = "BLOCKED"
                End If
                Return result
            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            Finally
                myDBConnection.Close()
            End Try
        End If
    End Function
    
    ''' <summary>
    ''' Marks a Taxibon coupon as used. The coupon is found by its reference; the method sets the
    ''' use date, the given Status as cou_actief and the trip number. Credentials are checked first
    ''' and CheckTaxibon must accept the reference, otherwise -1 is returned with a reason.
    ''' </summary>
    <WebMethod(Description:="Update Taxibon status on the Taxis Garvolio network")> _
    Public Function UpdateGarvolioTaxibon(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal Trip As Integer, ByVal Taxibon As String) As GarvolioConfirmation
        'Check for existing users
        If Not CheckUser(Terminal, Logincode, Password) Then
            ' Unlike the driver status method, rejected credentials return here before anything is
            ' logged.
            Dim resultbad As New GarvolioConfirmation
            resultbad.ResultCode = -1
            resultbad.ResultMessage = "USER NOT FOUND"
            Return resultbad
        End If
        
        'Log input parameters
        Dim sSource As String = "Taxis Garvolio Soap Server"
        Dim sLog As String = "Taxis Garvolio Soap Server"
        Dim EventMessage As String = "UpdateGarvolioTaxibon " & ControlChars.NewLine & "Terminal: " & Terminal & ControlChars.NewLine & "Logincode: " & Logincode & ControlChars.NewLine & "Password: ********" & ControlChars.NewLine & "CarIMEI: " & CarIMEI & ControlChars.NewLine & "GPS Latitude: " & CarGPS.Latitude & ControlChars.NewLine & "GPS Longitude: " & CarGPS.Longitude & ControlChars.NewLine & "GPS Speed: " & CarGPS.Speed & ControlChars.NewLine & "Trip: " & Trip & ControlChars.NewLine & "Taxibon: " & Taxibon
        If Not EventLog.SourceExists(sSource) Then EventLog.CreateEventSource(sSource, sLog)
        EventLog.WriteEntry(sSource, EventMessage, EventLogEntryType.Information, 234)
            
        ' Code 104 is stamped with odometer 0 whether or not the coupon turns out to be valid.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)

        Try
            Dim result As New GarvolioConfirmation
            If CheckTaxibon(Taxibon) Then
                Dim myDBConnection As New SqlClient.SqlConnection
                myDBConnection.ConnectionString = BuildServiceConnectionString()

                Dim strSQL As String = ""
                ' Status and Trip are Integers concatenated as digits. The reference is the only
                ' parameter.
                strSQL = "Update coupons set cou_gebruik=getdate(), cou_actief=" & Status & ", cou_rit= " & Trip & " where cou_referentie=@referentie"
                
                Try
                    myDBConnection.Open()
                    Dim cmdDBWork As New SqlClient.SqlCommand(strSQL, myDBConnection)
                    cmdDBWork.Parameters.Add("@referentie", SqlDbType.NVarChar).Value = If(Taxibon, "")
                    ' The code is the number of coupons updated. If the reference matches no row,
                    ' the answer is ResultCode 0 with SUCCESS.
                    result.ResultCode = cmdDBWork.ExecuteNonQuery()
                    result.ResultMessage = "SUCCESS"
                    Return result
                Catch ex As Exception
                    result.ResultCode = -1
                    result.ResultMessage = ex.Message
                    Return result
                Finally
                    myDBConnection.Close()
                End Try

            Else
                result.ResultCode = -1
                result.ResultMessage = "TAXIBON INVALID"
                Return result
            End If
        Catch ex As Exception
            ' The outer Catch handles exceptions from CheckTaxibon or from building the
            ' connection. Database errors are answered by the inner Catch.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        End Try

    End Function
    
    ''' <summary>
    ''' Stores a device's push token and device ID on the terminal row that matches the caller's
    ''' credentials. Unlike the Taxibon method, the input, including the token, is logged before the
    ''' user check.
    ''' </summary>
    <WebMethod(Description:="Update token for device on Taxis Garvolio network")> _
    Public Function UpdateGarvolioToken(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal DeviceToken As String, ByVal DeviceID As String) As GarvolioConfirmation
        'Log input parameters
        Dim sSource As String = "Taxis Garvolio Soap Server"
        Dim sLog As String = "Taxis Garvolio Soap Server"
        Dim EventMessage As String = "UpdateGarvolioToken " & ControlChars.NewLine & "Terminal: " & Terminal & ControlChars.NewLine & "Logincode: " & Logincode & ControlChars.NewLine & "Password: ********" & ControlChars.NewLine & "DeviceID: " & DeviceID & ControlChars.NewLine & "Token: " & DeviceToken & ControlChars.NewLine
        If Not EventLog.SourceExists(sSource) Then EventLog.CreateEventSource(sSource, sLog)
        EventLog.WriteEntry(sSource, EventMessage, EventLogEntryType.Information, 234)

        'Check for existing users
        If Not CheckUser(Terminal, Logincode, Password) Then
            Dim resultbad As New GarvolioConfirmation
            resultbad.ResultCode = -1
            resultbad.ResultMessage = "USER NOT FOUND"
            Return resultbad
        End If
        
        Dim result As New GarvolioConfirmation
        Dim myDBConnection As New SqlClient.SqlConnection
        myDBConnection.ConnectionString = BuildServiceConnectionString()

        Dim strSQL As String = ""
        ' The row is chosen by the same terminal, login and password triple that CheckUser just
        ' accepted. A Nothing value is sent as an empty string, so it can only match an empty
        ' column.
        strSQL = "Update terminals set ter_token=@token, ter_apparaatcode= @apparaatcode where ter_code=@code AND ter_inlognaam=@inlognaam and ter_paswoord=@paswoord"

        Try
            myDBConnection.Open()
            Dim cmdDBWork As New SqlClient.SqlCommand(strSQL, myDBConnection)
            cmdDBWork.Parameters.Add("@token", SqlDbType.NVarChar).Value = If(DeviceToken, "")
            cmdDBWork.Parameters.Add("@apparaatcode", SqlDbType.NVarChar).Value = If(DeviceID, "")
            cmdDBWork.Parameters.Add("@code", SqlDbType.NVarChar).Value = If(Terminal, "")
            cmdDBWork.Parameters.Add("@inlognaam", SqlDbType.NVarChar).Value = If(Logincode, "")
            cmdDBWork.Parameters.Add("@paswoord", SqlDbType.NVarChar).Value = If(Password, "")
            ' The code is the number of terminal rows changed. 0 means no row matched the exact
            ' triple, even though the message reads SUCCESS.
            result.ResultCode = cmdDBWork.ExecuteNonQuery()
            result.ResultMessage = "SUCCESS"
            Return result
        Catch ex As Exception
            result.ResultCode = -1
            result.ResultMessage = ex.Message
            Return result
        Finally
            myDBConnection.Close()
        End Try
    End Function
    
    ''' <summary>
    ''' Passes a token from the push server to RegisterToken and turns its Boolean answer into 0
    ''' SUCCESS or -1 FAILED. No credentials are checked and nothing is logged.
    ''' </summary>
    <WebMethod(Description:="Update or insert token from push server")> _
    Public Function UpdateGarvolioPush(ByVal Token As String) As GarvolioConfirmation
        Dim result As New GarvolioConfirmation
        ' Any exception from RegisterToken is not caught here, so it reaches the SOAP caller
        ' rather than becoming a -1 result.
        If RegisterToken(Token) Then
            result.ResultCode = 0
            result.ResultMessage = "SUCCESS"
        Else
            result.ResultCode = -1
            result.ResultMessage = "FAILED"
        End If
        Return result
    End Function
    
End Class
