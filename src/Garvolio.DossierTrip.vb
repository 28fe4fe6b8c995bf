Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Math


Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region "Insert Trip(Dossier)"
    ''' <summary>
    ''' Stores one trip from a dossier in the Planning table, either as a new row or over an
    ''' existing one, and answers with a GarvolioConfirmation. The caller is checked with CheckUser
    ''' first. CheckTrip, given pla_id and pla_extern_projectnummer, then picks either the
    ''' parameterized INSERT branch or the UPDATE branch, both run on one connection built from
    ''' BuildServiceConnectionString. After the row is written, RegisterMaxTripTransaction is called
    ''' with 91 after an insert or 92 after an update. ResultCode carries the rows affected on
    ''' success, or -1 on rejection or on any exception inside the Try, where ResultMessage holds
    ''' the exception text.
    ''' </summary>
    <WebMethod(Description:="Insert or update trip record from dossier in Taxis Garvolio database")> _
    Public Function InsertGarvolioTripFromDossier(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Trip As GarvolioPlanningDossier) As GarvolioConfirmation
        ' Runs before any connection is opened, so a rejected caller causes no database write
        ' here. CheckUser sits outside the Try, so an exception it throws is not turned into a -1
        ' confirmation and reaches the caller as a fault.
        If CheckUser(Terminal, Logincode, Password) = False Then
            ' The code -1 is shared with the exception path below, so a caller can tell a failed
            ' login from a database error only by ResultMessage.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "USER NOT FOUND"}
        End If

        Dim update As Boolean = False

        ' The result alone picks the branch: True leads to the UPDATE and False to the INSERT, so
        ' exactly one of them runs per call. Like CheckUser, this call is outside the Try, so its
        ' exceptions are not mapped to a confirmation. The INSERT never writes pla_id, so the
        ' pla_id sent for a new trip is only used for this check.
        update = CheckTrip(Trip.pla_id, Trip.pla_extern_projectnummer)

        Dim strInsert As String = ""
        Dim cnn As SqlClient.SqlConnection

        Dim cms, cmu As SqlClient.SqlCommand
        Dim oRecord As New GarvolioConfirmation

        ' Created before the Try so that the Finally block can close it on every path, including
        ' when Open fails. Closing a connection that never opened does not raise an error.
        cnn = New SqlClient.SqlConnection()

        Try
            ' A failure in BuildServiceConnectionString or in Open is caught below and returned as
            ' ResultCode -1 with the exception message.
            cnn.ConnectionString = BuildServiceConnectionString()
            cnn.Open()

            ' Placeholder result; whichever branch runs overwrites both fields once its command
            ' has executed.
            oRecord = New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "NO TRANSACTION"}

            If Not update Then

                ' The column list and the VALUES list are matched by position, so a new column
                ' needs its placeholder at the same place in both lists. Two pairs differ in name:
                ' @pla_extern fills pla_extern_ritnummer, and @pla_extern_projectnummer fills
                ' pla_eigenaar, the column the UPDATE below filters on.
                strInsert = "INSERT INTO Planning (pla_bdr_id ,pla_datum, pla_tijdstip, pla_tijdstip_locatie, pla_extern_ritnummer, " _
                & "pla_taxis, pla_ophstraat, pla_ophnummer, pla_ophpostcode, pla_ophstad, pla_besstraat, pla_bestnummer, pla_bestpostcode, " _
                & "pla_beststad, pla_opmerking, pla_rolstoel, pla_combineren, pla_lopers, pla_rollers, pla_reiziger, pla_wagen, pla_chauffeur, " _
                & "pla_route, pla_van, pla_naar, pla_km_sqr, pla_soortvervoer, pla_soortwagen, pla_soortrit, pla_filter, " _
                & "pla_bedrag, pla_naam_reiziger, pla_status, pla_telefoon," _
                & "pla_bellen, pla_voorin, pla_verwijzer," _
                & "pla_reden, pla_machtiging," _
                & "pla_begeleiding, pla_tekst, pla_rc, pla_tijdstip_toewijzen, pla_tijdstip_bestemmen, pla_tijdstip_vrijmelden, " _
                & "pla_uzovi, pla_vlucht, pla_iata, pla_vluchttijd, pla_oph_land, pla_best_land, " _
                & "pla_ophnummertoe, pla_bestnummertoe, pla_pasnummer, pla_start_straat, " _
                & " pla_start_stad, pla_eind_straat, pla_eind_stad, pla_odo_start, pla_odo_stop, " _
                & "pla_txtext_opmerking, pla_txtext_ontvanger, pla_txtext_vanaf, pla_txtext_actief, pla_tvtext_verwacht, pla_soap_status, " _
                & "pla_oph_latitude, pla_oph_longitude, pla_best_latitude,pla_best_longitude, pla_eigenaar, pla_tarief_bedrijf) " _
                & "VALUES(@pla_bdr_id, @pla_datum, @pla_tijdstip, @pla_tijdstip_locatie, @pla_extern, @pla_taxis, @pla_ophstraat, @pla_ophnummer, @pla_ophpostcode, @pla_ophstad, @pla_besstraat, " _
                & " @pla_bestnummer, @pla_bestpostcode, @pla_beststad, @pla_opmerking, @pla_rolstoel, " _
                & " @pla_combineren, @pla_lopers, @pla_rollers, @pla_reiziger, @pla_wagen, @pla_chauffeur, " _
                & " @pla_route, @pla_van, @pla_naar, @pla_km_sqr, @pla_soortvervoer, @pla_soortwagen, @pla_soortrit, @pla_filter, " _
                & " @pla_bedrag, @pla_naam_reiziger, @pla_status, @pla_telefoon, " _
                & " @pla_bellen, @pla_voorin, @pla_verwijzer, @pla_reden, @pla_machtiging, @pla_begeleiding, @pla_tekst, @pla_rc, @pla_tijdstip_toewijzen, " _
                & " @pla_tijdstip_bestemmen, @pla_tijdstip_vrijmelden, " _
                & " @pla_uzovi, @pla_vlucht, @pla_iata,@pla_vluchttijd, @pla_oph_land, @pla_best_land, @pla_ophnummertoe, @pla_bestnummertoe, @pla_pasnummer, @pla_start_straat, " _
                & " @pla_start_stad, @pla_eind_straat, @pla_eind_stad, @pla_odo_start, @pla_odo_stop, " _
                & " @pla_txtext_opmerking, @pla_txtext_ontvanger, @pla_txtext_vanaf, @pla_txtext_actief, @pla_tvtext_verwacht, @pla_soap_status, " _
                & " @pla_oph_latitude, @pla_oph_longitude, " _
                & " @pla_best_latitude,@pla_best_longitude, @pla_extern_projectnummer, @pla_tarief_bedrijf)"

                ' Each placeholder in strInsert needs exactly one parameter of the same name.
                ' SqlClient binds by name, so the Add calls below do not have to follow the column
                ' order.
                cms = New SqlClient.SqlCommand(strInsert, cnn)

                ' pla_bdr_id is stored here and also feeds CheckDefaultCustomer and
                ' CheckDefaultTariff below; the UPDATE never changes it.
                cms.Parameters.Add("@pla_bdr_id", SqlDbType.Int).Value = Trip.pla_bdr_id
                cms.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = Trip.pla_datum
                cms.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = Trip.pla_tijdstip
                cms.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = Trip.pla_tijdstip_locatie
                cms.Parameters.Add("@pla_extern", SqlDbType.Int).Value = Trip.pla_extern
                cms.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = Trip.pla_taxis
                cms.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = Trip.pla_ophstraat
                cms.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = Trip.pla_ophnummer
                cms.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = Trip.pla_ophpostcode
                cms.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = Trip.pla_ophstad
                cms.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = Trip.pla_besstraat
                cms.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = Trip.pla_bestnummer
                cms.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = Trip.pla_bestpostcode
                cms.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = Trip.pla_beststad
                cms.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = Trip.pla_opmerking
                cms.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = Trip.pla_rolstoel
                cms.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = Trip.pla_combineren
                cms.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = Trip.pla_lopers
                cms.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = Trip.pla_rollers
                ' A positive pla_reiziger is stored as sent; zero or a negative value is replaced
                ' by whatever CheckDefaultCustomer returns for pla_bdr_id. For example,
                ' pla_reiziger 0 with pla_bdr_id 12 stores the result of CheckDefaultCustomer(12).
                If Trip.pla_reiziger > 0 Then
                    cms.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = Trip.pla_reiziger
                Else
                    cms.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = CheckDefaultCustomer(Trip.pla_bdr_id)
                End If
                cms.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = Trip.pla_wagen
                cms.Parameters.Add("@pla_chauffeur", SqlDbType.Int).Value = Trip.pla_chauffeur
                cms.Parameters.Add("@pla_route", SqlDbType.Int).Value = Trip.pla_route
                cms.Parameters.Add("@pla_van", SqlDbType.Int).Value = Trip.pla_van
                cms.Parameters.Add("@pla_naar", SqlDbType.Int).Value = Trip.pla_naar
                cms.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = Trip.pla_km_sqr

                ' Len returns 0 for Nothing as well as for an empty string, so both cases store
                ' "P"; any other value is kept as sent.
                If Len(Trip.pla_soortvervoer) > 0 Then
                    cms.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = Trip.pla_soortvervoer
                Else
                    cms.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = "P"
                End If

                cms.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = Trip.pla_soortwagen
                cms.Parameters.Add("@pla_soortrit", SqlDbType.Text).Value = Trip.pla_soortrit
                cms.Parameters.Add("@pla_filter", SqlDbType.Text).Value = Trip.pla_filter
                cms.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_bedrag
                cms.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = Trip.pla_naam_reiziger
                cms.Parameters.Add("@pla_status", SqlDbType.Text).Value = Trip.pla_status
                cms.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = Trip.pla_telefoon
                cms.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = Trip.pla_bellen
                cms.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = Trip.pla_voorin
                cms.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = Trip.pla_verwijzer
                cms.Parameters.Add("@pla_reden", SqlDbType.Int).Value = Trip.pla_reden
                cms.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = Trip.pla_machtiging
                cms.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = Trip.pla_begeleiding
                ' The two-operand If replaces a Nothing pla_tekst with an empty string, so the
                ' column receives "" instead. The UPDATE does the same.
                cms.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = If(Trip.pla_tekst, "")
                cms.Parameters.Add("@pla_rc", SqlDbType.Int).Value = Trip.pla_rc
                cms.Parameters.Add("@pla_tijdstip_toewijzen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_toewijzen
                cms.Parameters.Add("@pla_tijdstip_bestemmen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_bestemmen
                cms.Parameters.Add("@pla_tijdstip_vrijmelden", SqlDbType.DateTime).Value = Trip.pla_tijdstip_vrijmelden
                cms.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = Trip.pla_uzovi
                cms.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = Trip.pla_vlucht
                cms.Parameters.Add("@pla_iata", SqlDbType.Text).Value = Trip.pla_iata
                cms.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = Trip.pla_vluchttijd
                cms.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = Trip.pla_oph_land
                cms.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = Trip.pla_best_land
                cms.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = Trip.pla_ophnummertoe
                cms.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = Trip.pla_bestnummertoe
                cms.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_pasnummer
                cms.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = Trip.pla_start_straat
                cms.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = Trip.pla_start_stad
                cms.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = Trip.pla_eind_straat
                cms.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = Trip.pla_eind_stad
                cms.Parameters.Add("@pla_odo_start", SqlDbType.Decimal).Value = Trip.pla_odo_start
                cms.Parameters.Add("@pla_odo_stop", SqlDbType.Decimal).Value = Trip.pla_odo_stop
                cms.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = Trip.pla_txtext_opmerking
                cms.Parameters.Add("@pla_txtext_ontvanger", SqlDbType.Text).Value = Trip.pla_txtext_ontvanger
                cms.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = Trip.pla_txtext_vanaf
                cms.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = Trip.pla_txtext_actief
                cms.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = Trip.pla_tvtext_verwacht
                cms.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = Trip.pla_soap_status
                cms.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
                cms.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
                cms.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
                cms.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
                cms.Parameters.Add("@pla_extern_projectnummer", SqlDbType.Text).Value = Trip.pla_extern_projectnummer
                ' The tariff is not taken from Trip; it is always the value CheckDefaultTariff
                ' returns for pla_bdr_id. The UPDATE never sets this column, so it keeps the value
                ' written at insert time.
                cms.Parameters.Add("@pla_tarief_bedrijf", SqlDbType.Int).Value = CheckDefaultTariff(Trip.pla_bdr_id)

                ' ExecuteNonQuery returns the number of rows affected, so a successful single-row
                ' insert normally yields ResultCode 1.
                oRecord.ResultCode = cms.ExecuteNonQuery()
                oRecord.ResultMessage = "INSERTED"
                ' Runs only after ExecuteNonQuery has returned, with 91 here against 92 after an
                ' update, and passes on pla_extern. If it throws, the Catch returns -1 even though
                ' the Planning row is already written, because no transaction wraps the two steps.
                RegisterMaxTripTransaction(999, 91, Trip.pla_extern, 0, 0, 0)
            End If

            If update Then
                ' Only the columns in this SET list are overwritten. pla_bdr_id, pla_reiziger,
                ' pla_wagen, pla_chauffeur, pla_route, pla_van, pla_naar, pla_soortrit,
                ' pla_status, pla_tijdstip_toewijzen, pla_tijdstip_bestemmen,
                ' pla_tijdstip_vrijmelden, pla_odo_start, pla_odo_stop and pla_tarief_bedrijf keep
                ' their stored values. The WHERE clause needs both pla_id and pla_eigenaar to
                ' match, so a row changes only under the project number it was inserted with.
                strInsert = "UPDATE Planning set pla_datum=@pla_datum, pla_tijdstip=@pla_tijdstip, pla_tijdstip_locatie=@pla_tijdstip_locatie, pla_extern_ritnummer=@pla_extern," _
                & " pla_ophstraat=@pla_ophstraat, pla_ophnummer=@pla_ophnummer, pla_ophpostcode=@pla_ophpostcode, pla_ophstad=@pla_ophstad, pla_besstraat=@pla_besstraat," _
                & " pla_bestnummer=@pla_bestnummer, pla_bestpostcode=@pla_bestpostcode, pla_beststad=@pla_beststad, pla_opmerking=@pla_opmerking, pla_rolstoel=@pla_rolstoel," _
                & " pla_combineren=@pla_combineren, pla_lopers=@pla_lopers, pla_rollers=@pla_rollers, pla_km_sqr=@pla_km_sqr,pla_soortvervoer=@pla_soortvervoer, pla_soortwagen=@pla_soortwagen," _
                & " pla_filter=@pla_filter, pla_bedrag=@pla_bedrag, pla_naam_reiziger=@pla_naam_reiziger, pla_telefoon=@pla_telefoon, pla_bellen=@pla_bellen, pla_voorin=@pla_voorin," _
                & " pla_verwijzer=@pla_verwijzer, pla_reden=@pla_reden, pla_machtiging=@pla_machtiging, pla_begeleiding=@pla_begeleiding," _
                & " pla_tekst=@pla_tekst, pla_rc=@pla_rc, pla_uzovi=@pla_uzovi, pla_vlucht=@pla_vlucht, pla_iata=@pla_iata,  pla_vluchttijd=@pla_vluchttijd," _
                & " pla_oph_land=@pla_oph_land, pla_best_land=@pla_best_land, pla_ophnummertoe=@pla_ophnummertoe,  pla_bestnummertoe=@pla_bestnummertoe, pla_pasnummer=@pla_pasnummer," _
                & " pla_start_straat=@pla_start_straat, pla_start_stad=@pla_start_stad, pla_eind_straat=@pla_eind_straat, pla_eind_stad=@pla_eind_stad, pla_taxis=@pla_taxis, " _
                & " pla_txtext_opmerking=@pla_txtext_opmerking, pla_txtext_ontvanger=@pla_txtext_ontvanger, pla_txtext_vanaf=@pla_txtext_vanaf, pla_txtext_actief=@pla_txtext_actief," _
                & " pla_tvtext_verwacht=@pla_tvtext_verwacht, pla_soap_status=@pla_soap_status," _
                & " pla_oph_latitude=@pla_oph_latitude, pla_oph_longitude=@pla_oph_longitude, pla_best_latitude=@pla_best_latitude," _
                & " pla_best_longitude=@pla_best_longitude" _
                & " WHERE (pla_eigenaar = @pla_extern_projectnummer) AND (pla_id = @pla_id)"

                ' Uses the same open connection as the INSERT branch would have, but only one of
                ' the two branches runs per call.
                cmu = New SqlClient.SqlCommand(strInsert, cnn)

                ' @pla_id appears only in the WHERE clause, so it selects the row and is never
                ' written.
                cmu.Parameters.Add("@pla_id", SqlDbType.Int).Value = Trip.pla_id
                cmu.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = Trip.pla_datum
                cmu.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = Trip.pla_tijdstip
                cmu.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = Trip.pla_tijdstip_locatie
                cmu.Parameters.Add("@pla_extern", SqlDbType.Int).Value = Trip.pla_extern
                cmu.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = Trip.pla_taxis
                cmu.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = Trip.pla_ophstraat
                cmu.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = Trip.pla_ophnummer
                cmu.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = Trip.pla_ophpostcode
                cmu.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = Trip.pla_ophstad
                cmu.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = Trip.pla_besstraat
                cmu.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = Trip.pla_bestnummer
                cmu.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = Trip.pla_bestpostcode
                cmu.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = Trip.pla_beststad
                cmu.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = Trip.pla_opmerking
                cmu.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = Trip.pla_rolstoel
                cmu.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = Trip.pla_combineren
                cmu.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = Trip.pla_lopers
                cmu.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = Trip.pla_rollers
                cmu.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = Trip.pla_km_sqr
                ' Unlike the INSERT, there is no "P" fallback here, so an empty pla_soortvervoer
                ' overwrites the stored value with an empty string.
                cmu.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = Trip.pla_soortvervoer
                cmu.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = Trip.pla_soortwagen
                cmu.Parameters.Add("@pla_filter", SqlDbType.Text).Value = Trip.pla_filter
                cmu.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_bedrag
                cmu.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = Trip.pla_naam_reiziger
                cmu.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = Trip.pla_telefoon
                cmu.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = Trip.pla_bellen
                cmu.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = Trip.pla_voorin
                cmu.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = Trip.pla_verwijzer
                cmu.Parameters.Add("@pla_reden", SqlDbType.Int).Value = Trip.pla_reden
                cmu.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = Trip.pla_machtiging
                cmu.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = Trip.pla_begeleiding
                ' The same Nothing-to-empty-string replacement as in the INSERT.
                cmu.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = If(Trip.pla_tekst, "")
                cmu.Parameters.Add("@pla_rc", SqlDbType.Int).Value = Trip.pla_rc
                cmu.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = Trip.pla_uzovi
                cmu.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = Trip.pla_vlucht
                cmu.Parameters.Add("@pla_iata", SqlDbType.Text).Value = Trip.pla_iata
                cmu.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = Trip.pla_vluchttijd
                cmu.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = Trip.pla_oph_land
                cmu.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = Trip.pla_best_land
                cmu.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = Trip.pla_ophnummertoe
                cmu.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = Trip.pla_bestnummertoe
                cmu.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_pasnummer
                cmu.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = Trip.pla_start_straat
                cmu.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = Trip.pla_start_stad
                cmu.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = Trip.pla_eind_straat
                cmu.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = Trip.pla_eind_stad
                cmu.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = Trip.pla_txtext_opmerking
                cmu.Parameters.Add("@pla_txtext_ontvanger", SqlDbType.Text).Value = Trip.pla_txtext_ontvanger
                cmu.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = Trip.pla_txtext_vanaf
                cmu.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = Trip.pla_txtext_actief
                cmu.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = Trip.pla_tvtext_verwacht
                cmu.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = Trip.pla_soap_status
                cmu.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
                cmu.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
                cmu.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
                cmu.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
                ' VarChar rather than Text because this value is compared with = in the WHERE
                ' clause, and SQL Server does not allow the text type in equality comparisons.
                cmu.Parameters.Add("@pla_extern_projectnummer", SqlDbType.VarChar).Value = Trip.pla_extern_projectnummer
                ' Rows affected: 1 when a row matches both pla_id and pla_eigenaar, 0 when none
                ' does. With 0 the message still reads "UPDATED", so callers must check ResultCode
                ' to know whether anything changed.
                oRecord.ResultCode = cmu.ExecuteNonQuery()
                oRecord.ResultMessage = "UPDATED"
                ' Called after the update even when it matched no row. An exception here also
                ' yields -1 after the row has already been changed.
                RegisterMaxTripTransaction(999, 92, Trip.pla_extern, 0, 0, 0)
            End If

            ' Returning from inside the Try still runs the Finally block, so the connection is
            ' closed before the caller receives the result.
            Return oRecord

        Catch ex As Exception
            ' Any exception from opening the connection, filling parameters, executing either
            ' command or registering the transaction ends here. Its message becomes ResultMessage
            ' and ResultCode is -1.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        Finally
            ' Runs on every exit from the Try, so the connection is released whether a branch
            ' succeeded or the Catch returned.
            cnn.Close()
        End Try


    End Function

#End Region

End Class
