Imports System.Web.Services
Imports System.Data.SqlClient

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Looks up one planning row by its external trip number and copies its 39 columns into a
    ''' response. The response starts as -1 and "FAILED", and stays that way when no row matches. So
    ''' a caller tells a missing trip from a found one by Resultcode alone. There is no Catch, so
    ''' database errors reach the caller after the Finally closes the connection.
    ''' </summary>
    Private Function CheckGarvolioExternalInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TripID As Integer) As Garvolio.GarvolioTripStatusInfoResponse
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim xdatareader As SqlDataReader
        Dim sSQL As String
        Dim GarvolioTripStatusInfoResponse As New Garvolio.GarvolioTripStatusInfoResponse
        GarvolioTripStatusInfoResponse.Resultcode = -1
        GarvolioTripStatusInfoResponse.ResultMessage = "FAILED"
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            ' TripID is an Integer, so it is written into the SQL as plain digits. Each column is
            ' wrapped in isnull, so the reader hands back 0 or an empty string instead of DBNull.
            ' The assignments below need that, because a DBNull cannot be converted into these
            ' typed properties.
            sSQL = "select TOP 1 pla_id, " & _
                                    "isnull(pla_extern_ritnummer,0), " & _
                                    "isnull(pla_datum,0), " & _
                                    "isnull(pla_tijdstip,0), " & _
                                    "isnull(pla_tijdstip_bestemmen,0), " & _
                                    "isnull(pla_tijdstip_vrijmelden,0), " & _
                                    "isnull(pla_ophstraat,''), " & _
                                    "isnull(pla_ophnummer,''), " & _
                                    "isnull(pla_ophnummertoe,''), " & _
                                    "isnull(pla_ophpostcode,''), " & _
                                    "isnull(pla_ophstad,''), " & _
                                    "isnull(pla_besstraat,''), " & _
                                    "isnull(pla_bestnummer,''), " & _
                                    "isnull(pla_bestnummertoe,''), " & _
                                    "isnull(pla_bestpostcode,''), " & _
                                    "isnull(pla_beststad,''), " & _
                                    "isnull(pla_opmerking,''), " & _
                                    "isnull(pla_lopers,0), " & _
                                    "isnull(pla_rollers,0), " & _
                                    "isnull(pla_rolstoel,0), " & _
                                    "isnull(pla_soortvervoer,''), " & _
                                    "isnull(pla_soortwagen,''), " & _
                                    "isnull(pla_naam_reiziger,''), " & _
                                    "isnull(pla_totaal,0), " & _
                                    "isnull(pla_btw,0), " & _
                                    "isnull(pla_btw_perc,0), " & _
                                    "isnull(pla_netto,0), " & _
                                    "isnull(pla_pasnummer,''), " & _
                                    "isnull(pla_odo_start,0), " & _
                                    "isnull(pla_odo_stop,0), " & _
                                    "isnull(pla_zone_aantal,''), " & _
                                    "isnull(pla_status,''), " & _
                                    "isnull(pla_planning,0), " & _
                                    "isnull(pla_planning_taxis,0), " & _
                                    "isnull(pla_planning_chauffeur,0), " & _
                                    "isnull(pla_route,0), " & _
                                    "isnull(pla_van,0), " & _
                                    "isnull(pla_naar,0), " & _
                                    "isnull(pla_eigenaar,'') " & _
                   "from planning " & _
                   "where pla_extern_ritnummer = " & TripID
            xconn.Open()
            ' Fields are read by position. Index 0 is pla_id and index 38 is pla_eigenaar, in the
            ' same order as the select list. Inserting a column anywhere but the end of that list
            ' shifts every index after it.
            xdatareader = New SqlCommand(sSQL, xconn).ExecuteReader
            ' TOP 1 limits the result to at most one row, so this loop body runs once or not at
            ' all.
            While xdatareader.Read()
                GarvolioTripStatusInfoResponse.pla_id = xdatareader.Item(0)
                GarvolioTripStatusInfoResponse.pla_extern = xdatareader.Item(1)
                GarvolioTripStatusInfoResponse.pla_datum = xdatareader.Item(2)
                GarvolioTripStatusInfoResponse.pla_tijdstip = xdatareader.Item(3)
                GarvolioTripStatusInfoResponse.pla_tijdstip_bestemmen = xdatareader.Item(4)
                GarvolioTripStatusInfoResponse.pla_tijdstip_vrijmelden = xdatareader.Item(5)
                GarvolioTripStatusInfoResponse.pla_ophstraat = xdatareader.Item(6)
                GarvolioTripStatusInfoResponse.pla_ophnummer = xdatareader.Item(7)
                GarvolioTripStatusInfoResponse.pla_ophnummertoe = xdatareader.Item(8)
                GarvolioTripStatusInfoResponse.pla_ophpostcode = xdatareader.Item(9)
                GarvolioTripStatusInfoResponse.pla_ophstad = xdatareader.Item(10)
                GarvolioTripStatusInfoResponse.pla_besstraat = xdatareader.Item(11)
                GarvolioTripStatusInfoResponse.pla_bestnummer = xdatareader.Item(12)
                GarvolioTripStatusInfoResponse.pla_bestnummertoe = xdatareader.Item(13)
                GarvolioTripStatusInfoResponse.pla_bestpostcode = xdatareader.Item(14)
                GarvolioTripStatusInfoResponse.pla_beststad = xdatareader.Item(15)
                GarvolioTripStatusInfoResponse.pla_opmerking = xdatareader.Item(16)
                GarvolioTripStatusInfoResponse.pla_lopers = xdatareader.Item(17)
                GarvolioTripStatusInfoResponse.pla_rollers = xdatareader.Item(18)
                GarvolioTripStatusInfoResponse.pla_rolstoel = xdatareader.Item(19)
                GarvolioTripStatusInfoResponse.pla_soortvervoer = xdatareader.Item(20)
                GarvolioTripStatusInfoResponse.pla_soortwagen = xdatareader.Item(21)
                GarvolioTripStatusInfoResponse.pla_naam_reiziger = xdatareader.Item(22)
                GarvolioTripStatusInfoResponse.pla_totaal = xdatareader.Item(23)
                GarvolioTripStatusInfoResponse.pla_btw = xdatareader.Item(24)
                GarvolioTripStatusInfoResponse.pla_btw_perc = xdatareader.Item(25)
                GarvolioTripStatusInfoResponse.pla_netto = xdatareader.Item(26)
                GarvolioTripStatusInfoResponse.pla_pasnummer = xdatareader.Item(27)
                GarvolioTripStatusInfoResponse.pla_odo_start = xdatareader.Item(28)
                GarvolioTripStatusInfoResponse.pla_odo_stop = xdatareader.Item(29)
                GarvolioTripStatusInfoResponse.pla_zone_aantal = xdatareader.Item(30)
                GarvolioTripStatusInfoResponse.pla_status = xdatareader.Item(31)
                GarvolioTripStatusInfoResponse.pla_planning = xdatareader.Item(32)
                GarvolioTripStatusInfoResponse.pla_planning_taxis = xdatareader.Item(33)
                GarvolioTripStatusInfoResponse.pla_planning_chauffeur = xdatareader.Item(34)
                GarvolioTripStatusInfoResponse.pla_route = xdatareader.Item(35)
                GarvolioTripStatusInfoResponse.pla_van = xdatareader.Item(36)
                GarvolioTripStatusInfoResponse.pla_naar = xdatareader.Item(37)
                GarvolioTripStatusInfoResponse.pla_eigenaar = xdatareader.Item(38)
                ' Success is only recorded inside the loop, that is, only after a row has actually
                ' been read and copied.
                GarvolioTripStatusInfoResponse.Resultcode = 0
                GarvolioTripStatusInfoResponse.ResultMessage = "SUCCESS"
            End While
            ' The reader is closed before the Finally closes its connection.
            xdatareader.Close()
            CheckGarvolioExternalInfo = GarvolioTripStatusInfoResponse
        Finally
            xconn.Close()
        End Try
        Return CheckGarvolioExternalInfo
    End Function

    ''' <summary>
    ''' Inserts one row into Transacties and reports whether the insert worked. Any exception from
    ''' opening the connection or running the insert is caught, and the method returns False. A
    ''' failure while building the connection string has no Catch, so it propagates to the caller.
    ''' </summary>
    Private Function RegisterTransaction(ByVal Reg_tra_gebruiker As Integer, ByVal Reg_tra_code As Integer, ByVal Reg_tra_opmerking As String, ByVal Reg_tra_wagen As Integer, ByVal Reg_tra_chauffeur As Integer, ByVal Reg_tra_rit As Integer, ByVal Reg_tra_ritstaat As Integer) As Boolean
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim sSQL As String
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            ' The values must follow the column list, not the parameter order of the method. So
            ' the order is gebruiker, opmerking, ritstaat, rit, wagen, chauffeur, code. For
            ' example, a call with gebruiker 5, code 12, wagen 3, chauffeur 8, rit 100 and
            ' ritstaat 2 builds VALUES (5,@tra_opmerking,2,100,3,8,12). The integers go in as
            ' literals and only the free-text remark is a parameter.
            sSQL = "INSERT INTO Transacties " & _
                           "(tra_gebruiker, tra_opmerking, tra_ritstaat, tra_rit, tra_wagen, tra_chauffeur, tra_code) " & _
                   "VALUES (" & _
                           Reg_tra_gebruiker & "," & _
                           "@tra_opmerking," & _
                           Reg_tra_ritstaat & "," & _
                           Reg_tra_rit & "," & _
                           Reg_tra_wagen & "," & _
                           Reg_tra_chauffeur & "," & _
                           Reg_tra_code & _
                   ")"
            Try
                xconn.Open()
                Dim xcom As New SqlCommand(sSQL, xconn)
                ' A Nothing remark is stored as an empty string. Passing Nothing to AddWithValue
                ' would leave the parameter without a value, and the command would then fail.
                xcom.Parameters.AddWithValue("@tra_opmerking", If(Reg_tra_opmerking, String.Empty))
                xcom.ExecuteNonQuery()
                ' The result is given by assigning to the function name, since the method has no
                ' Return statement.
                RegisterTransaction = True
            Catch ex As Exception
                RegisterTransaction = False
            Finally
                xconn.Close()
            End Try
        Finally
            ' The inner Finally has already closed the connection. A second Close on a closed
            ' SqlConnection does nothing.
            xconn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Does the same as RegisterTransaction, but takes no trip argument. The database picks the
    ''' trip at insert time from planning, using the highest pla_id among rows with status 'W'.
    ''' </summary>
    Private Function RegisterMaxTripTransaction(ByVal Reg_tra_gebruiker As Integer, ByVal Reg_tra_code As Integer, ByVal Reg_tra_opmerking As String, ByVal Reg_tra_wagen As Integer, ByVal Reg_tra_chauffeur As Integer, ByVal Reg_tra_ritstaat As Integer) As Boolean
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim sSQL As String
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            ' When no planning row has status 'W', the subquery yields NULL and tra_rit is
            ' inserted as NULL. If the column does not accept NULL, the insert throws, and the
            ' Catch below turns that into False.
            sSQL = "INSERT INTO Transacties " & _
                           "(tra_gebruiker, tra_opmerking, tra_ritstaat, tra_rit, tra_wagen, tra_chauffeur, tra_code) " & _
                   "VALUES (" & _
                           Reg_tra_gebruiker & "," & _
                           "@tra_opmerking," & _
                           Reg_tra_ritstaat & "," & _
                           "(select max(pla_id) as waarde from planning where pla_status='W')," & _
                           Reg_tra_wagen & "," & _
                           Reg_tra_chauffeur & "," & _
                           Reg_tra_code & _
                   ")"
            Try
                xconn.Open()
                Dim xcom As New SqlCommand(sSQL, xconn)
                ' Nothing becomes an empty string here too, so that the remark parameter always
                ' has a value.
                xcom.Parameters.AddWithValue("@tra_opmerking", If(Reg_tra_opmerking, String.Empty))
                xcom.ExecuteNonQuery()
                RegisterMaxTripTransaction = True
            Catch ex As Exception
                RegisterMaxTripTransaction = False
            Finally
                xconn.Close()
            End Try
        Finally
            xconn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest dos_id in dossiers for one debtor. If the debtor has no dossiers, the
    ''' result is 0. Because isnull(max(...),0) is an aggregate, it always returns exactly one row,
    ''' so the loop runs once and always sets the result. For example, a debtor with dossiers 4, 9
    ''' and 15 gives 15, and an unknown debtor gives 0. Exceptions propagate to the caller after the
    ''' connection is closed.
    ''' </summary>
    Private Function GetMaxDossierByID(ByVal Debiteur As Integer) As Integer
        Dim xconn As New SqlConnection
        Dim xdatareader As SqlDataReader
        Dim sSQL As String
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            sSQL = "select isnull(max(dos_id),0) as waarde from dossiers where dos_debiteur=" & Debiteur
            xconn.Open()
            xdatareader = New SqlCommand(sSQL, xconn).ExecuteReader
            While xdatareader.Read()
                GetMaxDossierByID = xdatareader.Item(0)
            End While
            xdatareader.Close()
        Finally
            xconn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a license response without any lookup. Email address, install code and package are
    ''' echoed back from the request. Sessions and users are fixed at 1, Blocked is False, and
    ''' Resultcode is 0. The period runs from the moment of the call to exactly 30 days later. For
    ''' example, a call at 09:15 on one day gets an EndDate at 09:15 thirty days on. A Nothing
    ''' License throws a NullReferenceException on its first member access.
    ''' </summary>
    Private Function CheckLicense(ByVal License As Garvolio.GarvolioLicense) As Garvolio.GarvolioLicenseResponse
        Dim license_response As New Garvolio.GarvolioLicenseResponse
        With license_response
            .Blocked = False
            .EmailAddress = License.EmailAddress
            .Resultcode = 0
            .Installcode = License.Installcode
            .ResultMessage = "SUCCESS"
            .Package = License.Package
            .SerialKey = "<SERIAL_KEY>"
            .Sessions = 1
            .Users = 1
            .StartDate = Date.Now
            .EndDate = Date.Now.AddDays(30)
        End With
        Return license_response
    End Function

    ''' <summary>
    ''' Returns the highest pla_id whose pla_temp equals the given key, or 0 when none matches.
    ''' max() wrapped in isnull always yields one row, so Result is set once. A Nothing key is sent
    ''' as an empty string, so it only matches rows whose pla_temp is an empty string.
    ''' </summary>
    Private Function CheckTaxisnetTrip(ByVal GarvolioKey As String) As Integer
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim xdatareader As SqlDataReader
        Dim sSQL As String
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            sSQL = "select isnull(max(pla_id),0) " & _
                   "as Aantal From planning " & _
                   "where pla_temp=@pla_temp"
            Dim Result As Integer = 0
            xconn.Open()
            xcomm = New SqlCommand(sSQL, xconn)
            xcomm.Parameters.AddWithValue("@pla_temp", If(GarvolioKey, String.Empty))
            xdatareader = xcomm.ExecuteReader
            While xdatareader.Read()
                Result = xdatareader.Item(0)
            End While
            xdatareader.Close()
            CheckTaxisnetTrip = Result
        Finally
            xconn.Close()
        End Try
        Return CheckTaxisnetTrip
    End Function

    ''' <summary>
    ''' Fetches the newest active message with a fixed nie_tos value. Sorting by nie_datum
    ''' descending and taking TOP 1 gives at most one row, the latest. When no message qualifies,
    ''' the response keeps -1 and "FAILED". A NULL in any of the four columns is not wrapped in
    ''' isnull, so the assignments below would receive DBNull.
    ''' </summary>
    Private Function CheckNewsInfo() As Garvolio.GarvolioNewsInfo
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim xdatareader As SqlDataReader
        Dim sSQL As String
        Dim GarvolioNewsInfoResponse As New Garvolio.GarvolioNewsInfo
        GarvolioNewsInfoResponse.Resultcode = -1
        GarvolioNewsInfoResponse.ResultMessage = "FAILED"
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            sSQL = "select TOP 1 nie_id, nie_bericht, nie_code, nie_datum " & _
                   "From Nieuwsberichten " & _
                   "where nie_actief=1 and nie_tos = 'FFFFFFFFFF' " & _
                   "order by nie_datum desc"
            xconn.Open()
            xdatareader = New SqlCommand(sSQL, xconn).ExecuteReader
            While xdatareader.Read()
                GarvolioNewsInfoResponse.nie_id = xdatareader.Item(0)
                GarvolioNewsInfoResponse.nie_bericht = xdatareader.Item(1)
                GarvolioNewsInfoResponse.nie_code = xdatareader.Item(2)
                GarvolioNewsInfoResponse.nie_datum = xdatareader.Item(3)
                GarvolioNewsInfoResponse.Resultcode = 0
                GarvolioNewsInfoResponse.ResultMessage = "SUCCESS"
            End While
            xdatareader.Close()
            CheckNewsInfo = GarvolioNewsInfoResponse
        Finally
            xconn.Close()
        End Try
        Return CheckNewsInfo
    End Function

    ''' <summary>
    ''' Works like CheckNewsInfo, but the caller supplies the nie_tos value as a parameter. A
    ''' Nothing TOS is sent as an empty string, so it only finds messages whose nie_tos is an empty
    ''' string.
    ''' </summary>
    Private Function CheckNewsInfoByTOS(ByVal TOS As String) As Garvolio.GarvolioNewsInfo
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim xdatareader As SqlDataReader
        Dim sSQL As String
        Dim GarvolioNewsInfoResponse As New Garvolio.GarvolioNewsInfo
        GarvolioNewsInfoResponse.Resultcode = -1
        GarvolioNewsInfoResponse.ResultMessage = "FAILED"
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            sSQL = "select TOP 1 nie_id, nie_bericht, nie_code, nie_datum " & _
                   "From Nieuwsberichten " & _
                   "where nie_actief=1 and nie_tos=@nie_tos " & _
                   "order by nie_datum desc"
            xconn.Open()
            xcomm = New SqlCommand(sSQL, xconn)
            xcomm.Parameters.AddWithValue("@nie_tos", If(TOS, String.Empty))
            xdatareader = xcomm.ExecuteReader
            While xdatareader.Read()
                GarvolioNewsInfoResponse.nie_id = xdatareader.Item(0)
                GarvolioNewsInfoResponse.nie_bericht = xdatareader.Item(1)
                GarvolioNewsInfoResponse.nie_code = xdatareader.Item(2)
                GarvolioNewsInfoResponse.nie_datum = xdatareader.Item(3)
                GarvolioNewsInfoResponse.Resultcode = 0
                GarvolioNewsInfoResponse.ResultMessage = "SUCCESS"
            End While
            xdatareader.Close()
            CheckNewsInfoByTOS = GarvolioNewsInfoResponse
        Finally
            xconn.Close()
        End Try
        Return CheckNewsInfoByTOS
    End Function

    ''' <summary>
    ''' Counts active Terminals rows where terminal code, login name and password all match, and
    ''' returns True when there is at least one. Duplicate matching rows still give True.
    ''' ExecuteScalar returns the single count value, which CType converts to Integer. Nothing
    ''' arguments become empty strings, so they match only rows that store empty strings.
    ''' PushGarvolioDriverToCar writes the row this query looks for.
    ''' </summary>
    Private Function CheckUser(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As Boolean
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim sSQL As String
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            sSQL = "select count(*) as Aantal " & _
                   "From Terminals " & _
                   "where ter_actief=1 AND " & _
                         "ter_code = @ter_code AND " & _
                         "ter_inlognaam = @ter_inlognaam AND " & _
                         "ter_paswoord = @ter_paswoord"
            xconn.Open()
            xcomm = New SqlCommand(sSQL, xconn)
            xcomm.Parameters.AddWithValue("@ter_code", If(Terminal, String.Empty))
            xcomm.Parameters.AddWithValue("@ter_inlognaam", If(Logincode, String.Empty))
            xcomm.Parameters.AddWithValue("@ter_paswoord", If(Password, String.Empty))
            CheckUser = CType(xcomm.ExecuteScalar, Integer) > 0
        Finally
            xconn.Close()
        End Try
        Return CheckUser
    End Function

    ''' <summary>
    ''' Uses the same count-and-compare approach as CheckUser, against active rows of ESVGebruikers,
    ''' matching on login name and password only.
    ''' </summary>
    Private Function CheckESV(ByVal Logincode As String, ByVal Password As String) As Boolean
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim sSQL As String
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            sSQL = "select count(*) as Aantal " & _
                   "From ESVGebruikers " & _
                   "where ege_actief=1 AND " & _
                         "ege_inlognaam = @ege_inlognaam AND " & _
                         "ege_wachtwoord = @ege_wachtwoord"
            xconn.Open()
            xcomm = New SqlCommand(sSQL, xconn)
            xcomm.Parameters.AddWithValue("@ege_inlognaam", If(Logincode, String.Empty))
            xcomm.Parameters.AddWithValue("@ege_wachtwoord", If(Password, String.Empty))
            CheckESV = CType(xcomm.ExecuteScalar, Integer) > 0
        Finally
            xconn.Close()
        End Try
        Return CheckESV
    End Function

    Private Function CheckMAC(ByVal MAC As String) As Boolean
        CheckMAC = True
    End Function

    ''' <summary>
    ''' Returns True when ExterneBronnen holds at least one row whose ebr_code equals Owner. Nothing
    ''' is compared as an empty string. Database errors propagate after the connection is closed.
    ''' </summary>
    Private Function CheckOwner(ByVal Owner As String) As Boolean
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Dim sSQL As String
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            sSQL = "select count(*) as Aantal " & _
                   "From ExterneBronnen " & _
                   "where ebr_code= @ebr_code"
            xconn.Open()
            xcomm = New SqlCommand(sSQL, xconn)
            xcomm.Parameters.AddWithValue("@ebr_code", If(Owner, String.Empty))
            CheckOwner = CType(xcomm.ExecuteScalar, Integer) > 0
        Finally
            xconn.Close()
        End Try
        Return CheckOwner
    End Function

    ''' <summary>
    ''' Auto-connect: the terminal code is the car's taxis number and the login code the driver's.
    ''' Connects that active driver to that active car on the terminal row, so that the login then
    ''' passes CheckUser; the row is inserted when the terminal code is new.
    ''' </summary>
    Private Function PushGarvolioDriverToCar(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As Garvolio.GarvolioConfirmation
        Dim Confirmation As New Garvolio.GarvolioConfirmation
        ' CheckDriverTaxis and CheckCarTaxis are read here as returning an object whose ID is 0
        ' when nothing was found. Both lookups run before the check.
        Dim Driver As GarvolioChauffeur = CheckDriverTaxis(If(Logincode, String.Empty))
        Dim Car As GarvolioWagen = CheckCarTaxis(Terminal)
        If Driver.ID = 0 Or Car.ID = 0 Then
            Confirmation.ResultCode = -1
            ' The driver is tested first. When both the driver and the car are missing, the
            ' message is "DRIVER NOT FOUND".
            Confirmation.ResultMessage = If(Driver.ID = 0, "DRIVER NOT FOUND", "CAR NOT FOUND")
            Return Confirmation
        End If
        Dim xconn As New SqlConnection
        Dim xcomm As New SqlCommand
        Try
            xconn.ConnectionString = BuildServiceConnectionString()
            xconn.Open()
            ' Update first, insert only if needed. ExecuteNonQuery returns the number of rows
            ' changed, and 0 means no Terminals row has this ter_code. The insert then reuses the
            ' same five parameters by changing only CommandText. Either way the row ends up active
            ' with the given login and password, so CheckUser finds it afterwards.
            xcomm = New SqlCommand("update Terminals set ter_inlognaam = @ter_inlognaam, ter_paswoord = @ter_paswoord, " & _
                                   "ter_actief = 1, ter_wagen = @ter_wagen, ter_chauffeur = @ter_chauffeur where ter_code = @ter_code", xconn)
            xcomm.Parameters.AddWithValue("@ter_code", If(Terminal, String.Empty))
            xcomm.Parameters.AddWithValue("@ter_inlognaam", If(Logincode, String.Empty))
            xcomm.Parameters.AddWithValue("@ter_paswoord", If(Password, String.Empty))
            xcomm.Parameters.AddWithValue("@ter_wagen", Car.ID)
            xcomm.Parameters.AddWithValue("@ter_chauffeur", Driver.ID)
            If xcomm.ExecuteNonQuery() = 0 Then
                xcomm.CommandText = "insert into Terminals (ter_code, ter_inlognaam, ter_paswoord, ter_actief, ter_wagen, ter_chauffeur) " & _
                                    "values (@ter_code, @ter_inlognaam, @ter_paswoord, 1, @ter_wagen, @ter_chauffeur)"
                xcomm.ExecuteNonQuery()
            End If
            ' Success is set only after the update or insert has finished. A database exception
            ' skips this line and leaves the method through the Finally, to be caught by
            ' CheckGarvolioCredentials.
            Confirmation.ResultCode = 0
            Confirmation.ResultMessage = "SUCCESS"
        Finally
            xconn.Close()
        End Try
        Return Confirmation
    End Function


    ''' <summary>
    ''' Web entry point for logging in. It writes the call to the event log, then checks the
    ''' terminal, login and password with CheckUser. When that fails and CheckAutoConnectDriver
    ''' returns True, it tries PushGarvolioDriverToCar and then asks CheckUser again. Only that
    ''' second check decides the outcome. Any exception, from the event log or the database, comes
    ''' back as ResultCode -1 with the exception text as the message.
    ''' </summary>
    <WebMethod(Description:="Check credentials on Taxis Garvolio server")> _
    Public Function CheckGarvolioCredentials(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As Garvolio.GarvolioConfirmation
        Try
            Dim sMessage As String
            Dim sSource As String
            Dim sLog As String
            sSource = "Taxis Garvolio Soap Server"
            sLog = "Taxis Garvolio Soap Server"
            ' The terminal and login code are logged in clear text, but the password is masked.
            sMessage = "CheckGarvolioCredentials " & vbNewLine & _
                                "Terminal: " & Terminal & vbNewLine & _
                                "Logincode: " & Logincode & vbNewLine & _
                                "Pasword: ********"
            ' An event source must exist before WriteEntry can use it. Creating one needs rights
            ' to write to the registry, and without them the Catch below returns the exception
            ' message.
            If Not EventLog.SourceExists(sSource) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If
            EventLog.WriteEntry(sSource, sMessage, EventLogEntryType.Information, 234)
            If Not EventLog.SourceExists(sSource) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If
            EventLog.WriteEntry(sSource, sMessage, EventLogEntryType.Information, 234)

            ' A login that already matches an active terminal row returns at once, without trying
            ' auto-connect.
            If CheckUser(Terminal, Logincode, Password) Then
                Dim sSuccess As New Garvolio.GarvolioConfirmation
                With sSuccess
                    .ResultCode = 0
                    .ResultMessage = "SUCCESS"
                End With
                Return sSuccess
            End If
            Dim GarvolioConfirmationAutomatic As New Garvolio.GarvolioConfirmation
            ' This confirmation is only filled in by PushGarvolioDriverToCar. Its ResultCode is
            ' not checked here, because the second CheckUser below decides.
            If CheckAutoConnectDriver() = True Then
                GarvolioConfirmationAutomatic = PushGarvolioDriverToCar(Terminal, Logincode, Password)
            End If
            ' If auto-connect did not produce a matching row, "USER NOT FOUND" replaces any
            ' "DRIVER NOT FOUND" or "CAR NOT FOUND" message from PushGarvolioDriverToCar. The same
            ' applies when auto-connect is off.
            If Not CheckUser(Terminal, Logincode, Password) Then
                GarvolioConfirmationAutomatic.ResultCode = -1
                GarvolioConfirmationAutomatic.ResultMessage = "USER NOT FOUND"
                Return GarvolioConfirmationAutomatic
            End If

            GarvolioConfirmationAutomatic.ResultCode = 0
            GarvolioConfirmationAutomatic.ResultMessage = "SUCCESS"
            Return GarvolioConfirmationAutomatic
        Catch sx As Exception
            Return New Garvolio.GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = sx.Message}
        End Try
    End Function

    ''' <summary>
    ''' Logs the license request, including install code, package and email, and returns whatever
    ''' CheckLicense builds. A Nothing License throws while the log message is built. The Catch then
    ''' returns Resultcode -1 with the exception text.
    ''' </summary>
    <WebMethod(Description:="Check license on Taxis Garvolio server")> _
    Public Function CheckGarvolioLicense(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal License As Garvolio.GarvolioLicense) As Garvolio.GarvolioLicenseResponse
        Try
            Dim sMessage As String
            Dim sSource As String
            Dim sLog As String
            sSource = "Taxis Garvolio Soap Server"
            sLog = "Taxis Garvolio Soap Server"
            sMessage = "CheckGarvolioLicense " & vbNewLine & _
                                "Terminal: " & Terminal & vbNewLine & _
                                "Logincode: " & Logincode & vbNewLine & _
                                "Password: ********" & vbNewLine & _
                                "Installcode: " & License.Installcode & vbNewLine & _
                                "Package: " & License.Package & vbNewLine & _
                                "Email: " & License.EmailAddress
            If Not EventLog.SourceExists(sSource) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If
            EventLog.WriteEntry(sSource, sMessage, EventLogEntryType.Information, 234)

            ' The response comes from CheckLicense alone, so its dates are measured from the
            ' moment of this call.
            Return CheckLicense(License)
        Catch sx As Exception
            Return New Garvolio.GarvolioLicenseResponse With {.Resultcode = -1, .ResultMessage = sx.Message}
        End Try
    End Function

    ''' <summary>
    ''' Returns the service connection string when the pincode matches, with the login name and
    ''' password taken out. Otherwise it returns the text "Wrong pincode". Errors are also returned
    ''' as plain text, so a caller cannot tell a result from an error by type.
    ''' </summary>
    <WebMethod(Description:="Check Taxis Garvolio server location")> _
    Public Function CheckGarvolioPath(ByVal Pincode As String) As String
        Try
            If Pincode = "<PINCODE>" Then
                ' The server's location only: the login's name and password stay on the server.
                Dim Location As New SqlConnectionStringBuilder(BuildServiceConnectionString())
                ' SqlConnectionStringBuilder maps keyword synonyms onto its standard names when it
                ' parses the string. Remove returns False without throwing when the key is absent,
                ' for example with integrated security.
                Location.Remove("User ID")
                Location.Remove("Password")
                Return Location.ConnectionString
            Else
                Return "Wrong pincode"
            End If
        Catch sx As Exception
            Return sx.Message
        End Try
    End Function

    ''' <summary>
    ''' Liveness check for the SOAP service. It writes one event log entry and returns ResultCode 0
    ''' with SoapServerVersion as the message. If the event log cannot be written, it returns -1
    ''' with the exception text.
    ''' </summary>
    <WebMethod(Description:="Check Taxis Garvolio SOAP server")> _
    Public Function CheckGarvolioSoap() As Garvolio.GarvolioConfirmation
        Dim SoapConfirmation As New Garvolio.GarvolioConfirmation
        Try
            Dim sMessage As String
            Dim sSource As String
            Dim sLog As String
            sSource = "Taxis Garvolio Soap Server"
            sLog = "Taxis Garvolio Soap Server"
            sMessage = "CheckGarvolioSoap"
            If Not EventLog.SourceExists(sSource) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If
            EventLog.WriteEntry(sSource, sMessage, EventLogEntryType.Information, 234)

            SoapConfirmation.ResultCode = 0
            ' The message carries the version string rather than "SUCCESS", so callers check
            ' ResultCode to tell success from failure.
            SoapConfirmation.ResultMessage = SoapServerVersion
            Return SoapConfirmation
        Catch sx As Exception
            SoapConfirmation.ResultCode = -1
            SoapConfirmation.ResultMessage = sx.Message
            Return SoapConfirmation
        End Try
    End Function

End Class
