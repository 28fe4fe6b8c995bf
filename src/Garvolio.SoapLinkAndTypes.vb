' Exposes SOAP web methods on the Garvolio web service: one writes a new trip row to the Planning
' table, two return lists of taxi centrales from the taxisnet table, and one fetches ticket
' information by trip ID. Each method first checks the terminal, login code and password with
' CheckUser, and returns a failure value without querying the database when that check fails. The
' insert reads the customer record and, when rei_taxis is above zero, the customer's stored
' address, then fills a fixed column list in which most columns get constant defaults and the trip
' time is copied into every date column. The two list methods write the request and the generated
' SQL to the Windows event log before filling a DataSet table named Taxisnet. The structures that
' follow define the result and record shapes, and most of them carry a Resultcode and
' ResultMessage next to their data.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Mail
Imports System.Data
Imports System.Math
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.IO.File
Imports System.IO.Stream
Imports System.String
Imports System.Security.Cryptography
Imports System.BitConverter
Imports System.Convert
Imports System.ComponentModel.MaskedTextProvider

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Result of the trip insert. ResultCode is -1 on any failure, with the reason in
    ''' ResultMessage; otherwise it holds the number of rows the INSERT affected.
    ''' </summary>
    Structure GarvolioConfirmation
        Dim ResultCode As Integer
        Dim ResultMessage As String
    End Structure
    ''' <summary>
    ''' Creates one Planning row for a customer. Client values fill the trip time, passenger counts,
    ''' remarks, phone, vehicle and transport type, and the customer's company, stored pickup
    ''' address and default tariff fill further columns. All other columns get fixed defaults.
    ''' </summary>
    <WebMethod(Description:="Insert trip record in Taxis Garvolio database from soap link")> _
    Public Function InsertGarvolioTripFromSoaplink(Terminal As String, Logincode As String, Password As String, pla_naam_reiziger As String, pla_opmerking As String, pla_telefoon As String, pla_tekst As String, pla_datum_tijd As Date, pla_lopers As Integer, pla_rollers As Integer, pla_rolstoel As Integer, pla_soortwagen As String, pla_soortvervoer As String, pla_rc As Integer, pla_reiziger As Integer) As GarvolioConfirmation
        ' Requires soapserver login
        If CheckUser(Terminal, Logincode, Password) = False Then
            ' A failed login returns before any customer lookup or database connection.
            Dim pConfirmationFail As New GarvolioConfirmation
            With pConfirmationFail
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return pConfirmationFail
        End If
        ' Check reiziger
        Dim CheckAddress As Boolean = False
        ' This lookup and the address lookup below run before the Try block, so an exception
        ' raised inside them is not turned into a -1 confirmation by the Catch below.
        Dim pCustomer As GarvolioCustomerInfo = RequestGarvolioCustomerByID(Terminal, Logincode, Password, pla_reiziger)
        ' A structure, so it holds default values when the address lookup is skipped. Its Address
        ' string fields are then Nothing, and the If(..., "") calls below turn them into empty
        ' strings.
        Dim pCustomerAddressInfo As GarvolioCustomerAddressInfo
        ' The stored address is looked up only for a customer with rei_taxis above zero. Its
        ' fields fill the pickup and country columns of the insert; without it they stay empty.
        If pCustomer.Customer.rei_taxis > 0 Then
            pCustomerAddressInfo = RequestGarvolioCustomerAddressInfoByCustomerID(Terminal, Logincode, Password, pCustomer.Customer.rei_id)
            CheckAddress = True
        End If

        '/\/\/\/\/\/\/\/\
        Dim strSQL As String = ""
        ' Open connection with sql server database
        Dim ConSQLServer As New SqlConnection
        ' From here on, every exception, including a failed Open or a SQL error, ends up in the
        ' Catch and is returned as a -1 confirmation carrying the exception message.
        Try
            ' Build command
            ConSQLServer.ConnectionString = BuildServiceConnectionString()
            ' The connection is opened explicitly because ExecuteNonQuery needs an open
            ' connection. Unlike SqlDataAdapter.Fill, it does not open the connection itself.
            ConSQLServer.Open()
            ' These defaults are replaced once ExecuteNonQuery returns. The error path returns its
            ' own new structure instead.
            Dim pReturn As New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "NO TRANSACTION"}
            ' The column list is split across strSQL and the literal below. The column names and
            ' the VALUES placeholders must stay in the same order and count, and every @name needs
            ' a matching Parameters.Add call further down.
            strSQL = "INSERT INTO Planning (pla_bdr_id ,pla_datum, pla_tijdstip, pla_tijdstip_locatie, pla_extern, pla_taxis, "
            Dim SqlCommand As New SqlCommand(strSQL + "pla_ophstraat, pla_ophnummer, pla_ophpostcode, pla_ophstad, pla_besstraat," +
                                              "pla_bestnummer, pla_bestpostcode, pla_beststad, pla_opmerking, pla_rolstoel, pla_combineren, pla_lopers, " +
                                              "pla_rollers, pla_reiziger, pla_wagen, pla_chauffeur,pla_route, pla_van, pla_naar, pla_km_sqr,pla_soortvervoer, pla_soortwagen, pla_soortrit, " +
                                              "pla_filter,pla_bedrag, pla_naam_reiziger, pla_status,pla_telefoon,pla_bellen, pla_voorin, pla_verwijzer,pla_reden, pla_machtiging, " +
                                              "pla_begeleiding, pla_tekst, pla_rc, pla_tijdstip_toewijzen,pla_tijdstip_bestemmen, pla_tijdstip_vrijmelden, pla_uzovi, pla_vlucht, pla_iata," +
                                              "pla_vluchttijd, pla_oph_land, pla_best_land, pla_ophnummertoe, pla_bestnummertoe, pla_pasnummer, " +
                                              "pla_start_straat, pla_start_stad, pla_eind_straat, pla_eind_stad, pla_odo_start, pla_odo_stop, " +
                                              "pla_txtext_opmerking, pla_txtext_ontvanger, pla_txtext_vanaf, pla_txtext_actief, pla_tvtext_verwacht, " +
                                              "pla_soap_status, pla_oph_latitude, pla_oph_longitude, pla_best_latitude," +
                                              "pla_best_longitude, pla_eigenaar, pla_tarief_bedrijf) VALUES(@pla_bdr_id, @pla_datum, @pla_tijdstip, @pla_tijdstip_locatie, @pla_extern, @pla_taxis," +
                                              "@pla_ophstraat, @pla_ophnummer, @pla_ophpostcode, @pla_ophstad, @pla_besstraat, @pla_bestnummer, @pla_bestpostcode, @pla_beststad, @pla_opmerking, @pla_rolstoel, @pla_combineren, @pla_lopers, " +
                                              "@pla_rollers, @pla_reiziger, @pla_wagen, @pla_chauffeur, @pla_route, @pla_van, @pla_naar, @pla_km_sqr, @pla_soortvervoer, @pla_soortwagen, @pla_soortrit, @pla_filter, @pla_bedrag, @pla_naam_reiziger, @pla_status, @pla_telefoon, @pla_bellen, " +
                                              "@pla_voorin, @pla_verwijzer, @pla_reden, @pla_machtiging, @pla_begeleiding, @pla_tekst, @pla_rc, @pla_tijdstip_toewijzen, @pla_tijdstip_bestemmen, @pla_tijdstip_vrijmelden, @pla_uzovi, @pla_vlucht, @pla_iata, @pla_vluchttijd, @pla_oph_land, @pla_best_land, @pla_ophnummertoe, @pla_bestnummertoe,  " +
                                              "@pla_pasnummer, @pla_start_straat, @pla_start_stad, @pla_eind_straat, @pla_eind_stad, @pla_odo_start, @pla_odo_stop, " +
                                              "@pla_txtext_opmerking, @pla_txtext_ontvanger, @pla_txtext_vanaf, @pla_txtext_actief, @pla_tvtext_verwacht, @pla_soap_status, @pla_oph_latitude, @pla_oph_longitude, @pla_best_latitude," +
                                              "@pla_best_longitude, @pla_eigenaar, @pla_tarief_bedrijf)" _
   , ConSQLServer)
            ' Uses the company ID of the looked-up customer, not any value sent by the client.
            SqlCommand.Parameters.Add("@pla_bdr_id", SqlDbType.Int).Value = pCustomer.Customer.rei_bdr_id
            ' The single pla_datum_tijd value fills the date, the time and, further down, the
            ' assign, destination, release, flight and text timestamps, so all of these columns
            ' start out equal.
            SqlCommand.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = pla_datum_tijd
            SqlCommand.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = pla_datum_tijd
            SqlCommand.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = pla_datum_tijd
            ' Integer flags and foreign keys for car, driver, route and similar fields start at 0,
            ' meaning none is assigned yet.
            SqlCommand.Parameters.Add("@pla_extern", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = 0
            ' The pickup columns come from the customer's stored address. Example: a customer with
            ' rei_taxis = 0 gets "" in each pickup column, because the address lookup was skipped.
            SqlCommand.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = If(pCustomerAddressInfo.Address.adr_straat, "")
            SqlCommand.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = If(pCustomerAddressInfo.Address.adr_huisnummer, "")
            SqlCommand.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = If(pCustomerAddressInfo.Address.adr_postcode, "")
            SqlCommand.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = If(pCustomerAddressInfo.Address.adr_stad, "")
            ' A new trip gets no destination address; all destination columns are set to empty
            ' strings.
            SqlCommand.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = ""
            ' pla_opmerking, pla_telefoon, pla_naam_reiziger and pla_soortwagen are passed as
            ' received, with no fallback to "" as pla_tekst has.
            SqlCommand.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = pla_opmerking
            SqlCommand.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = pla_rolstoel
            SqlCommand.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = pla_lopers
            SqlCommand.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = pla_rollers
            ' A positive pla_reiziger is stored as the passenger ID. For 0 or a negative value,
            ' the ID comes from CheckDefaultCustomer(1).
            If pla_reiziger > 0 Then
                SqlCommand.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = pla_reiziger
            Else
                SqlCommand.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = CheckDefaultCustomer(1)
            End If
            SqlCommand.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_chauffeur", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_route", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_van", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_naar", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = 0
            ' Len returns 0 for both Nothing and "", so a missing transport type falls back to
            ' "P". For example, "" is stored as "P", while "T" is stored unchanged.
            If Len(pla_soortvervoer) > 0 Then
                SqlCommand.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = pla_soortvervoer
            Else
                SqlCommand.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = "P"

            End If
            SqlCommand.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = pla_soortwagen
            ' The fixed codes "S", "@" and "W" give every trip created here the same ride type,
            ' filter and status.
            SqlCommand.Parameters.Add("@pla_soortrit", SqlDbType.Text).Value = "S"
            SqlCommand.Parameters.Add("@pla_filter", SqlDbType.Text).Value = "@"
            SqlCommand.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = 0
            SqlCommand.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = pla_naam_reiziger
            SqlCommand.Parameters.Add("@pla_status", SqlDbType.Text).Value = "W"
            SqlCommand.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = pla_telefoon
            SqlCommand.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_reden", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = 0
            ' If(pla_tekst, "") replaces a Nothing text with an empty string before it is stored.
            SqlCommand.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = If(pla_tekst, "")
            SqlCommand.Parameters.Add("@pla_rc", SqlDbType.Int).Value = pla_rc
            SqlCommand.Parameters.Add("@pla_tijdstip_toewijzen", SqlDbType.DateTime).Value = pla_datum_tijd
            SqlCommand.Parameters.Add("@pla_tijdstip_bestemmen", SqlDbType.DateTime).Value = pla_datum_tijd
            SqlCommand.Parameters.Add("@pla_tijdstip_vrijmelden", SqlDbType.DateTime).Value = pla_datum_tijd
            SqlCommand.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_iata", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = pla_datum_tijd
            ' The pickup country and house-number suffix follow the same address rule as the
            ' pickup street above.
            SqlCommand.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = If(pCustomerAddressInfo.Address.adr_land, "")
            SqlCommand.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = If(pCustomerAddressInfo.Address.adr_toevoeging, "")
            SqlCommand.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_odo_start", SqlDbType.Decimal).Value = 0
            SqlCommand.Parameters.Add("@pla_odo_stop", SqlDbType.Decimal).Value = 0
            SqlCommand.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_txtext_ontvanger", SqlDbType.Text).Value = ""
            SqlCommand.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = pla_datum_tijd
            SqlCommand.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = pla_datum_tijd
            ' The soap status and all four coordinates start at 0; no geocoding happens here.
            SqlCommand.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = 0
            SqlCommand.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = 0
            SqlCommand.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = 0
            SqlCommand.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = 0
            SqlCommand.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = 0
            ' The calling terminal is recorded as the owner of the trip.
            SqlCommand.Parameters.Add("@pla_eigenaar", SqlDbType.Text).Value = Terminal.ToString
            ' The tariff company is derived from the customer's company ID through
            ' CheckDefaultTariff, so it depends on the customer record rather than on the caller.
            SqlCommand.Parameters.Add("@pla_tarief_bedrijf", SqlDbType.Int).Value = CheckDefaultTariff(pCustomer.Customer.rei_bdr_id)

            ' ExecuteNonQuery returns the number of affected rows, so a successful single-row
            ' insert gives ResultCode 1.
            pReturn.ResultCode = SqlCommand.ExecuteNonQuery
            pReturn.ResultMessage = "INSERTED"
            Return pReturn
        Catch ex As Exception
            ' The database or .NET exception text is passed back to the SOAP client as
            ' ResultMessage.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        Finally
            ' Runs on both the success and the error return. Calling Close on a connection that
            ' never opened does not raise an error.
            ConSQLServer.Close()
        End Try
        '\/\/\/\/\/\/\/\/
    End Function

    ''' <summary>
    ''' Returns the active, unexpired centrales whose city starts with the given text, together with
    ''' every row where tax_target is 3, sorted by company name.
    ''' </summary>
    <WebMethod(Description:="Request subcentrales from Taxis Garvolio server by city <A HREF='http://www.taxisearch.example/'>More info</A>")> _
    Public Function RequestGarvolioCentralesByCity(Terminal As String, Logincode As String, Password As String, CarIMEI As String, City As String, Language As String) As DataSet
        ' Requires soapserver login
        If CheckUser(Terminal, Logincode, Password) = False Then
            ' A failed login gives a DataSet with no tables, so the client finds no Taxisnet table
            ' rather than an empty one.
            Return New DataSet()
        End If

        ' Log every request
        Dim pLogSource As String = "Taxis Garvolio Soap Server"
        ' The source and log name are the same string. The source is created on first use and
        ' reused after that.
        Dim pLogName As String = "Taxis Garvolio Soap Server"
        ' The request is logged with terminal, login code, IMEI and city, while the password is
        ' written only as asterisks.
        Dim pLogDescription As String = "RequestGarvolioCentrales " +
             vbCrLf + "Terminal: " + Terminal + vbCrLf +
           "Logincode: " + Logincode + vbCrLf +
           "Password: ********" + vbCrLf +
           "IMEI: " + CarIMEI + vbCrLf + vbCrLf +
           "LocalityName: " + City
        ' The source must exist before WriteEntry can write to it. Creating it needs enough rights
        ' on the host, and a failure here happens outside the Try block below.
        If EventLog.SourceExists(pLogSource) = False Then
            EventLog.CreateEventSource(pLogSource, pLogName)
        End If
        ' Every entry from this service uses event ID 234, both for request lines and for SQL
        ' lines.
        EventLog.WriteEntry(pLogSource, pLogDescription, EventLogEntryType.Information, 234)
        '\/\/\/\/\/\/\/\

        ' Check terminal info
        Dim pTerminalInfo As New GarvolioTerminal
        pTerminalInfo = CheckTerminalInfo(Terminal, Logincode, Password)
        '\/\/\/\/\/\/\/\
        Try
            ' The connection is not opened here, because SqlDataAdapter.Fill opens a closed
            ' connection and closes it again when it finishes.
            Dim cSQL As New SqlConnection
            cSQL.ConnectionString = BuildServiceConnectionString()
            With cSQL
                Dim SqlSelect, SqlFields, SqlFilter As String
                Dim myAdapter As SqlDataAdapter
                Dim myDataSet As DataSet

                ' Build SQL command line
                SqlSelect = ""
                ' Blanking these strings has no effect on the result, because each one is assigned
                ' again below.
                SqlFields = ""
                SqlFilter = ""
                'Here you select the real fields what you want, this goes into in the Select statement
                SqlFields = "tax_bedrijfsnaam, tax_stad, tax_tel_centrale, tax_email_centrale, tax_soap_adres, tax_subcentrale, tax_methode"
                'Here you place your where filter
                SqlFilter = "((tax_stad like @City + '%') or (tax_target=3)) and (tax_actief = 1) and (tax_vervaldatum >= GETDATE())"
                'Here you put the fields, filters to the select statement
                SqlSelect = "select " + SqlFields + " from taxisnet where " + SqlFilter + " order by tax_bedrijfsnaam"
                pLogSource = "Taxis Garvolio Soap Server"
                pLogName = "Taxis Garvolio Soap Server"
                ' The logged SQL contains the @City placeholder, not the city value; the value is
                ' logged separately above.
                pLogDescription = "SQL selector " + vbCrLf + SqlSelect
                If EventLog.SourceExists(pLogSource) = False Then
                    EventLog.CreateEventSource(pLogSource, pLogName)
                End If
                EventLog.WriteEntry(pLogSource, pLogDescription, EventLogEntryType.Information, 234)
                '\/\/\/\/\/\/\/\

                'This populates the SQLcommand with the select statement created before
                myAdapter = New SqlDataAdapter(SqlSelect, cSQL)
                ' A Nothing city becomes "", which turns the pattern into '%' and matches every
                ' row with a non-null tax_stad.
                myAdapter.SelectCommand.Parameters.Add("@City", SqlDbType.NVarChar).Value = If(City, "")
                'This creates the dataset and populates with data
                myDataSet = New DataSet
                ' The rows always go into a table named Taxisnet, which is the name clients read.
                myAdapter.Fill(myDataSet, "Taxisnet")
                'Here you transfer the dataset to enable viewing in the client application
                RequestGarvolioCentralesByCity = myDataSet

            End With

        Catch ex As Exception
            ' Errors are swallowed, and the client gets an empty DataSet that looks the same as
            ' the login-failure result.
            RequestGarvolioCentralesByCity = New DataSet
        End Try
        '\/\/\/\/\/\/\/\
    End Function

    ''' <summary>
    ''' Returns every active, unexpired centrale with tax_type 2, sorted by company name. No client
    ''' value enters the query.
    ''' </summary>
    <WebMethod(Description:="Request soaplink centrales from Taxis Garvolio server")> _
    Public Function RequestGarvolioSoapLinkCentrales(Terminal As String, Logincode As String, Password As String) As DataSet
        ' Requires soapserver login
        If CheckUser(Terminal, Logincode, Password) = False Then
            ' A failed login gives a DataSet with no tables.
            Return New DataSet()
        End If

        ' Log every request
        Dim pLogSource As String = "Taxis Garvolio Soap Server"
        Dim pLogName As String = "Taxis Garvolio Soap Server"
        ' The log text masks the password, as the city method does.
        Dim pLogDescription As String = "RequestGarvolioSoapLinkCentrales " +
             vbCrLf + "Terminal: " + Terminal + vbCrLf +
           "Logincode: " + Logincode + vbCrLf +
           "Password: ********" + vbCrLf
        ' The event source is created on first use, before WriteEntry.
        If EventLog.SourceExists(pLogSource) = False Then
            EventLog.CreateEventSource(pLogSource, pLogName)
        End If
        EventLog.WriteEntry(pLogSource, pLogDescription, EventLogEntryType.Information, 234)
        '\/\/\/\/\/\/\/\

        ' Check terminal info
        Dim pTerminalInfo As New GarvolioTerminal
        pTerminalInfo = CheckTerminalInfo(Terminal, Logincode, Password)
        '\/\/\/\/\/\/\/\
        Try
            ' Not opened explicitly, because Fill opens and closes it.
            Dim cSQL As New SqlConnection
            cSQL.ConnectionString = BuildServiceConnectionString()
            With cSQL
                Dim SqlSelect, SqlFields, SqlFilter As String
                Dim myAdapter As SqlDataAdapter
                Dim myDataSet As DataSet

                ' Build SQL command line
                SqlSelect = ""
                SqlFields = ""
                SqlFilter = ""
                'Here you select the real fields what you want, this goes into in the Select statement
                SqlFields = "tax_bedrijfsnaam, tax_stad, tax_tel_centrale, tax_email_centrale, tax_soap_adres, tax_subcentrale, tax_methode"
                'Here you place your where filter
                SqlFilter = " (tax_actief = 1) and (tax_type=2) and (tax_vervaldatum >= GETDATE())"
                'Here you put the fields, filters to the select statement
                SqlSelect = "select " + SqlFields + " from taxisnet where " + SqlFilter + " order by tax_bedrijfsnaam"
                pLogSource = "Taxis Garvolio Soap Server"
                pLogName = "Taxis Garvolio Soap Server"
                ' The full SQL is logged as text because this query has no placeholders.
                pLogDescription = "SQL selector " + vbCrLf + SqlSelect
                If EventLog.SourceExists(pLogSource) = False Then
                    EventLog.CreateEventSource(pLogSource, pLogName)
                End If
                EventLog.WriteEntry(pLogSource, pLogDescription, EventLogEntryType.Information, 234)
                '\/\/\/\/\/\/\/\

                'This populates the SQLcommand with the select statement created before
                myAdapter = New SqlDataAdapter(SqlSelect, cSQL)
                'This creates the dataset and populates with data
                myDataSet = New DataSet
                ' The result table is named Taxisnet, as in the city method, so clients can read
                ' both results the same way.
                myAdapter.Fill(myDataSet, "Taxisnet")
                'Here you transfer the dataset to enable viewing in the client application
                RequestGarvolioSoapLinkCentrales = myDataSet

            End With

        Catch ex As Exception
            ' Any exception gives an empty DataSet.
            RequestGarvolioSoapLinkCentrales = New DataSet
        End Try
        '\/\/\/\/\/\/\/\
    End Function

    ''' <summary>
    ''' Checks the login here and then hands the same credentials and TripID to
    ''' CheckGarvolioTicketInfoExternal, which builds the whole response.
    ''' </summary>
    <WebMethod(Description:="Request ticket information by external ID")> _
    Public Function RequestGarvolioTicketInfoByExternalID(Terminal As String, Logincode As String, Password As String, TripID As Integer) As GarvolioTicketResponseExternal
        ' Requires soapserver login
        Dim pTicketResponseExternal As New GarvolioTicketResponseExternal
        If CheckUser(Terminal, Logincode, Password) = False Then
            ' A failed login returns -1 and "USER NOT FOUND", the same pair the trip insert
            ' returns.
            pTicketResponseExternal.Resultcode = -1
            pTicketResponseExternal.ResultMessage = "USER NOT FOUND"
            Return pTicketResponseExternal
        End If
        Return CheckGarvolioTicketInfoExternal(Terminal, Logincode, Password, TripID)

    End Function

    ''' <summary>
    ''' PTripAmounts and PTripAmountsTaxibon repeat these fields in the same order. The first adds
    ''' odometer and amounts, and the second adds a taxibon string on top of that.
    ''' </summary>
    Structure PTime
        Dim pla_id As Integer
        Dim pla_tijdstip_actie As Date
        Dim pla_oph_latitude As Double
        Dim pla_oph_longitude As Double
        Dim pla_best_latitude As Double
        Dim pla_best_longitude As Double
        Dim pla_status As String
        Dim pla_cardnumber As String
    End Structure

    ''' <summary>
    ''' Like PTime, plus the odometer reading and the base and extra amounts as Double.
    ''' </summary>
    Structure PTripAmounts
        Dim pla_id As Integer
        Dim pla_tijdstip_actie As Date
        Dim pla_oph_latitude As Double
        Dim pla_oph_longitude As Double
        Dim pla_best_latitude As Double
        Dim pla_best_longitude As Double
        Dim pla_status As String
        Dim pla_cardnumber As String
        Dim pla_odometer As Double
        Dim pla_amount As Double
        Dim pla_amount_extra As Double
    End Structure

    ''' <summary>
    ''' Like PTripAmounts, plus pla_taxibon as a string.
    ''' </summary>
    Structure PTripAmountsTaxibon
        Dim pla_id As Integer
        Dim pla_tijdstip_actie As Date
        Dim pla_oph_latitude As Double
        Dim pla_oph_longitude As Double
        Dim pla_best_latitude As Double
        Dim pla_best_longitude As Double
        Dim pla_status As String
        Dim pla_cardnumber As String
        Dim pla_odometer As Double
        Dim pla_amount As Double
        Dim pla_amount_extra As Double
        Dim pla_taxibon As String
    End Structure

    Structure GarvolioActiveCarsMessage
        ''' <summary>
        ''' Holds several car entries in one comma-separated string rather than in an array.
        ''' </summary>
        Dim CommaSeparatedCars As String
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' The lowercase resultcode and resultmessage are serialized with exactly this casing. The
    ''' other structures use Resultcode, and GarvolioConfirmation uses ResultCode.
    ''' </summary>
    Structure GarvolioAirport
        ''' <summary>
        ''' Holds IATA and ICAO codes together with a two-letter country field.
        ''' </summary>
        Dim Air_iata As String
        Dim Air_icao As String
        Dim Air_omschrijving As String
        Dim Air_lan_alpha2 As String
        Dim resultcode As Integer
        Dim resultmessage As String
    End Structure

    ''' <summary>
    ''' Has both wag_apk and wag_apk_datum as separate Date fields. Passenger capacity is split into
    ''' wag_lopers and wag_rollers, the same split as pla_lopers and pla_rollers in the trip insert.
    ''' </summary>
    Structure GarvolioCarInfo
        Dim wag_id As Integer
        Dim wag_omschrijving As String
        Dim wag_taxis As Integer
        Dim wag_kenteken As String
        Dim wag_imei As String
        Dim wag_apk As Date
        Dim wag_vergunning As Date
        Dim wag_model As String
        Dim wag_merk As String
        Dim wag_apk_datum As Date
        Dim wag_taxameter_keuring As Date
        Dim wag_bct_keuring As Date
        Dim wag_bct_activering As Date
        Dim wag_bct_identificatie As String
        Dim wag_lopers As Integer
        Dim wag_rollers As Integer
        Dim wag_type As String
        Dim wag_bdr_id As Integer
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' One entry holds a car number, a driver name, a status and a position.
    ''' </summary>
    Structure GarvolioCarLocations
        Dim Wagen As Integer
        Dim Chauffeur As String
        Dim Status As String
        Dim Latitude As Double
        Dim Longitude As Double
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    Structure GarvolioCarTypesInfo
        ''' <summary>
        ''' The ID is a string.
        ''' </summary>
        Dim wso_id As String
        Dim wso_omschrijving As String
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' Same result pair as the other structures, next to the message fields.
    ''' </summary>
    Structure GarvolioChatMessage
        Dim bbo_id As Integer
        Dim bbo_datum As Date
        Dim bbo_soort As Integer
        Dim bbo_pakket As String
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' Carries no Resultcode or ResultMessage, unlike most structures here.
    ''' </summary>
    Structure GarvolioChauffeur
        Dim ID As Integer
        Dim Taxis As Integer
        Dim Bedrijf As Integer
    End Structure

    Structure GarvolioCompanyInfo
        Dim bdr_bedrijfsnaam As String
        Dim bdr_telefoon As String
        Dim bdr_email As String
        Dim bdr_pakket As String
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' The trip insert reads rei_bdr_id for the company and tariff, rei_taxis to decide on the
    ''' address lookup, and rei_id as the key for that lookup.
    ''' </summary>
    Structure GarvolioCustomer
        Dim rei_id As Integer
        Dim rei_voornaam As String
        Dim rei_tussenvoegsel As String
        Dim rei_naam As String
        Dim rei_voorletters As String
        Dim rei_bdr_id As Integer
        ''' <summary>
        ''' Only a value above zero makes InsertGarvolioTripFromSoaplink fetch the stored address.
        ''' </summary>
        Dim rei_taxis As Integer
        Dim rei_rolstoel As Integer
        Dim rei_voorin As Integer
        Dim rei_combineren As Integer
        Dim rei_begeleiding As Integer
        Dim rei_primair As Integer
        Dim rei_secundair As Integer
        Dim rei_uzovi As Integer
        Dim rei_gebdatum As Date
        Dim rei_zf_nummer As String
        Dim rei_bsn As String
        Dim rei_geslacht As Integer
        Dim rei_geenbus As Integer
        Dim rei_col_hoofd As Integer
        Dim rei_extern As Integer
        Dim rei_rc As Integer
        Dim rei_email As String
        Dim rei_bedrijfsnaam As String
        Dim rei_aanhefnaam As String
        Dim rei_bank As String
        Dim rei_bank_naam As String
        Dim rei_btwnummer As String
        Dim rei_boekhouding As String
        Dim rei_betalende As Integer
        Dim rei_zoekcode As String
        Dim rei_kvk As String
        Dim rei_subcentrale As Integer
        Dim rei_bellen As Integer
        Dim rei_filter As String
        Dim rei_col_tariefletter As String
        Dim rei_col_vervoersoort As String
        Dim rei_col_gezinspas As Integer
        Dim rei_col_rekenregel As Integer
        Dim rei_zone As Integer
    End Structure

    ''' <summary>
    ''' adr_rei_id links the address to GarvolioCustomer.rei_id. The trip insert copies street,
    ''' house number, suffix, postcode, city and country from here into the pickup columns.
    ''' </summary>
    Structure GarvolioCustomerAddress
        Dim adr_id As Integer
        Dim adr_rei_id As Integer
        Dim adr_straat As String
        Dim adr_huisnummer As String
        Dim adr_toevoeging As String
        Dim adr_postcode As String
        Dim adr_stad As String
        Dim adr_telefoon As String
        Dim adr_land As String
        Dim adr_gsm As String
        Dim adr_fax As String
    End Structure

    ''' <summary>
    ''' Wraps one address with a result code. The trip insert reads only Address from it and does
    ''' not check Resultcode.
    ''' </summary>
    Structure GarvolioCustomerAddressInfo
        Dim Address As GarvolioCustomerAddress
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' Wraps one customer with a result code. The trip insert reads only Customer from it and does
    ''' not check Resultcode.
    ''' </summary>
    Structure GarvolioCustomerInfo
        Dim Customer As GarvolioCustomer
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' Has no result pair. vpd_rei_id refers to a customer, and vpd_vor_id and vpd_wso_id are
    ''' strings.
    ''' </summary>
    Structure GarvolioCustomerTransportation
        Dim vpd_id As Integer
        Dim vpd_rei_id As Integer
        Dim vpd_vor_id As String
        Dim vpd_combineren As Integer
        Dim vpd_oprekening As Integer
        Dim vpd_begeleiding As Integer
        Dim vpd_pasnummer As String
        Dim vpd_actief As Integer
        Dim vpd_tarief As Integer
        Dim vpd_wso_id As String
        Dim vpd_grootboek As Integer
    End Structure

    ''' <summary>
    ''' Money fields dos_budget and dos_realisatie are Double. The dos_betalende_* strings hold the
    ''' paying party's name and address inline.
    ''' </summary>
    Structure GarvolioDossier
        Dim dos_id As Integer
        Dim dos_omschrijving As String
        Dim dos_sub_omschrijving As String
        Dim dos_bdr_id As Integer
        Dim dos_aanmaakdatum As Date
        Dim dos_sluitdatum As Date
        Dim dos_sluitverwacht As Date
        Dim dos_status As Integer
        Dim dos_debiteur As Integer
        Dim dos_budget As Double
        Dim dos_realisatie As Double
        Dim dos_betalende As Integer
        Dim dos_betalende_ref As String
        Dim dos_betalende_naam As String
        Dim dos_betalende_tussen As String
        Dim dos_betalende_voornaam As String
        Dim dos_betalende_aanhefnaam As String
        Dim dos_betalende_bedijf As String
        Dim dos_betalende_btw As String
        Dim dos_betalende_adres As String
        Dim dos_betalende_huisnummer As String
        Dim dos_betalende_toevoeging As String
        Dim dos_betalende_postcode As String
        Dim dos_betalende_stad As String
        Dim dos_betalende_land As String
        Dim dos_betalende_telefoon As String
        Dim dos_status_adm As Integer
        Dim dos_status_planning As Integer
        Dim dos_vaste_adressen As Integer
        Dim dos_standaard As Integer
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    Structure GarvolioDriverInfo
        Dim chf_id As Integer
        Dim chf_taxis As Integer
        Dim chf_voornaam As String
        Dim chf_tussenvoegsel As String
        Dim chf_naam As String
        Dim chf_mobiel As String
        Dim chf_email As String
        Dim chf_bdr_id As Integer
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' The sheet keeps start and end odometer readings and several amount fields as Double.
    ''' lsn_wag_id is a string, while GarvolioCarInfo.wag_id is an Integer.
    ''' </summary>
    Structure GarvolioDriverSheetInfo
        Dim lsn_id As Integer
        Dim lsn_chf_id As Integer
        Dim lsn_wag_id As String
        Dim lsn_aanvang As Date
        Dim lsn_einde As Date
        Dim lsn_ritten As Integer
        Dim lsn_rit As Integer
        Dim lsn_route As Integer
        Dim lsn_loos As Integer
        Dim lsn_status As Integer
        Dim lsn_actie As String
        Dim lsn_kilometers As Double
        Dim lsn_km_loos As Double
        Dim lsn_bedrag_rc As Double
        Dim lsn_bedrag_contant As Double
        Dim lsn_bedrag_afgedragen As Double
        Dim lsn_bedrag_totaal As Double
        Dim lsn_bedrag_verschil As Double
        Dim lsn_pauze As Integer
        Dim lsn_kosten As Double
        Dim lsn_bedrag_verschil_kosten As Double
        Dim lsn_kilometerstand_aanvang As Double
        Dim lsn_kilometerstand_einde As Double
        Dim lsn_bdr_id As Integer
        Dim lsn_pau_id As Integer
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' MessageType is an Integer and Content is a string, next to a position and a status.
    ''' </summary>
    Structure GarvolioESVMessage
        Dim MessageType As Integer
        Dim TimeStamp As Date
        Dim Description As String
        Dim Content As String
        Dim Latitude As Double
        Dim Longitude As Double
        Dim Status As String
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    ''' <summary>
    ''' Combines name, personal and address data and the Rolstoel and Combineren flags in one
    ''' record. Each record also has its own Resultcode.
    ''' </summary>
    Structure GarvolioESVRelation
        Dim Sleutel As Integer
        Dim Nummer As Integer
        Dim Voornaam As String
        Dim Tussenvoegsel As String
        Dim Naam As String
        Dim Aanhefnaam As String
        Dim BSN As String
        Dim Geboortedatum As Date
        Dim Straat As String
        Dim Huisnummer As String
        Dim Toevoeging As String
        Dim Postcode As String
        Dim Stad As String
        Dim Land As String
        Dim Telefoon As String
        Dim Mobiel As String
        Dim Rolstoel As Integer
        Dim Combineren As Integer
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure

    Structure GarvolioESVRelationsResult
        ''' <summary>
        ''' The array may be Nothing when the structure is created as a default. The wrapper's own
        ''' Resultcode sits next to the Resultcode of each relation.
        ''' </summary>
        Dim GarvolioESVRelations() As GarvolioESVRelation
        Dim Resultcode As Integer
        Dim ResultMessage As String
    End Structure
End Class
