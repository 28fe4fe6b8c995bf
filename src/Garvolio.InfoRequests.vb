Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Credentials are checked before any connection is made. After that the method reads one
    ''' company row and attaches a welcome text in the requested language. Three outcomes are
    ''' possible: Resultcode 0 when the row is found, -2 "NO RECORDS" when the query returns
    ''' nothing, and -1 when CheckUser fails or an exception is thrown.
    ''' </summary>
    <WebMethod(Description:="Request company info from Taxis Garvolio server")> _
    Public Function RequestGarvolioCompanyInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Language As String) As GarvolioCompanyInfo
        Dim CompanyInfo As New GarvolioCompanyInfo
        Dim cn As SqlConnection
        Dim _result As GarvolioCompanyInfo

        ' A failed login returns at once, so no SqlConnection is created on this path.
        If Not CheckUser(Terminal, Logincode, Password) Then
            CompanyInfo.Resultcode = -1
            CompanyInfo.ResultMessage = "USER NOT FOUND"
            Return CompanyInfo
        Else
            _result = New GarvolioCompanyInfo
            cn = New SqlConnection
            Try
                Dim _fields As String
                Dim _sql As String
                Dim _message As String
                ' The connection is only configured here. It is opened further down, just before
                ' the reader runs.
                cn.ConnectionString = BuildServiceConnectionString()
                _sql = ""
                _message = ""
                ' UCase makes the match case-insensitive, so "nl" and "Nl" also get the Dutch
                ' text. Any other value, including an empty string, gets the English text.
                If UCase(Language) = "NL" Then
                    _message = "Welkom bij Taxisnet Online" & vbCrLf & vbCrLf
                    _message = _message & "Deze dienst wordt aangeboden door WELRILIO Network Services en de aangesloten taxibedrijven op het Taxis Garvolio Online netwerk. Raadpleeg onze voorwaarden voor gebruik van aangeboden diensten" & vbCrLf
                Else
                    _message = "Welcome at Taxisnet Online" & vbCrLf & vbCrLf
                    _message = _message & "This free service is powered by WELRILIO Network Services and the connected taxi companies on the Taxis Garvolio Online network. Please check our conditions and responsibility for all travel services." & vbCrLf
                End If
                _fields = "bdr_bedrijfsnaam, bdr_email, bdr_telefoon"
                ' The query reads the row whose bdr_id is 1, and TOP 1 limits it to one row. The
                ' three selected columns are read by position as dr2(0) to dr2(2), so they must
                ' stay in this order.
                _sql = "select top 1 " & _fields & " from bedrijven where bdr_id = 1"
                Dim cm2 As New SqlCommand(_sql, cn)
                Dim dr2 As SqlDataReader
                Dim _dr2 As Boolean
                cn.Open()
                dr2 = cm2.ExecuteReader
                _dr2 = dr2.HasRows
                ' These "not found" defaults are set before reading. They survive only when the
                ' reader yields no row. bdr_pakket starts as an empty string so the field is never
                ' left unset.
                _result.Resultcode = -2
                _result.ResultMessage = "NO RECORDS"
                _result.bdr_pakket = ""
                If _dr2 Then
                    ' Because of TOP 1 this loop runs at most once. Each pass overwrites the
                    ' defaults and sets the success code.
                    Do While dr2.Read
                        _result.bdr_bedrijfsnaam = dr2(0)
                        _result.bdr_email = dr2(1)
                        _result.bdr_telefoon = dr2(2)
                        ' The welcome text goes into bdr_pakket, and only when a company row
                        ' exists.
                        _result.bdr_pakket = _message
                        _result.Resultcode = 0
                        _result.ResultMessage = "SUCCESS"
                    Loop
                End If
                dr2.Close()
                Return _result
            Catch ex As Exception
                Dim FailedInfo As New GarvolioCompanyInfo
                FailedInfo.Resultcode = -1
                FailedInfo.ResultMessage = "MESSAGE REQUEST FAILED"
                Return FailedInfo
            Finally
                ' Finally runs after both the Return in Try and the Return in Catch, so the
                ' connection is closed on every path out.
                cn.Close()
            End Try
        End If
    End Function
    <WebMethod(Description:="Request customer address information by Customer ID")> _
    Public Function RequestGarvolioCustomerAddressInfoByCustomerID(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal ID As Integer) As GarvolioCustomerAddressInfo
        Dim AddressInfo As New GarvolioCustomerAddressInfo
        If Not CheckUser(Terminal, Logincode, Password) Then
            AddressInfo.Resultcode = -1
            AddressInfo.ResultMessage = "USER NOT FOUND"
            Return AddressInfo
        Else
            ' Resultcode is set to 0 whatever CheckCustomerAddressByCustomerID returns. A caller
            ' must inspect Address itself to tell whether the ID matched.
            AddressInfo.Address = CheckCustomerAddressByCustomerID(ID)
            AddressInfo.Resultcode = 0
            AddressInfo.ResultMessage = "SUCCESS"
            Return AddressInfo
        End If
    End Function

    <WebMethod(Description:="Request dossier information by dossier number")> _
    Public Function RequestGarvolioDossierByID(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Dossier As Integer) As GarvolioDossier
        Dim DossierInfo As New GarvolioDossier
        Dim Portaal As New GarvolioPortaal
        ' InitDossier runs before the login check, so every failure return below carries an
        ' initialised dossier.
        DossierInfo = InitDossier(DossierInfo)
        If Not CheckUser(Terminal, Logincode, Password) Then
            DossierInfo.Resultcode = -1
            DossierInfo.ResultMessage = "USER NOT FOUND"
            Return DossierInfo
        End If
        ' Besides the terminal login, the same Logincode and Password must resolve to a debtor
        ' through the portal lookup. A Debiteur of 0 counts as not found.
        Portaal = CheckDebiteurFromPortaal(Logincode, Password)
        If (Portaal.Debiteur = 0) Then
            DossierInfo.Resultcode = -1
            DossierInfo.ResultMessage = "CUSTOMER NOT FOUND"
            Return DossierInfo
        End If
        DossierInfo = CheckDossierByID(Dossier)
        ' A dossier is returned only if it exists (dos_id above 0) and belongs to the caller's
        ' debtor. For example, dossier 12 owned by debtor 7 requested by debtor 9 lands in the
        ' Else branch. VB's And does not short-circuit, so both comparisons are always evaluated.
        If DossierInfo.dos_id > 0 And DossierInfo.dos_debiteur = Portaal.Debiteur Then
            DossierInfo.Resultcode = 0
            DossierInfo.ResultMessage = "SUCCESS"
        Else
            ' The fetched dossier is reset before returning, so a dossier owned by another debtor
            ' is not exposed with the "FAILED" result.
            DossierInfo = InitDossier(DossierInfo)
            DossierInfo.Resultcode = -1
            DossierInfo.ResultMessage = "FAILED"
        End If
        Return DossierInfo
    End Function

    <WebMethod(Description:="Request customer information by ID code")> _
    Public Function RequestGarvolioCustomerByID(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal ID As Integer) As GarvolioCustomerInfo
        Dim CustomerInfo As New GarvolioCustomerInfo
        If Not CheckUser(Terminal, Logincode, Password) Then
            CustomerInfo.Resultcode = -1
            CustomerInfo.ResultMessage = "USER NOT FOUND"
            Return CustomerInfo
        Else
            ' As with the address lookup, SUCCESS is reported whatever CheckCustomerByID finds.
            CustomerInfo.Customer = CheckCustomerByID(ID)
            CustomerInfo.Resultcode = 0
            CustomerInfo.ResultMessage = "SUCCESS"
            Return CustomerInfo
        End If
    End Function
    <WebMethod(Description:="Request customer information by Taxis code")> _
    Public Function RequestGarvolioCustomerByTaxis(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Taxis As Integer) As GarvolioCustomerInfo
        Dim CustomerInfo As New GarvolioCustomerInfo
        If Not CheckUser(Terminal, Logincode, Password) Then
            CustomerInfo.Resultcode = -1
            CustomerInfo.ResultMessage = "USER NOT FOUND"
            Return CustomerInfo
        Else
            ' Here the customer is looked up by Taxis code instead of by ID. The result codes
            ' behave the same way.
            CustomerInfo.Customer = CheckCustomerByTaxis(Taxis)
            CustomerInfo.Resultcode = 0
            CustomerInfo.ResultMessage = "SUCCESS"
            Return CustomerInfo
        End If
    End Function
    <WebMethod(Description:="Request driver information")> _
    Public Function RequestGarvolioDriverInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal DriverID As Integer) As GarvolioDriverInfo
        Dim DriverInfo As New GarvolioDriverInfo
        If Not CheckUser(Terminal, Logincode, Password) Then
            DriverInfo.Resultcode = -1
            DriverInfo.ResultMessage = "USER NOT FOUND"
            Return DriverInfo
        End If
        Dim _str As String
        Dim source As String = "Taxis Garvolio Soap Server"
        Dim log As String = "Taxis Garvolio Soap Server"
        _str = "RequestGarvolioDriverInfo " & vbCrLf
        _str = _str & "Terminal: " & Terminal & vbCrLf
        _str = _str & "Logincode: " & Logincode & vbCrLf
        ' The password is written as asterisks, so the event log entry records who asked but never
        ' the password.
        _str = _str & "Password: " & "********" & vbCrLf
        _str = _str & "DriverID: " & DriverID
        ' The event source is created on first use if missing. The log name and the source name
        ' are the same string.
        If Not EventLog.SourceExists(source) Then
            EventLog.CreateEventSource(source, log)
        End If
        EventLog.WriteEntry(source, _str, EventLogEntryType.Information, 234)
        ' The returned object and its result codes come entirely from CheckDriverInfo. This method
        ' sets no codes of its own after a successful login.
        Return CheckDriverInfo(DriverID)
    End Function

    ''' <summary>
    ''' The vehicle is first resolved from the IMEI, then the driver from DriverID. Both ids are
    ''' then passed to CheckDriverSheetInfo. There is no Catch, so a database error reaches the
    ''' caller as a SOAP fault, while Finally still closes the connection.
    ''' </summary>
    <WebMethod(Description:="Request active driversheet information")> _
    Public Function RequestGarvolioDriverSheetInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal IMEI As String, ByVal DriverID As Integer) As GarvolioDriverSheetInfo
        Dim SheetInfo As New GarvolioDriverSheetInfo
        If Not CheckUser(Terminal, Logincode, Password) Then
            SheetInfo.Resultcode = -1
            SheetInfo.ResultMessage = "USER NOT FOUND"
            Return SheetInfo
        End If
        Dim _cf As GarvolioCarInfo
        _cf = New GarvolioCarInfo
        Dim cn As SqlConnection
        cn = New SqlConnection
        Try
            Dim _sql As String
            Dim dr As SqlDataReader
            cn.ConnectionString = BuildServiceConnectionString()
            ' Only active vehicles match, and the isnull wrappers turn nulls in those columns into
            ' 0 before they are assigned. Columns are read by position 0 to 17, so the select list
            ' and the assignments below must change together.
            _sql = "select TOP 1 wag_id, wag_omschrijving, isnull(wag_taxis,0), wag_kenteken, wag_imei, isnull(wag_apk,0), isnull(wag_vergunning,0), wag_model, wag_merk, isnull(wag_apk_datum,0), isnull(wag_taxameter_keuring,0), isnull(wag_bct_keuring,0), isnull(wag_bct_activering,0), wag_bct_identificatie, isnull(wag_lopers,0), isnull(wag_rollers,0), wag_type, wag_bdr_id From Wagens where wag_actief=1 AND wag_imei = @imei"
            Dim cm2 As New SqlCommand(_sql, cn)
            ' If(IMEI, "") binds an empty string when IMEI is Nothing, because AddWithValue needs
            ' a value.
            cm2.Parameters.AddWithValue("@imei", If(IMEI, ""))
            cn.Open()
            dr = cm2.ExecuteReader
            ' When no vehicle matches, the loop never runs. _cf then keeps the values a new
            ' GarvolioCarInfo starts with, and those are what go on to CheckDriverSheetInfo.
            Do While dr.Read
                _cf.wag_id = dr(0)
                _cf.wag_omschrijving = dr(1)
                _cf.wag_taxis = dr(2)
                _cf.wag_kenteken = dr(3)
                _cf.wag_imei = dr(4)
                _cf.wag_apk = dr(5)
                _cf.wag_vergunning = dr(6)
                _cf.wag_model = dr(7)
                _cf.wag_merk = dr(8)
                _cf.wag_apk_datum = dr(9)
                _cf.wag_taxameter_keuring = dr(10)
                _cf.wag_bct_keuring = dr(11)
                _cf.wag_bct_activering = dr(12)
                _cf.wag_bct_identificatie = dr(13)
                _cf.wag_lopers = dr(14)
                _cf.wag_rollers = dr(15)
                _cf.wag_type = dr(16)
                _cf.wag_bdr_id = dr(17)
                _cf.Resultcode = 0
                _cf.ResultMessage = "SUCCESS"
            Loop
            dr.Close()
        Finally
            cn.Close()
        End Try
        Dim DriverInfo As GarvolioDriverInfo
        DriverInfo = New GarvolioDriverInfo
        DriverInfo = CheckDriverInfo(DriverID)
        ' The sheet is selected by the vehicle id from the IMEI query and the chf_id from the
        ' driver lookup.
        Return CheckDriverSheetInfo(_cf.wag_id, DriverInfo.chf_id)
    End Function
    ''' <summary>
    ''' This is the same vehicle and driver resolution as RequestGarvolioDriverSheetInfo, but it
    ''' returns every matching sheet as an array from CheckDriverSheetsInfo.
    ''' </summary>
    <WebMethod(Description:="Request active driversheets information")> _
    Public Function RequestGarvolioDriverSheetsInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal IMEI As String, ByVal DriverID As Integer) As GarvolioDriverSheetInfo()
        If Not CheckUser(Terminal, Logincode, Password) Then
            ' A failed login builds no error object. It passes -1 for both ids, so the reply comes
            ' from CheckDriverSheetsInfo like any other.
            Return CheckDriverSheetsInfo(-1, -1)
        End If
        Dim _cf As GarvolioCarInfo
        _cf = New GarvolioCarInfo
        Dim cn As SqlConnection
        cn = New SqlConnection
        Try
            Dim _sql As String
            Dim dr As SqlDataReader
            cn.ConnectionString = BuildServiceConnectionString()
            _sql = "select TOP 1 wag_id, wag_omschrijving, isnull(wag_taxis,0), wag_kenteken, wag_imei, isnull(wag_apk,0), isnull(wag_vergunning,0), wag_model, wag_merk, isnull(wag_apk_datum,0), isnull(wag_taxameter_keuring,0), isnull(wag_bct_keuring,0), isnull(wag_bct_activering,0), wag_bct_identificatie, isnull(wag_lopers,0), isnull(wag_rollers,0), wag_type, wag_bdr_id From Wagens where wag_actief=1 AND wag_imei = @imei"
            Dim cm2 As New SqlCommand(_sql, cn)
            cm2.Parameters.AddWithValue("@imei", If(IMEI, ""))
            cn.Open()
            dr = cm2.ExecuteReader
            Do While dr.Read
                _cf.wag_id = dr(0)
                _cf.wag_omschrijving = dr(1)
                _cf.wag_taxis = dr(2)
                _cf.wag_kenteken = dr(3)
                _cf.wag_imei = dr(4)
                _cf.wag_apk = dr(5)
                _cf.wag_vergunning = dr(6)
                _cf.wag_model = dr(7)
                _cf.wag_merk = dr(8)
                _cf.wag_apk_datum = dr(9)
                _cf.wag_taxameter_keuring = dr(10)
                _cf.wag_bct_keuring = dr(11)
                _cf.wag_bct_activering = dr(12)
                _cf.wag_bct_identificatie = dr(13)
                _cf.wag_lopers = dr(14)
                _cf.wag_rollers = dr(15)
                _cf.wag_type = dr(16)
                _cf.wag_bdr_id = dr(17)
                _cf.Resultcode = 0
                _cf.ResultMessage = "SUCCESS"
            Loop
            dr.Close()
        Finally
            cn.Close()
        End Try
        Dim DriverInfo As GarvolioDriverInfo
        DriverInfo = New GarvolioDriverInfo
        DriverInfo = CheckDriverInfo(DriverID)
        Return CheckDriverSheetsInfo(_cf.wag_id, DriverInfo.chf_id)
    End Function
    <WebMethod(Description:="Request zip information for a Dutch zipcode")> _
    Public Function RequestGarvolioDutchZipInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal ZipCode As Integer, ByVal ZipLetters As String) As GarvolioZIP
        Dim ZipInfo As New GarvolioZIP
        If Not CheckUser(Terminal, Logincode, Password) Then
            ZipInfo.resultcode = -1
            ZipInfo.resultmessage = "USER NOT FOUND"
            Return ZipInfo
        Else
            ' After login the whole reply, result codes included, comes from CheckZipInfo.
            Return CheckZipInfo(ZipCode, ZipLetters)
        End If
    End Function
    <WebMethod(Description:="Request zip information for a Dutch zipcode")> _
    Public Function RequestGarvolioESVDutchZipInfo(ByVal Logincode As String, ByVal Password As String, ByVal ZipCode As Integer, ByVal ZipLetters As String) As GarvolioZIP
        Dim ZipInfo As New GarvolioZIP
        ' This variant authenticates through CheckESV with login and password only, with no
        ' terminal. It then uses the same zip lookup.
        If Not CheckESV(Logincode, Password) Then
            ZipInfo.resultcode = -1
            ZipInfo.resultmessage = "USER NOT FOUND"
            Return ZipInfo
        Else
            Return CheckZipInfo(ZipCode, ZipLetters)
        End If
    End Function

    <WebMethod(Description:="Request active ledger information")> _
    Public Function RequestGarvolioLedgerInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As GarvolioLedgerInfo()
        ' The outcome of the credential check is passed on as the flag, so CheckLedgerInfo builds
        ' the reply in both cases.
        If Not CheckUser(Terminal, Logincode, Password) Then
            Return CheckLedgerInfo(False)
        Else
            Return CheckLedgerInfo(True)
        End If
    End Function
    ''' <summary>
    ''' Returns up to TotalRecords planning rows for the vehicle tied to the calling terminal,
    ''' filtered by status and optionally by passenger. A failed login and a query error both return
    ''' an empty DataSet with no tables, so callers cannot tell them apart from the result alone.
    ''' </summary>
    <WebMethod(Description:="Request mobile trips from Taxis Garvolio server (limited dataset)")> _
    Public Function RequestGarvolioMobileTrips(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TotalRecords As Integer, ByVal PassengerID As Integer, ByVal ConfirmationStatus As Integer, ByVal TripStatus As String) As DataSet

        If Not CheckUser(Terminal, Logincode, Password) Then
            Dim MobileTrips As New DataSet
            Return MobileTrips
        Else
            Dim _str As String
            Dim source As String = "Taxis Garvolio Soap Server"
            Dim log As String = "Taxis Garvolio Soap Server"

            _str = "RequestGarvolioMobileTrips " & vbCrLf
            _str = _str & "Terminal: " & Terminal & vbCrLf
            _str = _str & "Logincode: " & Logincode & vbCrLf
            _str = _str & "Password: " & "********" & vbCrLf
            _str = _str & "Totalrecords: " & TotalRecords & vbCrLf
            _str = _str & "PassengerID: " & PassengerID & vbCrLf
            _str = _str & "ConfirmationStatus: " & ConfirmationStatus & vbCrLf
            _str = _str & "TripStatus: " & TripStatus
            ' The request is logged after the login check and before the query, so a logged call
            ' may still come back empty.
            If Not EventLog.SourceExists(source) Then
                EventLog.CreateEventSource(source, log)
            End If
            EventLog.WriteEntry(source, _str, EventLogEntryType.Information, 234)

            Dim ThisTerminal As New GarvolioTerminal
            ' ThisTerminal.Wagen, taken from this lookup, limits every query below to that
            ' terminal's vehicle.
            ThisTerminal = CheckTerminalInfo(Terminal, Logincode, Password)

            Try

                'Declare command spec
                Dim cn As New SqlConnection
                cn.ConnectionString = BuildServiceConnectionString()
                Dim _sqlselect As String
                Dim _fields As String
                _sqlselect = ""

                ' Len treats Nothing and "" alike, so a missing status defaults to "W".
                If Len(TripStatus) = 0 Then
                    TripStatus = "W"
                End If

                If Len(TotalRecords.ToString) = 0 Then
                    TotalRecords = 0
                End If
                ' 0 means no limit was given and becomes 50, so the TOP clause always has a
                ' positive count. A nonzero value such as 20 passes through unchanged.
                If TotalRecords = 0 Then
                    TotalRecords = 50
                End If
                If Len(ConfirmationStatus.ToString) = 0 Then
                    ConfirmationStatus = 0
                End If
                If Len(PassengerID.ToString) = 0 Then
                    PassengerID = 0
                End If
                _fields = "pla_id, pla_datum, pla_tijdstip, pla_ophstraat, pla_ophnummer, pla_ophnummertoe, pla_ophpostcode, pla_ophstad, pla_besstraat, pla_bestnummer, pla_bestnummertoe, pla_bestpostcode, pla_beststad, pla_opmerking, pla_rolstoel, pla_lopers, pla_rollers, pla_soortvervoer, pla_bedrag, pla_naam_reiziger, pla_status, pla_voorin, pla_begeleiding, pla_tekst, pla_rc, pla_vlucht"
                _fields = _fields & ", pla_soap_status, pla_extern_statuscode, pla_vip"
                _fields = _fields & ", pla_telefoon, pla_bellen, pla_oph_latitude, pla_oph_longitude, pla_best_latitude, pla_best_longitude"
                _fields = _fields & ", pla_route, pla_van, pla_naar, pla_soortwagen, rei_taxis"
                ' Status "A" is not matched literally. It widens the filter to rows with status T,
                ' K or R. Any other value is compared through the @status parameter.
                If TripStatus = "A" Then
                    If PassengerID > 0 Then
                        'toon alleen actieve terug en heenritten
                        _sqlselect = "select top " & TotalRecords & " " & _fields & " from planning left join reizigers on rei_id=pla_reiziger where (pla_mut=1) and pla_wagen =  " & ThisTerminal.Wagen & " AND ((pla_status='T') OR (pla_status='K') OR (pla_status='R')) AND pla_reiziger= " & PassengerID & " order by pla_route, pla_van, pla_naar, pla_datum desc"
                    Else
                        'actieve heen en terug ritten
                        _sqlselect = "select top " & TotalRecords & " " & _fields & " from planning left join reizigers on rei_id=pla_reiziger where (pla_mut=1) and pla_wagen =  " & ThisTerminal.Wagen & " AND ((pla_status='T') OR (pla_status='K') OR (pla_status='R')) order by pla_route, pla_van, pla_naar, pla_datum desc"
                    End If
                Else
                    ' A PassengerID above 0 adds a filter on pla_reiziger. Zero or a negative
                    ' value returns trips for all passengers.
                    If PassengerID > 0 Then
                        _sqlselect = "select top " & TotalRecords & " " & _fields & " from planning left join reizigers on rei_id=pla_reiziger where (pla_mut=1) and pla_wagen =  " & ThisTerminal.Wagen & " AND (pla_status=@status) AND pla_reiziger= " & PassengerID & " order by pla_route, pla_van, pla_naar, pla_datum desc"
                    Else
                        'standaard selecteer wachtrit
                        _sqlselect = "select top " & TotalRecords & " " & _fields & " from planning left join reizigers on rei_id=pla_reiziger where (pla_mut=1) and pla_wagen =  " & ThisTerminal.Wagen & " AND (pla_status=@status) order by pla_route, pla_van, pla_naar, pla_datum desc"
                    End If
                End If
                ' Fill opens and closes the connection itself when it is closed, so cn needs no
                ' explicit Open or Close here.
                Dim adapter As New SqlDataAdapter(_sqlselect, cn)
                adapter.SelectCommand.Parameters.AddWithValue("@status", TripStatus)
                Dim MobileTrips As DataSet = New DataSet
                ' The rows land in a table named "Planning" inside the returned DataSet.
                adapter.Fill(MobileTrips, "Planning")
                Return MobileTrips
            Catch ex As Exception
                Dim MobileTrips As DataSet
                MobileTrips = New DataSet
                Return MobileTrips
            End Try
        End If
    End Function

End Class
