' Provides a SOAP web method that creates or updates a single trip row in the Planning table for a
' named owner. The caller's credentials and the owner are checked first. CheckTripOwner, applied
' to the trip's external number, then chooses between a parameterised INSERT and an UPDATE keyed
' on owner and pla_id. Each branch copies the GarvolioPlanning fields onto named SQL parameters,
' runs the command on a connection opened for this call, and records the action through
' RegisterMaxTripTransaction. The caller gets a GarvolioConfirmation whose ResultCode is the
' affected row count, or -1 with a message on failure.
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Entry point for clients. Terminal, Logincode and Password authenticate the caller, Owner
    ''' becomes the pla_eigenaar value, and Trip carries the column values. The two early returns
    ''' and the Catch all report failure as ResultCode -1, so callers must read ResultMessage to
    ''' tell the causes apart.
    ''' </summary>
    <WebMethod(Description:="Insert or update owned trip record in Taxis Garvolio database")> _
    Public Function InsertGarvolioOwnedTrip(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Owner As String, ByVal Trip As GarvolioPlanning) As GarvolioConfirmation
        ' Authentication comes before any database work on the trip, so an unknown user never
        ' reaches the Planning table; the message is fixed text rather than detail from CheckUser.
        If Not CheckUser(Terminal, Logincode, Password) Then
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "USER NOT FOUND"}
        End If

        ' Owner is validated separately from the user, so a valid login alone is not enough to
        ' write rows under an arbitrary owner name.
        If Not CheckOwner(Owner) Then
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "OWNER NOT FOUND"}
        End If

        Dim trip_exists As Boolean = False
        ' The insert-or-update decision rests only on CheckTripOwner with the external trip number
        ' and the owner. This call sits outside the Try, so if Trip is Nothing the
        ' NullReferenceException from Trip.pla_extern propagates to the SOAP layer instead of
        ' becoming a -1 confirmation.
        trip_exists = CheckTripOwner(Trip.pla_extern, Owner)
        Dim cmdString As String = ""

        ' The connection is created outside the Try so that the Finally block can reach it and
        ' close it on every exit path, including the Return inside the Try.
        Dim sqlc As New SqlConnection

        Try
            ' Building the connection string and opening it happen inside the Try, so a
            ' configuration or connection failure comes back as ResultCode -1 carrying the
            ' exception message.
            sqlc.ConnectionString = BuildServiceConnectionString()
            sqlc.Open()
            ' This preset value is returned only if neither branch below runs. Each branch
            ' overwrites both fields after its command has executed.
            Dim trip_result As New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "NO TRANSACTION"}

            If trip_exists = False Then
                ' Placeholder @pla_extern feeds column pla_extern_ritnummer. Every other
                ' placeholder matches its column name, and pla_eigenaar and pla_tarief_bedrijf
                ' come from the method rather than straight from Trip.
                cmdString = "INSERT INTO Planning (pla_bdr_id ,pla_datum, pla_tijdstip, pla_tijdstip_locatie, pla_extern_ritnummer, pla_taxis, " & _
                    "pla_ophstraat, pla_ophnummer, pla_ophpostcode, pla_ophstad, pla_besstraat, pla_bestnummer, pla_bestpostcode, pla_beststad, " & _
                    "pla_opmerking, pla_rolstoel, pla_combineren, pla_lopers, pla_rollers, pla_reiziger, pla_wagen, pla_chauffeur, pla_route, " & _
                    "pla_van, pla_naar, pla_km_sqr, pla_soortvervoer, pla_soortwagen, pla_soortrit, pla_filter, pla_bedrag, pla_naam_reiziger, " & _
                    "pla_status, pla_telefoon,pla_bellen, pla_voorin, pla_verwijzer,pla_reden, pla_machtiging,pla_begeleiding, pla_tekst, pla_rc, " & _
                    "pla_tijdstip_toewijzen, pla_tijdstip_bestemmen, pla_tijdstip_vrijmelden, pla_uzovi, pla_vlucht, pla_iata, pla_vluchttijd, " & _
                    "pla_oph_land, pla_best_land, pla_ophnummertoe, pla_bestnummertoe, pla_pasnummer, pla_start_straat,  pla_start_stad, " & _
                    "pla_eind_straat, pla_eind_stad, pla_odo_start, pla_odo_stop, pla_txtext_opmerking, pla_txtext_ontvanger, pla_txtext_vanaf, " & _
                    "pla_txtext_actief, pla_tvtext_verwacht, pla_soap_status, pla_oph_latitude, pla_oph_longitude, pla_best_latitude,pla_best_longitude, " & _
                    "pla_eigenaar, pla_tarief_bedrijf) VALUES(@pla_bdr_id, @pla_datum, @pla_tijdstip, @pla_tijdstip_locatie, @pla_extern, @pla_taxis, " & _
                    "@pla_ophstraat, @pla_ophnummer, @pla_ophpostcode, @pla_ophstad, @pla_besstraat,  @pla_bestnummer, @pla_bestpostcode, @pla_beststad, " & _
                    "@pla_opmerking, @pla_rolstoel,  @pla_combineren, @pla_lopers, @pla_rollers, @pla_reiziger, @pla_wagen, @pla_chauffeur,  @pla_route, " & _
                    "@pla_van, @pla_naar, @pla_km_sqr, @pla_soortvervoer, @pla_soortwagen, @pla_soortrit, @pla_filter,  @pla_bedrag, @pla_naam_reiziger, " & _
                    "@pla_status, @pla_telefoon,  @pla_bellen, @pla_voorin, @pla_verwijzer, @pla_reden, @pla_machtiging, @pla_begeleiding, @pla_tekst, " & _
                    "@pla_rc, @pla_tijdstip_toewijzen,  @pla_tijdstip_bestemmen, @pla_tijdstip_vrijmelden,  @pla_uzovi, @pla_vlucht, @pla_iata," & _
                    "@pla_vluchttijd, @pla_oph_land, @pla_best_land, @pla_ophnummertoe, @pla_bestnummertoe, @pla_pasnummer, @pla_start_straat,  @pla_start_stad, " & _
                    "@pla_eind_straat, @pla_eind_stad, @pla_odo_start, @pla_odo_stop,  @pla_txtext_opmerking, @pla_txtext_ontvanger, @pla_txtext_vanaf, @pla_txtext_actief, " & _
                    "@pla_tvtext_verwacht, @pla_soap_status,  @pla_oph_latitude, @pla_oph_longitude,  @pla_best_latitude,@pla_best_longitude, @pla_eigenaar, @pla_tarief_bedrijf)"

                ' SqlClient binds parameters by name, so the order of the Add calls below does not
                ' have to follow the column list. Each name must, however, match a placeholder in
                ' cmdString exactly.
                Dim cmd As SqlCommand = New SqlCommand(cmdString, sqlc)

                ' Parameter types are fixed here instead of being inferred, so each Trip property
                ' must convert to its declared SqlDbType: Int, DateTime, Decimal or Text. A value
                ' that cannot convert fails at ExecuteNonQuery and is reported through the Catch.
                cmd.Parameters.Add("@pla_bdr_id", SqlDbType.Int).Value = Trip.pla_bdr_id
                cmd.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = Trip.pla_datum
                cmd.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = Trip.pla_tijdstip
                cmd.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = Trip.pla_tijdstip_locatie
                cmd.Parameters.Add("@pla_extern", SqlDbType.Int).Value = Trip.pla_extern
                cmd.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = Trip.pla_taxis
                cmd.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = Trip.pla_ophstraat
                cmd.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = Trip.pla_ophnummer
                cmd.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = Trip.pla_ophpostcode
                cmd.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = Trip.pla_ophstad
                cmd.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = Trip.pla_besstraat
                cmd.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = Trip.pla_bestnummer
                cmd.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = Trip.pla_bestpostcode
                cmd.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = Trip.pla_beststad
                cmd.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = Trip.pla_opmerking
                cmd.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = Trip.pla_rolstoel
                cmd.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = Trip.pla_combineren
                cmd.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = Trip.pla_lopers
                cmd.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = Trip.pla_rollers
                ' A traveller id of zero or less is treated as "not supplied". For example,
                ' pla_reiziger = 0 with pla_bdr_id = 5 stores whatever CheckDefaultCustomer(5)
                ' returns.
                If Trip.pla_reiziger > 0 Then
                    cmd.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = Trip.pla_reiziger
                Else
                    cmd.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = CheckDefaultCustomer(Trip.pla_bdr_id)
                End If

                cmd.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = Trip.pla_wagen
                cmd.Parameters.Add("@pla_chauffeur", SqlDbType.Int).Value = Trip.pla_chauffeur
                cmd.Parameters.Add("@pla_route", SqlDbType.Int).Value = Trip.pla_route
                cmd.Parameters.Add("@pla_van", SqlDbType.Int).Value = Trip.pla_van
                cmd.Parameters.Add("@pla_naar", SqlDbType.Int).Value = Trip.pla_naar
                cmd.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = Trip.pla_km_sqr
                ' Len returns 0 for both an empty string and Nothing, so in either case the
                ' transport kind is stored as "P". This default exists only on insert; the update
                ' branch writes the value as given.
                If Len(Trip.pla_soortvervoer) > 0 Then
                    cmd.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = Trip.pla_soortvervoer
                Else
                    cmd.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = "P"
                End If
                cmd.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = Trip.pla_soortwagen
                cmd.Parameters.Add("@pla_soortrit", SqlDbType.Text).Value = Trip.pla_soortrit
                cmd.Parameters.Add("@pla_filter", SqlDbType.Text).Value = Trip.pla_filter
                cmd.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_bedrag
                cmd.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = Trip.pla_naam_reiziger
                cmd.Parameters.Add("@pla_status", SqlDbType.Text).Value = Trip.pla_status
                cmd.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = Trip.pla_telefoon
                cmd.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = Trip.pla_bellen
                cmd.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = Trip.pla_voorin
                cmd.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = Trip.pla_verwijzer
                cmd.Parameters.Add("@pla_reden", SqlDbType.Int).Value = Trip.pla_reden
                cmd.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = Trip.pla_machtiging
                cmd.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = Trip.pla_begeleiding
                ' If() turns a Nothing pla_tekst into an empty string, so the column receives ""
                ' rather than a null parameter value. The update branch applies the same rule.
                cmd.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = If(Trip.pla_tekst, "")
                cmd.Parameters.Add("@pla_rc", SqlDbType.Int).Value = Trip.pla_rc
                cmd.Parameters.Add("@pla_tijdstip_toewijzen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_toewijzen
                cmd.Parameters.Add("@pla_tijdstip_bestemmen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_bestemmen
                cmd.Parameters.Add("@pla_tijdstip_vrijmelden", SqlDbType.DateTime).Value = Trip.pla_tijdstip_vrijmelden
                cmd.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = Trip.pla_uzovi
                cmd.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = Trip.pla_vlucht
                cmd.Parameters.Add("@pla_iata", SqlDbType.Text).Value = Trip.pla_iata
                cmd.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = Trip.pla_vluchttijd
                cmd.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = Trip.pla_oph_land
                cmd.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = Trip.pla_best_land
                cmd.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = Trip.pla_ophnummertoe
                cmd.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = Trip.pla_bestnummertoe
                cmd.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_pasnummer
                cmd.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = Trip.pla_start_straat
                cmd.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = Trip.pla_start_stad
                cmd.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = Trip.pla_eind_straat
                cmd.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = Trip.pla_eind_stad
                cmd.Parameters.Add("@pla_odo_start", SqlDbType.Decimal).Value = Trip.pla_odo_start
                cmd.Parameters.Add("@pla_odo_stop", SqlDbType.Decimal).Value = Trip.pla_odo_stop
                cmd.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = Trip.pla_txtext_opmerking
                cmd.Parameters.Add("@pla_txtext_ontvanger", SqlDbType.Text).Value = Trip.pla_txtext_ontvanger
                cmd.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = Trip.pla_txtext_vanaf
                cmd.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = Trip.pla_txtext_actief
                cmd.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = Trip.pla_tvtext_verwacht
                cmd.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = Trip.pla_soap_status
                cmd.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
                cmd.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
                cmd.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
                cmd.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
                ' The owner stored on a new row is the validated Owner argument, not a value from
                ' Trip, so a caller cannot insert under a different owner than the one CheckOwner
                ' accepted.
                cmd.Parameters.Add("@pla_eigenaar", SqlDbType.Text).Value = Owner.ToString
                ' The company tariff is never taken from the caller. It is always looked up from
                ' pla_bdr_id when the row is inserted, and the update branch leaves it untouched.
                cmd.Parameters.Add("@pla_tarief_bedrijf", SqlDbType.Int).Value = CheckDefaultTariff(Trip.pla_bdr_id)
                ' ExecuteNonQuery returns the number of rows affected, so a successful single-row
                ' INSERT yields ResultCode 1.
                trip_result.ResultCode = cmd.ExecuteNonQuery
                trip_result.ResultMessage = "INSERTED"
                ' Registration runs only after the row is written. If it throws, the Catch reports
                ' -1 even though the INSERT has already taken effect. The second argument is 91
                ' here and 92 on the update path.
                RegisterMaxTripTransaction(999, 91, Trip.pla_extern, 0, 0, 0)
            End If

            ' Checked as a separate If rather than an Else. Because trip_exists is a Boolean that
            ' nothing changes after it is set, exactly one of the two branches runs.
            If trip_exists = True Then
                ' The row is matched by pla_id and owner, not by the external number used for the
                ' existence check. Columns absent from the SET list, such as pla_bdr_id,
                ' pla_reiziger, pla_status, pla_soortrit and the odometer and assignment times,
                ' keep their stored values. pla_extern_ritnummer is rewritten from the request.
                cmdString = "UPDATE Planning set pla_datum=@pla_datum, pla_tijdstip=@pla_tijdstip, pla_tijdstip_locatie=@pla_tijdstip_locatie, " & _
                    "pla_extern_ritnummer=@pla_extern, pla_ophstraat=@pla_ophstraat, pla_ophnummer=@pla_ophnummer, pla_ophpostcode=@pla_ophpostcode, " & _
                    "pla_ophstad=@pla_ophstad, pla_besstraat=@pla_besstraat, pla_bestnummer=@pla_bestnummer, pla_bestpostcode=@pla_bestpostcode, " & _
                    "pla_beststad=@pla_beststad, pla_opmerking=@pla_opmerking, pla_rolstoel=@pla_rolstoel, pla_combineren=@pla_combineren, " & _
                    "pla_lopers=@pla_lopers, pla_rollers=@pla_rollers, pla_km_sqr=@pla_km_sqr,pla_soortvervoer=@pla_soortvervoer, " & _
                    "pla_soortwagen=@pla_soortwagen, pla_filter=@pla_filter, pla_bedrag=@pla_bedrag, pla_naam_reiziger=@pla_naam_reiziger, " & _
                    "pla_telefoon=@pla_telefoon, pla_bellen=@pla_bellen, pla_voorin=@pla_voorin, pla_verwijzer=@pla_verwijzer, pla_reden=@pla_reden, pla_machtiging=@pla_machtiging, " & _
                    "pla_begeleiding=@pla_begeleiding, pla_tekst=@pla_tekst, pla_rc=@pla_rc, pla_uzovi=@pla_uzovi, pla_vlucht=@pla_vlucht, pla_iata=@pla_iata, " & _
                    " pla_vluchttijd=@pla_vluchttijd, pla_oph_land=@pla_oph_land, pla_best_land=@pla_best_land, pla_ophnummertoe=@pla_ophnummertoe, " & _
                    " pla_bestnummertoe=@pla_bestnummertoe, pla_pasnummer=@pla_pasnummer, pla_start_straat=@pla_start_straat, pla_start_stad=@pla_start_stad, pla_eind_straat=@pla_eind_straat, pla_eind_stad=@pla_eind_stad, " & _
                    " pla_txtext_opmerking=@pla_txtext_opmerking, pla_txtext_vanaf=@pla_txtext_vanaf, pla_txtext_actief=@pla_txtext_actief, pla_tvtext_verwacht=@pla_tvtext_verwacht, " & _
                    "pla_soap_status=@pla_soap_status, pla_oph_latitude=@pla_oph_latitude, pla_oph_longitude=@pla_oph_longitude, pla_best_latitude=@pla_best_latitude, pla_best_longitude=@pla_best_longitude WHERE (pla_eigenaar = @pla_eigenaar) AND (pla_id = @pla_id)"

                ' Builds a fresh command for the UPDATE on the same open connection. No defaults
                ' are applied in this branch apart from the empty-string rule for pla_tekst.
                Dim cmd As SqlCommand = New SqlCommand(cmdString, sqlc)

                cmd.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = Trip.pla_datum
                cmd.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = Trip.pla_tijdstip
                cmd.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = Trip.pla_tijdstip_locatie
                cmd.Parameters.Add("@pla_extern", SqlDbType.Int).Value = Trip.pla_extern
                cmd.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = Trip.pla_taxis
                cmd.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = Trip.pla_ophstraat
                cmd.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = Trip.pla_ophnummer
                cmd.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = Trip.pla_ophpostcode
                cmd.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = Trip.pla_ophstad
                cmd.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = Trip.pla_besstraat
                cmd.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = Trip.pla_bestnummer
                cmd.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = Trip.pla_bestpostcode
                cmd.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = Trip.pla_beststad
                cmd.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = Trip.pla_opmerking
                cmd.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = Trip.pla_rolstoel
                cmd.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = Trip.pla_combineren
                cmd.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = Trip.pla_lopers
                cmd.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = Trip.pla_rollers
                cmd.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = Trip.pla_km_sqr
                ' Unlike the insert branch, an empty or Nothing transport kind is written as
                ' given, with no "P" default.
                cmd.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = Trip.pla_soortvervoer
                cmd.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = Trip.pla_soortwagen
                cmd.Parameters.Add("@pla_filter", SqlDbType.Text).Value = Trip.pla_filter
                cmd.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_bedrag
                cmd.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = Trip.pla_naam_reiziger
                cmd.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = Trip.pla_telefoon
                cmd.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = Trip.pla_bellen
                cmd.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = Trip.pla_voorin
                cmd.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = Trip.pla_verwijzer
                cmd.Parameters.Add("@pla_reden", SqlDbType.Int).Value = Trip.pla_reden
                cmd.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = Trip.pla_machtiging
                cmd.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = Trip.pla_begeleiding
                cmd.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = If(Trip.pla_tekst, "")
                cmd.Parameters.Add("@pla_rc", SqlDbType.Int).Value = Trip.pla_rc
                cmd.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = Trip.pla_uzovi
                cmd.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = Trip.pla_vlucht
                cmd.Parameters.Add("@pla_iata", SqlDbType.Text).Value = Trip.pla_iata
                cmd.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = Trip.pla_vluchttijd
                cmd.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = Trip.pla_oph_land
                cmd.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = Trip.pla_best_land
                cmd.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = Trip.pla_ophnummertoe
                cmd.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = Trip.pla_bestnummertoe
                cmd.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_pasnummer
                cmd.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = Trip.pla_start_straat
                cmd.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = Trip.pla_start_stad
                cmd.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = Trip.pla_eind_straat
                cmd.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = Trip.pla_eind_stad
                cmd.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = Trip.pla_txtext_opmerking
                cmd.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = Trip.pla_txtext_vanaf
                cmd.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = Trip.pla_txtext_actief
                cmd.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = Trip.pla_tvtext_verwacht
                cmd.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = Trip.pla_soap_status
                cmd.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
                cmd.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
                cmd.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
                cmd.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
                ' Binds the validated owner for the WHERE clause. Together with @pla_id, it
                ' confines the UPDATE to a row already stored under this owner.
                cmd.Parameters.Add("@pla_eigenaar", SqlDbType.VarChar).Value = Owner.ToString
                ' pla_id must be the database key of the existing row. With a value that matches
                ' no row under this owner, nothing changes and ResultCode becomes 0.
                cmd.Parameters.Add("@pla_id", SqlDbType.Int).Value = Trip.pla_id
                ' The row count is the only signal of whether a row actually changed: 1 for a
                ' match and 0 for none. The message below reads "UPDATED" in both cases.
                trip_result.ResultCode = cmd.ExecuteNonQuery
                trip_result.ResultMessage = "UPDATED"
                ' As on insert, registration follows the write, so a failure here reports -1 after
                ' the UPDATE has already been applied.
                RegisterMaxTripTransaction(999, 92, Trip.pla_extern, 0, 0, 0)
            End If

            ' The Finally block still runs after this Return, so the connection is closed before
            ' the confirmation leaves the method.
            Return trip_result

        Catch ex As Exception
            ' Any exception inside the Try, from opening the connection, converting parameters,
            ' running the SQL or registering the transaction, is turned into ResultCode -1 with
            ' the exception text as the message.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        Finally
            ' Runs on success, on caught failure and after either Return. Closing a connection
            ' that never opened does not throw, so a failed Open is also covered.
            sqlc.Close()
        End Try

    End Function

End Class
