' Looks up vehicles, terminals, postcode rows, a company setting, station activity and open ride
' counts in a SQL Server database for the web service class. Each method builds its connection
' string with BuildServiceConnectionString, opens its own SqlConnection, runs one query and closes
' the connection in a Finally block, so no connection is shared between calls. There is no Catch
' anywhere, so database and event log errors reach the caller after the connection is closed.
' Lookups return a freshly constructed object whose fields keep their defaults when no row
' matches. CheckCarInfo depends on CheckTerminalInfo: the terminal's Wagen value selects which
' vehicle row it reads.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports System.Diagnostics
Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region "Car, terminal, zip and station lookups"

    ''' <summary>
    ''' Finds the active vehicle whose wag_imei equals Imei. A Nothing Imei is sent as an empty
    ''' string, so it can only match a vehicle stored with an empty IMEI, not one with a NULL IMEI.
    ''' </summary>
    Private Function CheckCarImei(ByVal Imei As String) As GarvolioWagen
        Dim appcon As New SqlConnection
        Dim com As New SqlCommand
        Dim result As New GarvolioWagen
        Try
            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            Dim reader As SqlDataReader
            Dim sQuery As String = "select TOP 1 wag_bdr_id, " & _
                                                  "wag_id, " & _
                                                  "wag_imei, " & _
                                                  "isnull(wag_dat_id,0) " & _
                                     "From Wagens where wag_actief=1 AND wag_imei=@imei"
            appcon.Open()
            com = New SqlCommand(sQuery, appcon)
            ' The IMEI is bound as a parameter, so its text is never part of the SQL string.
            com.Parameters.AddWithValue("@imei", If(Imei, ""))
            reader = com.ExecuteReader
            ' TOP 1 means this loop runs at most once. With no active match the caller gets an
            ' empty GarvolioWagen, never Nothing. Only wag_dat_id is mapped from NULL to 0.
            While reader.Read
                result.Bedrijf = reader.Item(0)
                result.ID = reader.Item(1)
                result.Imei = reader.Item(2)
                result.Datacom = reader.Item(3)
            End While
            reader.Close()

            ' Setting the function name returns the result; the Finally block below still closes
            ' the connection afterwards.
            CheckCarImei = result

        Finally
            ' Close runs even when Open was never reached, for example if building the connection
            ' string threw; closing a connection that was never opened does nothing.
            appcon.Close()
        End Try
    End Function
    ''' <summary>
    ''' Authenticates a terminal by exact match on code, login name and password among active
    ''' terminals, then returns its linked debtor, vehicle and driver. If nothing matches, the
    ''' returned GarvolioTerminal keeps its default field values.
    ''' </summary>
    Private Function CheckTerminalInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As GarvolioTerminal
        Dim appcon As New SqlConnection
        Dim result As New GarvolioTerminal
        Try
            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            Dim reader As SqlDataReader
            ' The isnull wrappers turn a missing debtor, vehicle or driver link into 0. A terminal
            ' with no vehicle therefore reports Wagen 0, and CheckCarInfo then queries wag_id = 0.
            Dim sQuery As String = "select TOP 1 ter_id, " & _
                                     "isnull(ter_debiteur,0), " & _
                                     "isnull(ter_wagen,0), " & _
                                     "isnull(ter_chauffeur,0) " & _
                                     "From Terminals where ter_actief=1 AND " & _
                                           "ter_code = @terminal AND " & _
                                           "ter_inlognaam = @logincode AND " & _
                                           "ter_paswoord = @password"
            ' All three inputs are bound as parameters, each with Nothing mapped to an empty
            ' string, before the connection is opened.
            Dim myCommand As New SqlCommand(sQuery, appcon)
            myCommand.Parameters.AddWithValue("@terminal", If(Terminal, ""))
            myCommand.Parameters.AddWithValue("@logincode", If(Logincode, ""))
            myCommand.Parameters.AddWithValue("@password", If(Password, ""))
            appcon.Open()
            reader = myCommand.ExecuteReader
            While reader.Read
                result.ID = reader.Item(0)
                result.Debiteur = reader.Item(1)
                result.Wagen = reader.Item(2)
                result.Chauffeur = reader.Item(3)
            End While
            ' Close Reader
            reader.Close()
            Return result
        Finally
            appcon.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the full vehicle record linked to the terminal identified by code, login name and
    ''' password. Resultcode and ResultMessage tell the caller whether a vehicle row was found.
    ''' </summary>
    Private Function CheckCarInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As GarvolioCarInfo
        Dim appcon As New SqlConnection
        Dim com As New SqlCommand
        Dim tinfo As New GarvolioTerminal
        ' Runs before the Try block, so a failure in the terminal lookup propagates before this
        ' method opens its own connection. If no terminal matches, tinfo keeps the default values
        ' of a new GarvolioTerminal, and the vehicle query below uses that default Wagen.
        tinfo = CheckTerminalInfo(Terminal, Logincode, Password)
        Dim result As New GarvolioCarInfo
        ' Failure is the starting state, so the result stays -1 and FAILED both when the terminal
        ' lookup matched nothing and when the linked vehicle is inactive or missing.
        result.Resultcode = -1
        result.ResultMessage = "FAILED"
        Try
            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            Dim reader As SqlDataReader
            ' Every column except wag_type is wrapped in isnull, so missing text fields come back
            ' as empty strings and missing numeric or date fields as 0.
            Dim sQuery As String = "select TOP 1 wag_id, " & _
                                                  "isnull(wag_omschrijving,''), " & _
                                                  "isnull(wag_taxis,0), " & _
                                                  "isnull(wag_kenteken,''), " & _
                                                  "isnull(wag_imei,''), " & _
                                                  "isnull(wag_apk,0), " & _
                                                  "isnull(wag_vergunning,0), " & _
                                                  "isnull(wag_model,''), " & _
                                                  "isnull(wag_merk,''), " & _
                                                  "isnull(wag_apk_datum,0), " & _
                                                  "isnull(wag_taxameter_keuring,0), " & _
                                                  "isnull(wag_bct_keuring,0), " & _
                                                  "isnull(wag_bct_activering,0), " & _
                                                  "isnull(wag_bct_identificatie,''), " & _
                                                  "isnull(wag_lopers,0), " & _
                                                  "isnull(wag_rollers,0), " & _
                                                  "wag_type " & _
                                                  "From Wagens where wag_actief=1 AND wag_id = " & tinfo.Wagen
            appcon.Open()
            com = New SqlCommand(sQuery, appcon)
            reader = com.ExecuteReader
            While reader.Read
                result.wag_id = reader.Item(0)
                result.wag_omschrijving = reader.Item(1)
                result.wag_taxis = reader.Item(2)
                result.wag_kenteken = reader.Item(3)
                result.wag_imei = reader.Item(4)
                result.wag_apk = reader.Item(5)
                result.wag_vergunning = reader.Item(6)
                result.wag_model = reader.Item(7)
                result.wag_merk = reader.Item(8)
                result.wag_apk_datum = reader.Item(9)
                result.wag_taxameter_keuring = reader.Item(10)
                result.wag_bct_keuring = reader.Item(11)
                result.wag_bct_activering = reader.Item(12)
                result.wag_bct_identificatie = reader.Item(13)
                result.wag_lopers = reader.Item(14)
                result.wag_rollers = reader.Item(15)
                result.wag_type = reader.Item(16)
                ' Success is set inside the loop, so it is recorded only when a row was actually
                ' read.
                result.Resultcode = 0
                result.ResultMessage = "SUCCESS"
            End While
            reader.Close()

            CheckCarInfo = result

        Finally
            appcon.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the street row for a postcode given as a numeric district part plus letters, for
    ''' example ZipCode 1234 with ZipLetters "AB". Resultcode and resultmessage report whether a row
    ''' was found.
    ''' </summary>
    Private Function CheckZipInfo(ByVal ZipCode As Integer, ByVal ZipLetters As String) As GarvolioZIP
        Dim appcon As New SqlConnection
        Dim com As New SqlCommand
        Dim result As New GarvolioZIP
        result.resultcode = -1
        result.resultmessage = "FAILED"
        Try
            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            Dim reader As SqlDataReader
            ' No column here is wrapped in isnull. The numeric part is concatenated into the text,
            ' giving "str_wijkcode = 1234", while the letters are bound as @zipletters.
            Dim sQuery As String = "select TOP 1 str_id, " & _
                                     "str_wijkcode, " & _
                                     "str_lettercombinatie, " & _
                                     "str_huisnr_van, " & _
                                     "str_huisnr_tm, " & _
                                     "str_reeksindicatie, " & _
                                     "str_straatnaam, " & _
                                     "str_straatnaam_ptt, " & _
                                     "str_straatnaam_nen, " & _
                                     "str_plaatsnaam, " & _
                                     "str_plaatsnaam_ptt, " & _
                                     "str_gemeentenaam, " & _
                                     "str_gemeentecode, " & _
                                     "str_cebucocode, " & _
                                     "str_provincienaam, " & _
                                     "str_zone " & _
                                     "From Straten where str_wijkcode = " & ZipCode & " AND str_lettercombinatie=@zipletters"
            appcon.Open()
            com = New SqlCommand(sQuery, appcon)
            com.Parameters.AddWithValue("@zipletters", If(ZipLetters, ""))
            reader = com.ExecuteReader
            While reader.Read
                result.str_id = reader.Item(0)
                result.str_wijkcode = reader.Item(1)
                result.str_lettercombinatie = reader.Item(2)
                result.str_huisnr_van = reader.Item(3)
                result.str_huisnr_tm = reader.Item(4)
                result.str_reeksindicatie = reader.Item(5)
                result.str_straatnaam = reader.Item(6)
                result.str_straatnaam_ptt = reader.Item(7)
                result.str_straatnaam_nen = reader.Item(8)
                result.str_plaatsnaam = reader.Item(9)
                result.str_plaatsnaam_ptt = reader.Item(10)
                result.str_gemeentenaam = reader.Item(11)
                result.str_gemeentecode = reader.Item(12)
                result.str_cebucocode = reader.Item(13)
                result.str_provincienaam = reader.Item(14)
                result.str_zone = reader.Item(15)
                ' As in CheckCarInfo, only a read row switches the result from -1 and FAILED to 0
                ' and SUCCESS.
                result.resultcode = 0
                result.resultmessage = "SUCCESS"
            End While
            reader.Close()
            CheckZipInfo = result
        Finally
            appcon.Close()
        End Try
    End Function
    ''' <summary>
    ''' Finds the active vehicle by its wag_taxis value and returns the same fields as CheckCarImei.
    ''' A Nothing input is sent as an empty string.
    ''' </summary>
    Private Function CheckCarTaxis(ByVal TaxisWagen As String) As GarvolioWagen
        Dim appcon As New SqlConnection
        Dim com As New SqlCommand
        Dim result As New GarvolioWagen
        Try
            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            Dim reader As SqlDataReader
            Dim sQuery As String = "select TOP 1 wag_bdr_id, " & _
                                                  "wag_id, " & _
                                                  "wag_imei, " & _
                                                  "isnull(wag_dat_id,0) " & _
                                     "From Wagens where wag_actief=1 AND wag_taxis=@taxiswagen"
            appcon.Open()
            com = New SqlCommand(sQuery, appcon)
            ' The value is bound as a string parameter, even though CheckCarInfo reads wag_taxis
            ' with a numeric isnull default of 0.
            com.Parameters.AddWithValue("@taxiswagen", If(TaxisWagen, ""))
            reader = com.ExecuteReader
            While reader.Read
                result.Bedrijf = reader.Item(0)
                result.ID = reader.Item(1)
                result.Imei = reader.Item(2)
                result.Datacom = reader.Item(3)
            End While
            ' Close Reader
            reader.Close()
            CheckCarTaxis = result
        Finally
            appcon.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads con_iphone_zone from the Constanten row with con_bdr_id 1, a company id fixed in the
    ''' query. Returns 0 when that row is missing or the value is NULL.
    ''' </summary>
    Private Function CheckShowZone() As Integer
        Dim appcon As New SqlConnection
        Dim com As New SqlCommand
        Dim result As Integer
        result = 0
        Try
            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            Dim reader As SqlDataReader
            Dim sQuery As String = "select isnull(con_iphone_zone,0) " & _
                                     "From Constanten where con_bdr_id=1"
            appcon.Open()
            reader = New SqlCommand(sQuery, appcon).ExecuteReader
            ' If several rows have con_bdr_id 1, the loop keeps the value from the last row read.
            While reader.Read
                result = reader.Item(0)
            End While
            ' Close Reader
            reader.Close()
            CheckShowZone = result
        Finally
            appcon.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reports whether any SoapActiviteit row exists for the installation code and module number,
    ''' after first writing the call's inputs to the Windows event log.
    ''' </summary>
    Private Function CheckStation(ByVal InstallatieCode As String, ByVal PakketCode As Integer) As Boolean
        Dim appcon As New SqlConnection
        Dim com As New SqlCommand
        Try
            Dim sSource As String
            Dim sLog As String
            Dim sEvent As String
            ' Source and log share one name. The source is created on first use, and each call
            ' writes an Information entry with event id 234.
            sSource = "Taxis Garvolio Soap Server"
            sLog = "Taxis Garvolio Soap Server"
            ' A Nothing InstallatieCode concatenates as empty text in the log message.
            sEvent = "CheckStation " & vbCrLf & "InstallatieCode: " & InstallatieCode & vbCrLf & "PakketCode: " & PakketCode
            ' SourceExists and CreateEventSource need sufficient rights on the machine. If either
            ' throws, the exception propagates and the database query is never run.
            If Not EventLog.SourceExists(sSource) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If
            EventLog.WriteEntry(sSource, sEvent, EventLogEntryType.Information, 234)

            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            ' SOAPactiviteit Ophalen
            Dim sQuery As String = "select count(*) as Aantal " & _
                                     "From SoapActiviteit where soa_installatiecode=@installatiecode" & _
                                     " AND soa_module = " & PakketCode
            appcon.Open()
            com = New SqlCommand(sQuery, appcon)
            com.Parameters.AddWithValue("@installatiecode", If(InstallatieCode, ""))
            ' count(*) always yields exactly one row, so ExecuteScalar returns a number here and
            ' never Nothing.
            If Convert.ToInt32(com.ExecuteScalar) > 0 Then
                Return True
            Else
                Return False
            End If

        Finally
            appcon.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same logging and counting as CheckStation, with the extra condition soa_blokkeren=1. It
    ''' therefore returns True only for blocked activity rows, and a True here implies CheckStation
    ''' is True for the same inputs.
    ''' </summary>
    Private Function CheckStationBlocking(ByVal InstallatieCode As String, ByVal PakketCode As Integer) As Boolean
        Dim appcon As New SqlConnection
        Dim com As New SqlCommand
        Try
            Dim sSource As String
            Dim sLog As String
            Dim sEvent As String
            sSource = "Taxis Garvolio Soap Server"
            sLog = "Taxis Garvolio Soap Server"
            sEvent = "CheckStationBlocking " & vbCrLf & "InstallatieCode: " & InstallatieCode & vbCrLf & "PakketCode: " & PakketCode
            If Not EventLog.SourceExists(sSource) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If
            EventLog.WriteEntry(sSource, sEvent, EventLogEntryType.Information, 234)

            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            ' SOAPactiviteit Ophalen
            Dim sQuery As String = "select count(*) as Aantal " & _
                                     "From SoapActiviteit where soa_installatiecode=@installatiecode" & _
                                     " AND soa_module = " & PakketCode & _
                                     " AND soa_blokkeren=1"
            appcon.Open()
            com = New SqlCommand(sQuery, appcon)
            com.Parameters.AddWithValue("@installatiecode", If(InstallatieCode, ""))
            If Convert.ToInt32(com.ExecuteScalar) > 0 Then
                Return True
            Else
                Return False
            End If

        Finally
            appcon.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts Ritstaten rows with lsn_status 0 in the given taxi zone, for example Zone 3 yields
    ''' "lsn_taxizone =3". COUNT(*) returns one row, so the loop runs once and the initial 0 is
    ''' replaced by the count.
    ''' </summary>
    Private Function CheckZoneCounter(ByVal Zone As Integer) As Integer
        Dim appcon As New SqlConnection
        Dim com As New SqlCommand
        Dim result As Integer
        result = 0
        Try
            ' Get Database Connection
            appcon.ConnectionString = BuildServiceConnectionString()
            Dim reader As SqlDataReader
            ' The zone is concatenated into the query text. A negative zone such as -3 gives
            ' "lsn_taxizone =-3", which is still a valid comparison.
            Dim sQuery As String = "SELECT COUNT(*) as Aantal FROM Ritstaten WHERE lsn_status = 0 AND lsn_taxizone =" & Zone
            appcon.Open()
            reader = New SqlCommand(sQuery, appcon).ExecuteReader
            While reader.Read
                result = reader.Item(0)
            End While
            ' Close Reader
            reader.Close()
            CheckZoneCounter = result
        Finally
            appcon.Close()
        End Try
    End Function

#End Region

End Class
