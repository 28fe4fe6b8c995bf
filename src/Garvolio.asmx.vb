' Exposes private helpers for a SOAP web service that read and write a SQL Server database. Every
' database helper gets its connection string from BuildServiceConnectionString, which reads a text
' file in the application's base directory. UpdateSoapUser counts matching SoapActiviteit rows and
' then updates or inserts, logging each call to the Windows event log. The zone, ESV-message and
' ESV-trip helpers first run a count query to size a result array and then fill it from a second
' query. When the caller passes isok as False, they return a single element carrying -1 and an
' error text; a failed count query returns -1 with the exception message.
Imports System.IO
Imports System.Web.Services
Imports System.Data.SqlClient

<System.ComponentModel.ToolboxItem(False)> _
<System.Web.Services.WebService(Namespace:="http://td.dispatchsoap.example/", Description:="Taxis Garvolio Business Suite soap interface v" & Garvolio.SoapServerVersion & " - copyright WELRILIO Network Services")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Partial Public Class Garvolio
    Inherits System.Web.Services.WebService
    '
    Dim SQLdatabase As String = "GARVOLIO_FFFFFFFFFF"
    Dim SQLserver As String = "sql.dispatch.example"
    Dim SQLInlognaam As String = "<sql-user>"
    Dim SQLPaswoord As String = "<sql-password>"
    '
    Dim licSQLdatabase As String = "GARVOLIO_FFFFFFFFFF"
    Dim licSQLserver As String = "sql.dispatch.example"
    Dim licSQLInlognaam As String = "<sql-user>"
    Dim licSQLPaswoord As String = "<sql-password>"
    '
    Friend Const SoapServerVersion As String = "2.1.106"
    'versie is nu met ESV uitgebreid
    '
    Private Function BuildServiceConnectionString() As String
        ' The result is "NOT FOUND" when the file is missing, and "" when it is empty; callers
        ' assign whatever comes back straight to SqlConnection.ConnectionString.
        BuildServiceConnectionString = ""
        Dim strServiceConfigFileName As String = System.AppDomain.CurrentDomain.BaseDirectory & "TaxisGarvolioSoap.dat"
        Dim objReader As StreamReader
        Dim line As String = ""
        Try
            If File.Exists(strServiceConfigFileName) Then
                objReader = File.OpenText(strServiceConfigFileName)
                ' Each ReadLine overwrites line, so only the last line of the file is returned.
                ' An empty file yields "".
                Do While objReader.Peek <> -1
                    line = objReader.ReadLine()
                Loop
                objReader.Close()
            Else
                line = "NOT FOUND"
            End If
            BuildServiceConnectionString = line
        Catch ex As ArgumentNullException
            BuildServiceConnectionString = ""
        End Try
    End Function
    '
    Private Function BuildServiceConnectionStringCloud(ByVal GarvolioCloudKey As String) As String
        ' Works like BuildServiceConnectionString, but the file name comes from the key, and an
        ' ArgumentNullException yields "ERROR" instead of "".
        BuildServiceConnectionStringCloud = ""
        ' A key "abc" gives the file "abc.dat" directly under the application's base directory.
        Dim strServiceConfigFileName As String = System.AppDomain.CurrentDomain.BaseDirectory & GarvolioCloudKey & ".dat"
        Dim objReader As StreamReader
        Dim line As String = ""
        Try
            If File.Exists(strServiceConfigFileName) Then
                objReader = File.OpenText(strServiceConfigFileName)
                Do While objReader.Peek <> -1
                    line = objReader.ReadLine()
                Loop
                objReader.Close()
            Else
                line = "NOT FOUND"
            End If
            BuildServiceConnectionStringCloud = line
        Catch ex As ArgumentNullException
            BuildServiceConnectionStringCloud = "ERROR"
        End Try
    End Function
    '
    Private Function CheckAddress(ByVal ID As Integer) As Boolean
        ' Returns True when at least one Adressen row has this adr_id. The Finally closes the
        ' connection even if Open or the query throws, and the exception still reaches the caller.
        Dim QLocCon As New SqlConnection
        Dim QLocCom As New SqlCommand
        Try
            QLocCon.ConnectionString = BuildServiceConnectionString()
            Dim strSQLQuery As String = "select count(*) as Aantal From Adressen where adr_id = " & ID
            Dim intCount As Integer
            QLocCon.Open()
            QLocCom = New SqlCommand(strSQLQuery, QLocCon)
            ' ExecuteScalar returns Object, and the count is converted implicitly to Integer here.
            intCount = QLocCom.ExecuteScalar()
            CheckAddress = (intCount > 0)
        Finally
            QLocCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works in two phases, keyed by IMEI, module 1 and login code. The first phase counts the
    ''' matching SoapActiviteit row and writes an event log entry; the second updates that row or
    ''' inserts a new one. Exceptions in the first phase have only a Finally and propagate, while a
    ''' failure in the second phase returns False.
    ''' </summary>
    Private Function UpdateSoapUser(ByVal Terminal As String, ByVal Logincode As String, ByVal IMEI As String, ByVal ActieCode As Integer, ByVal Versie As String, ByVal Odometer As Double) As Boolean
        Dim QLocCon As New SqlConnection
        Dim QLocCom As New SqlCommand
        Dim Success As Boolean
        Dim bUpdate As Boolean
        Try
            QLocCon.ConnectionString = BuildServiceConnectionString()
            '
            Dim strSQLQuery As String = "select count(*) as Aantal From SoapActiviteit where soa_installatiecode = @imei AND soa_module=1 AND soa_gebruiker = @gebruiker"
            QLocCon.Open()
            QLocCom = New SqlCommand(strSQLQuery, QLocCon)
            ' If() replaces Nothing with "", so the parameter always carries a value and a missing
            ' IMEI or login matches and stores an empty string.
            QLocCom.Parameters.AddWithValue("@imei", If(IMEI, ""))
            QLocCom.Parameters.AddWithValue("@gebruiker", If(Logincode, ""))
            ' bUpdate is True when a row for this IMEI, module and user already exists, and it
            ' decides between UPDATE and INSERT below.
            bUpdate = ((QLocCom.ExecuteScalar()) > 0)
            '
            Dim sSource As String = "Taxis Garvolio Soap Server"
            Dim sLog As String = "Taxis Garvolio Soap Server"
            Dim sEvent As String = "UpdateSoapUser " & vbCrLf & _
                "Terminal: " & Terminal & vbCrLf & _
                "Logincode: " & Logincode & vbCrLf & _
                "Actiecode: " & ActieCode & vbCrLf & _
                "IMEI: " & IMEI & vbCrLf & _
                "Versie: " & Versie
            ' The source is registered on first use under a log of the same name, and each call
            ' writes an Information entry with event ID 234.
            If Not EventLog.SourceExists(sSource) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If
            EventLog.WriteEntry(sSource, sEvent, EventLogEntryType.Information, 234)
            '
        Finally
            QLocCon.Close()
        End Try
        '
        Dim RWCon As New SqlConnection
        ' A fresh connection is used for the write after the read connection has been closed in
        ' the Finally above.
        RWCon.ConnectionString = BuildServiceConnectionString()
        Dim RWCom As SqlCommand
        Dim Statement As String = ""
        If bUpdate Then
            ' The existing row gets the new version, action code, terminal and the current server
            ' time. ActieCode is joined into the SQL text as a number, not as a parameter.
            Statement = "update SoapActiviteit set soa_versie=@versie, soa_actie=" & ActieCode & ",soa_datum=getdate(), soa_computer=@terminal where soa_installatiecode=@imei AND soa_module=1 AND soa_gebruiker=@gebruiker"
        Else
            ' A new row starts unblocked, with soa_datum set to now and soa_licentie to
            ' getdate()+30. A row inserted at some moment T therefore has a licence date of T plus
            ' 30 days.
            Statement = "insert into SoapActiviteit (soa_versie, soa_installatiecode, soa_module, soa_gebruiker, soa_licentie, soa_datum, soa_blokkeren, soa_actie, soa_computer) VALUES (@versie,@imei, 1, @gebruiker,getdate()+30, getdate() , 0, " & ActieCode & ",@terminal)"
        End If
        '
        Try
            RWCon.Open()
            RWCom = New SqlCommand(Statement, RWCon)
            RWCom.Parameters.AddWithValue("@versie", If(Versie, ""))
            RWCom.Parameters.AddWithValue("@terminal", If(Terminal, ""))
            RWCom.Parameters.AddWithValue("@imei", If(IMEI, ""))
            RWCom.Parameters.AddWithValue("@gebruiker", If(Logincode, ""))
            RWCom.ExecuteNonQuery()
            Success = True
        Catch ex As Exception
            Success = False
        Finally
            RWCon.Close()
        End Try
        Return Success
    End Function
    '
    Private Function CheckAirportsInfo(ByVal IATACode As String) As BrimeVan.Garvolio.GarvolioAirport
        ' Returns resultcode -1 and "FAILED" unless a Luchthavens row matches the IATA code. In
        ' that case the four airport fields are copied and the result becomes 0 and "SUCCESS".
        Dim QLocCon As New SqlConnection
        Dim QLocCom As New SqlCommand
        Dim rstatus As New Garvolio.GarvolioAirport
        rstatus.resultcode = -1
        rstatus.resultmessage = "FAILED"
        Try
            QLocCon.ConnectionString = BuildServiceConnectionString()
            '
            Dim strSQLQuery As String = "select top 1 Air_iata, Air_icao, Air_omschrijving, Air_lan_alpha2 From Luchthavens where Air_iata = @iata"
            QLocCon.Open()
            QLocCom = New SqlCommand(strSQLQuery, QLocCon)
            QLocCom.Parameters.AddWithValue("@iata", If(IATACode, ""))
            Dim rec As SqlDataReader = QLocCom.ExecuteReader
            ' TOP 1 limits the reader to one row, so this loop runs once on a match and never on a
            ' miss.
            Do While rec.Read
                rstatus.Air_iata = rec.Item(0)
                rstatus.Air_icao = rec.Item(1)
                rstatus.Air_omschrijving = rec.Item(2)
                rstatus.Air_lan_alpha2 = rec.Item(3)
                rstatus.resultcode = 0
                rstatus.resultmessage = "SUCCESS"
            Loop
            rec.Close()
            '
            CheckAirportsInfo = rstatus
            Exit Function
            '
        Finally
            QLocCon.Close()
        End Try
    End Function
    '
    Private Function CheckZoneInfo(ByVal isok As Boolean) As Garvolio.GarvolioZoneMessage()
        ' zone info
        Dim QLocCon As New SqlConnection
        ' Reports open ride sheets per taxi zone: rows with lsn_status 0, a non-zero zone and
        ' lsn_bdr_id 1. For example, rows in zones 3, 3 and 7 give a count of 2 and an array of
        ' (3, 2) and (7, 1).
        Dim QLocCom As New SqlCommand
        Dim rstatus() As Garvolio.GarvolioZoneMessage
        Dim counter As Integer
        Try
            QLocCon.ConnectionString = BuildServiceConnectionString()
            '
            Dim strSQLQuery As String = "SELECT count(distinct lsn_taxizone) as Aantal FROM Ritstaten WHERE lsn_status = 0 AND lsn_taxizone <> 0 and lsn_bdr_id = 1"
            QLocCon.Open()
            ' The number of distinct zones sizes the array before the grouped query runs, and this
            ' count is executed even when isok is False.
            counter = (New SqlCommand(strSQLQuery, QLocCon)).ExecuteScalar()
        Catch ex As Exception
            ' A database error yields a one-element array with -1 and the exception text instead
            ' of throwing.
            ReDim Preserve rstatus(0)
            rstatus(0).Resultcode = -1
            rstatus(0).ResultMessage = ex.Message
            CheckZoneInfo = rstatus
            Exit Function
        Finally
            QLocCon.Close()
        End Try
        ' With isok False, the caller gets one element with -1 and "USER NOT FOUND", whatever the
        ' zone count was.
        If Not isok Then
            ReDim Preserve rstatus(0)
            rstatus(0).Resultcode = -1
            rstatus(0).ResultMessage = "USER NOT FOUND"
            CheckZoneInfo = rstatus
        Else
            ' A count of 0 gives ReDim rstatus(-1), an empty array, and since the grouped query
            ' returns no rows either, an empty array comes back.
            ReDim Preserve rstatus(counter - 1)
            Try
                ' The same connection object is reopened after the Finally above closed it.
                QLocCon.ConnectionString = BuildServiceConnectionString()
                Dim strSQLQuery As String = "SELECT isnull(lsn_taxizone,0), COUNT(*) as Aantal FROM Ritstaten WHERE lsn_status = 0 AND lsn_taxizone <> 0 and lsn_bdr_id = 1 GROUP BY lsn_taxizone"
                QLocCon.Open()
                Dim rec As SqlDataReader = (New SqlCommand(strSQLQuery, QLocCon)).ExecuteReader
                Dim ii As Integer
                ii = 0
                Do While rec.Read
                    ' The array grows by one slot when the grouped query returns more zones than
                    ' the earlier count, for example if rows changed between the two queries.
                    If ii > UBound(rstatus) Then ReDim Preserve rstatus(ii)
                    rstatus(ii).Zone = rec.Item(0)
                    rstatus(ii).Counter = rec.Item(1)
                    rstatus(ii).Resultcode = 0
                    rstatus(ii).ResultMessage = "SUCCESS"
                    ii = ii + 1
                Loop
                rec.Close()
                CheckZoneInfo = rstatus
            Finally
                QLocCon.Close()
            End Try
        End If
    End Function
    '
    Private Function CheckESVInfo(ByVal isok As Boolean, ByVal Loginname As String, ByVal PassWord As String) As Garvolio.GarvolioESVMessage()
        ' esv info
        Dim QLocCon As New SqlConnection
        ' Lists ESV messages for an active user whose login name and password match, newest first.
        ' It uses the same count-then-fill pattern and the same error shape as CheckZoneInfo.
        Dim QLocCom As New SqlCommand
        Dim rstatus() As Garvolio.GarvolioESVMessage
        Dim counter As Integer
        Try
            QLocCon.ConnectionString = BuildServiceConnectionString()
            '
            Dim strSQLQuery As String = "SELECT count(*) as Aantal FROM ESVberichten inner join ESVGebruikers on ege_id=esv_ege_id and ege_actief=1 WHERE ege_inlognaam = @inlognaam AND ege_wachtwoord = @wachtwoord"
            QLocCon.Open()
            QLocCom = New SqlCommand(strSQLQuery, QLocCon)
            QLocCom.Parameters.AddWithValue("@inlognaam", If(Loginname, ""))
            QLocCom.Parameters.AddWithValue("@wachtwoord", If(PassWord, ""))
            ' The count covers all messages of the matching active user and sizes the result array
            ' below.
            counter = QLocCom.ExecuteScalar()
        Catch ex As Exception
            ReDim Preserve rstatus(0)
            rstatus(0).Resultcode = -1
            rstatus(0).ResultMessage = ex.Message
            CheckESVInfo = rstatus
            Exit Function
        Finally
            QLocCon.Close()
        End Try
        ' With isok False, a single element with -1 and "NO MESSAGES FOUND" is returned, although
        ' the count query has already run.
        If Not isok Then
            ReDim Preserve rstatus(0)
            rstatus(0).Resultcode = -1
            rstatus(0).ResultMessage = "NO MESSAGES FOUND"
            CheckESVInfo = rstatus
        Else
            ReDim Preserve rstatus(counter - 1)
            Try
                QLocCon.ConnectionString = BuildServiceConnectionString()
                ' ISNULL supplies 0 or '' for nullable columns so that the field assignments below
                ' never receive DBNull. esv_datum is read without such a default.
                Dim strSQLQuery As String = "SELECT isnull(esv_type,0) as esv_type, esv_datum, isnull(esv_opmerking,'') as opmerking, isnull(esv_inhoud,'') as inhoud, isnull(esv_latitude,0) as latitude, isnull(esv_longitude,0)as longitude from ESVberichten inner join ESVGebruikers on ege_id=esv_ege_id and ege_actief=1 WHERE ege_inlognaam = @inlognaam AND ege_wachtwoord = @wachtwoord order by esv_datum desc"
                QLocCon.Open()
                QLocCom = New SqlCommand(strSQLQuery, QLocCon)
                QLocCom.Parameters.AddWithValue("@inlognaam", If(Loginname, ""))
                QLocCom.Parameters.AddWithValue("@wachtwoord", If(PassWord, ""))
                Dim rec As SqlDataReader = QLocCom.ExecuteReader
                Dim ii As Integer
                ii = 0
                Do While rec.Read
                    ' The array grows when more rows arrive than were counted, just as in
                    ' CheckZoneInfo.
                    If ii > UBound(rstatus) Then ReDim Preserve rstatus(ii)
                    rstatus(ii).MessageType = rec.Item(0)
                    rstatus(ii).TimeStamp = rec.Item(1)
                    rstatus(ii).Description = rec.Item(2)
                    rstatus(ii).Content = rec.Item(3)
                    rstatus(ii).Latitude = rec.Item(4)
                    rstatus(ii).Longitude = rec.Item(5)
                    rstatus(ii).Resultcode = 0
                    rstatus(ii).ResultMessage = "SUCCESS"
                    ii = ii + 1
                Loop
                rec.Close()
                CheckESVInfo = rstatus
            Finally
                QLocCon.Close()
            End Try
        End If
    End Function
    '
    Private Function CheckESVTripInfo(ByVal isok As Boolean, ByVal Loginname As String, ByVal PassWord As String, ByVal StartDate As Date, ByVal EndDate As Date) As Garvolio.GarvolioESVTrip()
        ' esv trips info
        Dim QLocCon As New SqlConnection
        ' Lists trips of type 'S' for the passenger linked to the ESV user's debtor id, which must
        ' be greater than 0. The window is half-open: StartDate at midnight and EndDate at the
        ' next midnight cover exactly that one day.
        Dim QLocCom As New SqlCommand
        Dim rstatus() As Garvolio.GarvolioESVTrip
        Dim counter As Integer
        Try
            QLocCon.ConnectionString = BuildServiceConnectionString()
            '
            Dim strSQLQuery As String = "SELECT count(*) as Aantal FROM planning inner join esvGebruikers on ege_deb_id=pla_reiziger and (ege_deb_id > 0) and (ege_Inlognaam = @inlognaam) and (ege_wachtwoord=@wachtwoord) where pla_soortrit = 'S' and pla_datumtijd >= @startdatum and pla_datumtijd < @einddatum"
            QLocCon.Open()
            QLocCom = New SqlCommand(strSQLQuery, QLocCon)
            QLocCom.Parameters.AddWithValue("@inlognaam", If(Loginname, ""))
            QLocCom.Parameters.AddWithValue("@wachtwoord", If(PassWord, ""))
            QLocCom.Parameters.AddWithValue("@startdatum", StartDate)
            QLocCom.Parameters.AddWithValue("@einddatum", EndDate)
            ' The count uses the same join, filters and dates as the detail query, so it normally
            ' equals the number of rows read below.
            counter = QLocCom.ExecuteScalar()
        Catch ex As Exception
            ReDim Preserve rstatus(0)
            rstatus(0).Resultcode = -1
            rstatus(0).ResultMessage = ex.Message
            CheckESVTripInfo = rstatus
            Exit Function
        Finally
            QLocCon.Close()
        End Try
        ' With isok False, a single element with -1 and "NO TRIPS FOUND" is returned.
        If Not isok Then
            ReDim Preserve rstatus(0)
            rstatus(0).Resultcode = -1
            rstatus(0).ResultMessage = "NO TRIPS FOUND"
            CheckESVTripInfo = rstatus
        Else
            ' A count of 0 leaves an empty array, which is returned as is because the reader then
            ' yields no rows.
            ReDim Preserve rstatus(counter - 1)
            Try
                QLocCon.ConnectionString = BuildServiceConnectionString()
                Dim strSQLQuery As String
                ' Single-letter pla_status codes become Dutch words, and any other code becomes
                ' 'Onbekend'. The pickup address is street, a space, then number and suffix joined
                ' without a separator.
                strSQLQuery = "select isnull(pla_id,0) As Ritnummer, CASE pla_status WHEN 'V' THEN 'Verwerkt' WHEN 'D' THEN 'Verwijderd' WHEN 'L' THEN 'Loos' WHEN 'W' THEN 'Wachtend' WHEN 'T' THEN 'Toegewezen' WHEN 'K' THEN 'Ingestapt' WHEN 'R' THEN 'Route' ELSE 'Onbekend' END As Status, ISNULL(pla_soortvervoer,'') As SV,"
                strSQLQuery = strSQLQuery & "ISNULL(pla_soortwagen,'') As SW,isnull(pla_datumtijd,0) As TK,ISNULL(pla_ophstraat,'') + ' ' + ISNULL(pla_ophnummer,'') + ISNULL(planning.pla_ophnummertoe,'') As Ophaaladres, ISNULL(pla_ophpostcode,'') + ' ' + ISNULL(pla_ophstad,'') As Ophaalstad ,"
                strSQLQuery = strSQLQuery & "ISNULL(pla_besstraat,'') + ' ' + ISNULL(pla_bestnummer,'') + ISNULL(planning.pla_bestnummertoe,'') As Bestemming, ISNULL(pla_bestpostcode,'') + ' ' + ISNULL(pla_beststad,'') As Bestemmingsstad, isnull(pla_tijdstip_toewijzen,0) As TT, isnull(pla_tijdstip_bestemmen,0) As TB,"
                strSQLQuery = strSQLQuery & "isnull(pla_tijdstip_vrijmelden,0) As TV, ISNULL(pla_planning_taxis,0) as Planning, ISNULL(wag_taxis,0) As Wagen, ISNULL(pla_route,0) As Route, isnull(pla_opmerking,'') As Opmerking "
                ' LEFT JOINs keep trips that have no ride sheet or vehicle, and ISNULL then
                ' reports Wagen as 0.
                strSQLQuery = strSQLQuery & "from Planning inner join esvGebruikers on ege_deb_id=pla_reiziger and (ege_deb_id > 0) and (ege_Inlognaam = @inlognaam) and (ege_wachtwoord=@wachtwoord) left join Ritstaten on lsn_id=pla_lsn left join Wagens on wag_id=lsn_wag_id left join Chauffeurs on chf_id=lsn_chf_id "
                strSQLQuery = strSQLQuery & "where pla_soortrit = 'S' and pla_datumtijd >= @startdatum and pla_datumtijd < @einddatum order by pla_datumtijd desc"
                QLocCon.Open()
                QLocCom = New SqlCommand(strSQLQuery, QLocCon)
                QLocCom.Parameters.AddWithValue("@inlognaam", If(Loginname, ""))
                QLocCom.Parameters.AddWithValue("@wachtwoord", If(PassWord, ""))
                QLocCom.Parameters.AddWithValue("@startdatum", StartDate)
                QLocCom.Parameters.AddWithValue("@einddatum", EndDate)
                Dim rec As SqlDataReader = QLocCom.ExecuteReader
                Dim ii As Integer
                ii = 0
                ' Each row fills the next slot in the order of the query, newest trip first, using
                ' the column positions of the SELECT list above.
                Do While rec.Read
                    rstatus(ii).Ritnummer = rec.Item(0)
                    rstatus(ii).Status = rec.Item(1)
                    rstatus(ii).SV = rec.Item(2)
                    rstatus(ii).SW = rec.Item(3)
                    rstatus(ii).TK = rec.Item(4)
                    rstatus(ii).Ophaaladres = rec.Item(5)
                    rstatus(ii).Ophaalstad = rec.Item(6)
                    rstatus(ii).Bestemming = rec.Item(7)
                    rstatus(ii).Bestemmingsstad = rec.Item(8)
                    rstatus(ii).TT = rec.Item(9)
                    rstatus(ii).TB = rec.Item(10)
                    rstatus(ii).TV = rec.Item(11)
                    rstatus(ii).Planning = rec.Item(12)
                    rstatus(ii).Wagen = rec.Item(13)
                    rstatus(ii).Route = rec.Item(14)
                    rstatus(ii).Opmerking = rec.Item(15)
                    rstatus(ii).Resultcode = 0
                    rstatus(ii).ResultMessage = "SUCCESS"
                    ii = ii + 1
                Loop
                rec.Close()
                CheckESVTripInfo = rstatus
            Finally
                QLocCon.Close()
            End Try
        End If
    End Function
    '
End Class
