Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.ComponentModel


Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Stores one ESV message for an ESV user. Credentials are checked first, the call is written
    ''' to the Windows event log, and then a single row is inserted into ESVBerichten. The row's
    ''' owner id is looked up from the same credentials inside the INSERT. Every outcome returns a
    ''' GarvolioConfirmation: ResultCode holds the affected row count on success and -1 on any
    ''' failure, with the exception text in ResultMessage.
    ''' </summary>
    <WebMethod(Description:="Insert new ESV message on Taxis Garvolio server")> _
    Public Function InsertGarvolioESVMessage(ByVal Logincode As String, ByVal Password As String, ByVal Remark As String, _
                                           ByVal Content As String, ByVal MesType As Integer, ByVal Latitude As Double, _
                                           ByVal Longitude As Double) As GarvolioConfirmation

        ' Credentials are verified before anything is logged or opened, so a rejected caller
        ' leaves no event log entry and no database row.
        If Not CheckESV(Logincode, Password) Then
            Dim ret As New GarvolioConfirmation
            ret.ResultCode = -1
            ret.ResultMessage = "USER NOT FOUND"
            Return ret
        End If

        Dim sMsg, sEventlog, sEventSource As String

        sEventSource = "Taxis Garvolio Soap Server"
        sEventlog = "Taxis Garvolio Soap Server"

        ' The log text masks the password and writes Logincode, Remark and Content as received.
        ' MesType, Latitude and Longitude are not logged.
        sMsg = "InsertGarvolioESVMessage " & vbCrLf & _
                     "Logincode: " & Logincode & vbCrLf & _
                     "Password: ********" & vbCrLf & _
                     "Remark: " & Remark & vbCrLf & _
                     "Content: " & Content

        ' The event source is created on first use. These calls sit outside both Try blocks, so an
        ' exception from them goes to the SOAP caller instead of becoming a -1 confirmation.
        If Not System.Diagnostics.EventLog.SourceExists(sEventSource) Then
            System.Diagnostics.EventLog.CreateEventSource(sEventSource, sEventlog)
        End If
        System.Diagnostics.EventLog.WriteEntry(sEventSource, sMsg, System.Diagnostics.EventLogEntryType.Information, 234)

        Try
            Dim ret As New GarvolioConfirmation
            Dim connection As New SqlConnection
            ' An exception while building or assigning the connection string falls to the outer
            ' Catch, which returns -1 with its message.
            connection.ConnectionString = BuildServiceConnectionString()
            Dim command As SqlCommand
            Dim strsql As String = ""

            ' esv_ege_id is filled by a subquery that matches ege_inlognaam and ege_wachtwoord
            ' against the same Logincode and Password checked above. isnull turns a NULL ege_id on
            ' a matched row into 0, while no matching row leaves the scalar subquery empty, which
            ' yields NULL.
            strsql = "insert into ESVBerichten " & _
                    "(esv_type, " & _
                    "esv_opmerking, " & _
                    "esv_inhoud, " & _
                    "esv_latitude, " & _
                    "esv_longitude, " & _
                    "esv_ege_id) " & _
                    "VALUES " & _
                    "(@esv_type, " & _
                    "@esv_opmerking, " & _
                    "@esv_inhoud, " & _
                    "@esv_latitude, " & _
                    "@esv_longitude, " & _
                    "(select top 1 isnull(ege_id,0) as ege_id from ESVGebruikers where ege_inlognaam=@ege_inlognaam and ege_wachtwoord=@ege_wachtwoord))"
            Try

                ' A failure to open is caught by the inner Catch, and the Finally still closes the
                ' connection.
                connection.Open()
                command = New SqlCommand(strsql, connection)


                ' Parameters are bound by name, so their order need not follow the column list.
                ' Remark and Content travel as typed values rather than as part of the SQL text.
                command.Parameters.Add("@esv_type", SqlDbType.Int).Value = MesType
                command.Parameters.Add("@esv_opmerking", SqlDbType.Text).Value = Remark
                command.Parameters.Add("@esv_inhoud", SqlDbType.Text).Value = Content
                command.Parameters.Add("@esv_latitude", SqlDbType.Decimal).Value = Latitude
                command.Parameters.Add("@esv_longitude", SqlDbType.Decimal).Value = Longitude
                ' If(x, "") replaces Nothing with an empty string. SqlClient treats a parameter
                ' whose Value is Nothing as not supplied and fails the command, so this keeps a
                ' missing login from becoming an execution error.
                command.Parameters.Add("@ege_inlognaam", SqlDbType.VarChar).Value = If(Logincode, "")
                command.Parameters.Add("@ege_wachtwoord", SqlDbType.VarChar).Value = If(Password, "")

                ' ExecuteNonQuery returns the number of rows affected. For this single-row insert
                ' that is 1, so callers see 1 for a stored message and -1 for a failure.
                ret.ResultCode = command.ExecuteNonQuery()
                ret.ResultMessage = "SUCCESS"

                Return ret
            Catch ex As Exception
                ' Database errors (open, constraint, conversion) return -1 with the provider's
                ' message.
                ret.ResultCode = -1
                ret.ResultMessage = ex.Message
                Return ret
            Finally
                ' Runs after either Return value has been computed, so the connection is closed on
                ' success and on failure.
                connection.Close()
            End Try
        Catch ex As Exception
            Dim ret As New GarvolioConfirmation
            ret.ResultCode = -1
            ret.ResultMessage = ex.Message
            Return ret
        End Try

    End Function

    ''' <summary>
    ''' Creates or updates one Planning row from a GarvolioPlanning sent by a terminal user.
    ''' CheckTrip with owner "000" decides which. A new trip is inserted with defaults filled in for
    ''' passenger, transport kind, owner and tariff company. An existing trip has a fixed subset of
    ''' its columns overwritten. Both paths report the affected row count as ResultCode and then
    ''' register a transaction keyed by the external trip number; any exception inside the Try
    ''' yields -1 with its message.
    ''' </summary>
    <WebMethod(Description:="Insert or update trip record in Taxis Garvolio database")> _
    Public Function InsertGarvolioTrip(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Trip As GarvolioPlanning) As GarvolioConfirmation


        ' CheckUser also takes the terminal. A failed check returns before CheckTrip runs or any
        ' connection is made.
        If Not CheckUser(Terminal, Logincode, Password) Then
            Dim ret As New GarvolioConfirmation
            ret.ResultCode = -1
            ret.ResultMessage = "USER NOT FOUND"
            Return ret
        End If

        Dim boolUpdate As Boolean = False
        ' Trip is read here, before the Try, so a Nothing Trip raises out of the method rather
        ' than into a confirmation. The "000" given to CheckTrip is the same owner value that the
        ' INSERT writes and the UPDATE filters on, which keeps the existence check and the update
        ' target consistent.
        boolUpdate = CheckTrip(Trip.pla_id, "000")
        Dim strsql As String = ""
        Dim connection As New SqlConnection

        Try
            connection.ConnectionString = BuildServiceConnectionString()
            connection.Open()

            Dim ret As New GarvolioConfirmation
            Dim command As SqlCommand
            ' These defaults are always overwritten, because exactly one of the two branches below
            ' runs; an exception returns a new confirmation instead.
            ret.ResultCode = -1
            ret.ResultMessage = "NO TRANSACTION"

            If Not boolUpdate Then
                ' Columns and placeholders pair by position. @pla_extern fills
                ' pla_extern_ritnummer, and every other placeholder carries its column's name.
                ' Adding a column means adding it to both lists and binding a parameter for it
                ' below.
                strsql = "INSERT INTO Planning " & _
                 "(pla_bdr_id ,pla_datum, pla_tijdstip, " & _
                 "pla_tijdstip_locatie, pla_extern_ritnummer, pla_taxis, " & _
                 "pla_ophstraat, pla_ophnummer, pla_ophpostcode, " & _
                 "pla_ophstad, pla_besstraat, pla_bestnummer, pla_bestpostcode, pla_beststad, " & _
                 "pla_opmerking, pla_rolstoel, pla_combineren, pla_lopers, pla_rollers, pla_reiziger, pla_wagen, pla_chauffeur, pla_route, " & _
                 "pla_van, pla_naar, pla_km_sqr, pla_soortvervoer, pla_soortwagen, pla_soortrit, pla_filter, pla_bedrag, pla_naam_reiziger, " & _
                 "pla_status, pla_telefoon,pla_bellen, pla_voorin, pla_verwijzer,pla_reden, pla_machtiging,pla_begeleiding, pla_tekst, pla_rc, " & _
                 "pla_tijdstip_toewijzen, pla_tijdstip_bestemmen, pla_tijdstip_vrijmelden, " & _
                 "pla_uzovi, pla_vlucht, pla_iata, pla_vluchttijd, pla_oph_land, pla_best_land, pla_ophnummertoe, pla_bestnummertoe, pla_pasnummer, " & _
                 "pla_start_straat,  pla_start_stad, pla_eind_straat, pla_eind_stad, pla_odo_start, pla_odo_stop, " & _
                 "pla_txtext_opmerking, pla_txtext_ontvanger, pla_txtext_vanaf, pla_txtext_actief, pla_tvtext_verwacht, " & _
                 "pla_soap_status, pla_oph_latitude, pla_oph_longitude, pla_best_latitude," & _
                 "pla_best_longitude, pla_eigenaar, pla_tarief_bedrijf) " & _
                 "VALUES(@pla_bdr_id, @pla_datum, @pla_tijdstip, " & _
                 "@pla_tijdstip_locatie, @pla_extern, @pla_taxis, " & _
                 "@pla_ophstraat, @pla_ophnummer, @pla_ophpostcode, " & _
                 "@pla_ophstad, @pla_besstraat, @pla_bestnummer, @pla_bestpostcode, @pla_beststad, " & _
                 "@pla_opmerking, @pla_rolstoel, @pla_combineren, @pla_lopers, @pla_rollers, @pla_reiziger, @pla_wagen, @pla_chauffeur, @pla_route, " & _
                 "@pla_van, @pla_naar,  @pla_km_sqr, @pla_soortvervoer, @pla_soortwagen, @pla_soortrit, @pla_filter, " & _
                 "@pla_bedrag, @pla_naam_reiziger, @pla_status, @pla_telefoon, " & _
                 "@pla_bellen, @pla_voorin, @pla_verwijzer, @pla_reden, @pla_machtiging, @pla_begeleiding, @pla_tekst, @pla_rc, @pla_tijdstip_toewijzen, " & _
                 "@pla_tijdstip_bestemmen, @pla_tijdstip_vrijmelden, " & _
                 "@pla_uzovi, @pla_vlucht, @pla_iata,@pla_vluchttijd, @pla_oph_land, @pla_best_land, @pla_ophnummertoe, @pla_bestnummertoe, @pla_pasnummer, " & _
                 "@pla_start_straat,  @pla_start_stad, @pla_eind_straat, @pla_eind_stad, @pla_odo_start, @pla_odo_stop, " & _
                 "@pla_txtext_opmerking, @pla_txtext_ontvanger, @pla_txtext_vanaf, @pla_txtext_actief, @pla_tvtext_verwacht, " & _
                 "@pla_soap_status, @pla_oph_latitude, @pla_oph_longitude, @pla_best_latitude," & _
                 "@pla_best_longitude, @pla_eigenaar, @pla_tarief_bedrijf)"


                command = New SqlCommand(strsql, connection)
                command.Parameters.Add("@pla_bdr_id", SqlDbType.Int).Value = Trip.pla_bdr_id
                command.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = Trip.pla_datum
                command.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = Trip.pla_tijdstip
                command.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = Trip.pla_tijdstip_locatie
                command.Parameters.Add("@pla_extern", SqlDbType.Int).Value = Trip.pla_extern
                command.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = Trip.pla_taxis
                command.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = Trip.pla_ophstraat
                command.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = Trip.pla_ophnummer
                command.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = Trip.pla_ophpostcode
                command.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = Trip.pla_ophstad
                command.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = Trip.pla_besstraat
                command.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = Trip.pla_bestnummer
                command.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = Trip.pla_bestpostcode
                command.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = Trip.pla_beststad
                command.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = Trip.pla_opmerking
                command.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = Trip.pla_rolstoel
                command.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = Trip.pla_combineren
                command.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = Trip.pla_lopers
                command.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = Trip.pla_rollers
                ' A pla_reiziger of 0 or less counts as no passenger given, and
                ' CheckDefaultCustomer(pla_bdr_id) supplies the value instead. For example,
                ' pla_bdr_id 5 with pla_reiziger 0 stores whatever CheckDefaultCustomer(5)
                ' returns.
                If Trip.pla_reiziger > 0 Then
                    command.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = Trip.pla_reiziger
                Else
                    command.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = CheckDefaultCustomer(Trip.pla_bdr_id)
                End If
                command.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = Trip.pla_wagen
                command.Parameters.Add("@pla_chauffeur", SqlDbType.Int).Value = Trip.pla_chauffeur
                command.Parameters.Add("@pla_route", SqlDbType.Int).Value = Trip.pla_route
                command.Parameters.Add("@pla_van", SqlDbType.Int).Value = Trip.pla_van
                command.Parameters.Add("@pla_naar", SqlDbType.Int).Value = Trip.pla_naar
                command.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = Trip.pla_km_sqr
                ' Len of Nothing is 0 in Visual Basic, so both a missing and an empty transport
                ' kind are stored as "P". The UPDATE branch applies the same rule inline.
                If Len(Trip.pla_soortvervoer) > 0 Then
                    command.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = Trip.pla_soortvervoer
                Else
                    command.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = "P"
                End If
                command.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = Trip.pla_soortwagen
                command.Parameters.Add("@pla_soortrit", SqlDbType.Text).Value = Trip.pla_soortrit
                command.Parameters.Add("@pla_filter", SqlDbType.Text).Value = Trip.pla_filter
                command.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_bedrag
                command.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = Trip.pla_naam_reiziger
                command.Parameters.Add("@pla_status", SqlDbType.Text).Value = Trip.pla_status
                command.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = Trip.pla_telefoon
                command.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = Trip.pla_bellen
                command.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = Trip.pla_voorin
                command.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = Trip.pla_verwijzer
                command.Parameters.Add("@pla_reden", SqlDbType.Int).Value = Trip.pla_reden
                command.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = Trip.pla_machtiging
                command.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = Trip.pla_begeleiding
                ' A Nothing text becomes an empty string, here and in the UPDATE.
                command.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = If(Trip.pla_tekst, "")
                command.Parameters.Add("@pla_rc", SqlDbType.Int).Value = Trip.pla_rc
                command.Parameters.Add("@pla_tijdstip_toewijzen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_toewijzen
                command.Parameters.Add("@pla_tijdstip_bestemmen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_bestemmen
                command.Parameters.Add("@pla_tijdstip_vrijmelden", SqlDbType.DateTime).Value = Trip.pla_tijdstip_vrijmelden
                command.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = Trip.pla_uzovi
                command.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = Trip.pla_vlucht
                command.Parameters.Add("@pla_iata", SqlDbType.Text).Value = Trip.pla_iata
                command.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = Trip.pla_vluchttijd
                command.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = Trip.pla_oph_land
                command.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = Trip.pla_best_land
                command.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = Trip.pla_ophnummertoe
                command.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = Trip.pla_bestnummertoe
                command.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_pasnummer
                command.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = Trip.pla_start_straat
                command.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = Trip.pla_start_stad
                command.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = Trip.pla_eind_straat
                command.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = Trip.pla_eind_stad
                command.Parameters.Add("@pla_odo_start", SqlDbType.Decimal).Value = Trip.pla_odo_start
                command.Parameters.Add("@pla_odo_stop", SqlDbType.Decimal).Value = Trip.pla_odo_stop
                command.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = Trip.pla_txtext_opmerking
                command.Parameters.Add("@pla_txtext_ontvanger", SqlDbType.Text).Value = Trip.pla_txtext_ontvanger
                command.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = Trip.pla_txtext_vanaf
                command.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = Trip.pla_txtext_actief
                command.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = Trip.pla_tvtext_verwacht

                command.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = Trip.pla_soap_status
                command.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
                command.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
                command.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
                command.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
                ' The owner is fixed to "000" for rows created here. This is what lets a later
                ' call find them through CheckTrip and the UPDATE's owner filter.
                command.Parameters.Add("@pla_eigenaar", SqlDbType.Text).Value = "000"
                ' The tariff company is derived from pla_bdr_id through CheckDefaultTariff; the
                ' Trip has no field that sets it here.
                command.Parameters.Add("@pla_tarief_bedrijf", SqlDbType.Int).Value = CheckDefaultTariff(Trip.pla_bdr_id)
                ret.ResultCode = command.ExecuteNonQuery()
                ret.ResultMessage = "INSERTED"
                ' Registered only after the insert returned. If this call throws, the Catch
                ' replaces the INSERTED result with -1 even though the row is already stored. The
                ' UPDATE branch uses code 92 in the same way.
                RegisterMaxTripTransaction(999, 91, Trip.pla_extern, 0, 0, 0)
            End If

            If boolUpdate Then
                ' Only the listed columns are overwritten. Company, passenger, car, driver, route,
                ' pla_van, pla_naar, pla_soortrit, pla_status, the assign, destination and release
                ' times, the odometer readings, pla_txtext_ontvanger, owner and tariff company
                ' keep their stored values. The row must match both pla_id and owner "000".
                strsql = "UPDATE Planning " & _
             "set pla_datum=@pla_datum, " & _
             "pla_tijdstip=@pla_tijdstip, pla_tijdstip_locatie=@pla_tijdstip_locatie, " & _
             "pla_extern_ritnummer=@pla_extern, " & _
             "pla_ophstraat=@pla_ophstraat, pla_ophnummer=@pla_ophnummer, " & _
             "pla_ophpostcode=@pla_ophpostcode, " & _
             "pla_ophstad=@pla_ophstad, pla_besstraat=@pla_besstraat, " & _
             "pla_bestnummer=@pla_bestnummer, pla_bestpostcode=@pla_bestpostcode, " & _
             "pla_beststad=@pla_beststad, pla_opmerking=@pla_opmerking, " & _
             "pla_rolstoel=@pla_rolstoel, pla_combineren=@pla_combineren, " & _
             "pla_lopers=@pla_lopers, pla_rollers=@pla_rollers, " & _
             "pla_km_sqr=@pla_km_sqr,pla_soortvervoer=@pla_soortvervoer, pla_soortwagen=@pla_soortwagen, pla_filter=@pla_filter, " & _
             "pla_bedrag=@pla_bedrag, pla_naam_reiziger=@pla_naam_reiziger, " & _
             "pla_telefoon=@pla_telefoon, pla_bellen=@pla_bellen, pla_voorin=@pla_voorin, pla_verwijzer=@pla_verwijzer, pla_reden=@pla_reden, pla_machtiging=@pla_machtiging, pla_begeleiding=@pla_begeleiding, pla_tekst=@pla_tekst, pla_rc=@pla_rc, " & _
             "pla_uzovi=@pla_uzovi, pla_vlucht=@pla_vlucht, pla_iata=@pla_iata, " & _
             " pla_vluchttijd=@pla_vluchttijd, pla_oph_land=@pla_oph_land, pla_best_land=@pla_best_land, pla_ophnummertoe=@pla_ophnummertoe, " & _
             " pla_bestnummertoe=@pla_bestnummertoe, pla_pasnummer=@pla_pasnummer, pla_start_straat=@pla_start_straat, pla_start_stad=@pla_start_stad, pla_eind_straat=@pla_eind_straat, pla_eind_stad=@pla_eind_stad, " & _
             " pla_txtext_opmerking=@pla_txtext_opmerking, pla_txtext_vanaf=@pla_txtext_vanaf, pla_txtext_actief=@pla_txtext_actief, pla_tvtext_verwacht=@pla_tvtext_verwacht, " & _
             "pla_soap_status=@pla_soap_status, pla_oph_latitude=@pla_oph_latitude, pla_oph_longitude=@pla_oph_longitude, pla_best_latitude=@pla_best_latitude, " & _
             "pla_best_longitude=@pla_best_longitude " & _
             "WHERE (pla_eigenaar = " & _
                   "@pla_eigenaar) AND (pla_id = @pla_id)"
                command = New SqlCommand(strsql, connection)
                ' pla_id only selects the row; it is not in the SET list.
                command.Parameters.Add("@pla_id", SqlDbType.Int).Value = Trip.pla_id
                command.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = Trip.pla_datum
                command.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = Trip.pla_tijdstip
                command.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = Trip.pla_tijdstip_locatie
                command.Parameters.Add("@pla_extern", SqlDbType.Int).Value = Trip.pla_extern
                command.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = Trip.pla_taxis
                command.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = Trip.pla_ophstraat
                command.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = Trip.pla_ophnummer
                command.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = Trip.pla_ophpostcode
                command.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = Trip.pla_ophstad
                command.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = Trip.pla_besstraat
                command.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = Trip.pla_bestnummer
                command.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = Trip.pla_bestpostcode
                command.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = Trip.pla_beststad
                command.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = Trip.pla_opmerking
                command.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = Trip.pla_rolstoel
                command.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = Trip.pla_combineren
                command.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = Trip.pla_lopers
                command.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = Trip.pla_rollers
                command.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = Trip.pla_km_sqr
                command.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = If(Len(Trip.pla_soortvervoer) > 0, Trip.pla_soortvervoer, "P")
                command.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = Trip.pla_soortwagen
                command.Parameters.Add("@pla_filter", SqlDbType.Text).Value = Trip.pla_filter
                command.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_bedrag
                command.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = Trip.pla_naam_reiziger
                command.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = Trip.pla_telefoon
                command.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = Trip.pla_bellen
                command.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = Trip.pla_voorin
                command.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = Trip.pla_verwijzer
                command.Parameters.Add("@pla_reden", SqlDbType.Int).Value = Trip.pla_reden
                command.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = Trip.pla_machtiging
                command.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = Trip.pla_begeleiding
                command.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = If(Trip.pla_tekst, "")
                command.Parameters.Add("@pla_rc", SqlDbType.Int).Value = Trip.pla_rc
                command.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = Trip.pla_uzovi
                command.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = Trip.pla_vlucht
                command.Parameters.Add("@pla_iata", SqlDbType.Text).Value = Trip.pla_iata
                command.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = Trip.pla_vluchttijd
                command.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = Trip.pla_oph_land
                command.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = Trip.pla_best_land
                command.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = Trip.pla_ophnummertoe
                command.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = Trip.pla_bestnummertoe
                command.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_pasnummer
                command.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = Trip.pla_start_straat
                command.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = Trip.pla_start_stad
                command.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = Trip.pla_eind_straat
                command.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = Trip.pla_eind_stad
                command.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = Trip.pla_txtext_opmerking
                command.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = Trip.pla_txtext_vanaf
                command.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = Trip.pla_txtext_actief
                command.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = Trip.pla_tvtext_verwacht
                command.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = Trip.pla_soap_status
                command.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
                command.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
                command.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
                command.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
                command.Parameters.Add("@pla_eigenaar", SqlDbType.VarChar).Value = "000"

                ' ResultCode is the number of rows matched. If the row lost owner "000" or was
                ' removed after CheckTrip, it is 0 while the message still reads UPDATED.
                ret.ResultCode = command.ExecuteNonQuery()
                ret.ResultMessage = "UPDATED"
                RegisterMaxTripTransaction(999, 92, Trip.pla_extern, 0, 0, 0)
            End If

            Return ret
        Catch ex As Exception
            ' Covers failures in opening the connection, the default lookups, the command and the
            ' transaction registration.
            Dim ret As New GarvolioConfirmation
            ret.ResultCode = -1
            ret.ResultMessage = ex.Message
            Return ret
        Finally
            ' Closes the connection opened before the branches, whichever path returned.
            connection.Close()
        End Try

    End Function

End Class
