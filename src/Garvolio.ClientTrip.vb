' Takes one trip record from a network client over SOAP and inserts, updates or deletes it in the
' Planning table of the database that the caller's key selects. The single web method does this in
' order: it writes an event log entry, opens a connection, picks one SQL statement by the trip's
' action code, binds every trip field as a parameter, and runs the statement. Rows written here
' are found again by two values: the client's pla_id, stored in pla_taxis, and the caller's key,
' stored in pla_temp. Any exception raised after logging comes back as a confirmation with
' ResultCode -1 and the exception message.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Applies one trip from a network client to the planning database chosen by GarvolioKey.
    ''' ResultActioncode 1 inserts, 2 updates and 3 deletes. ResultCode returns the number of rows
    ''' affected, or -1 when the call fails or the action code is not 1 to 3.
    ''' </summary>
    <WebMethod(Description:="Insert or update trip record from Taxis Garvolio network client")> _
    Public Function InsertUpdateGarvolioTripFromClient(ByVal GarvolioKey As String, ByVal Trip As GarvolioTripExtended) As GarvolioConfirmation

        ' LogSource and LogName hold the same text, so on first use the source is registered in a
        ' log of that same name. CreateEventSource creates that log if the machine lacks it. Only
        ' the three event log calls below use these two values.
        Dim LogSource As String = "Taxis Garvolio Soap Server"
        Dim LogName As String = "Taxis Garvolio Soap Server"

        ' The key is written as *** so it never reaches the event log. This block runs before the
        ' Try. An exception here, for example when Trip is Nothing, reaches the client as a SOAP
        ' fault, not as a GarvolioConfirmation.
        Dim LogMessage As String = "InsertUpdateGarvolioTripFromClient " + vbCrLf + vbLf + "GarvolioTaxisnetKey: " + "***" + vbCrLf + "Trip ID: " + Trip.pla_id
        ' SourceExists and CreateEventSource work on the machine's event log registration and
        ' usually need elevated rights, so under a restricted account these calls can throw before
        ' any database work starts. The check runs on every call, but the source is created only
        ' the first time on a machine.
        If Not EventLog.SourceExists(LogSource) Then
            EventLog.CreateEventSource(LogSource, LogName)
        End If
        ' One Information entry is written per call, before the action code or the database is
        ' touched. Calls with an invalid action code, and calls that later fail in the Try,
        ' therefore still leave an entry. Every entry carries the same fixed event id.
        EventLog.WriteEntry(LogSource, LogMessage, EventLogEntryType.Information, 234)

        ' Query stays empty when ResultActioncode is outside 1 to 3. No execute branch below runs
        ' in that case, so the empty command text is never sent to the server.
        Dim Query As String = ""

        ' The connection is created outside the Try so that the Finally block can reach it and
        ' close it however the Try exits, including when building the connection string or opening
        ' fails.
        Dim cnGarvolio As New SqlConnection
        Try
            ' The connection string is built from the caller's key, so the same key picks the
            ' database and is also stored in each written row through @pla_temp. Opening happens
            ' before the action code is checked. A call with an invalid code still needs a working
            ' connection, and if opening fails it returns the exception message instead of "NO
            ' TRANSACTION".
            cnGarvolio.ConnectionString = BuildServiceConnectionStringCloud(GarvolioKey)
            cnGarvolio.Open()

            ' This default is the reply for an action code outside 1 to 3. For example,
            ' ResultActioncode 0 or 4 returns ResultCode -1 with "NO TRANSACTION". That fixed
            ' message is what tells this case apart from a caught exception, which also uses -1.
            Dim Confirmation As New GarvolioConfirmation
            Confirmation.ResultCode = -1
            Confirmation.ResultMessage = "NO TRANSACTION"
            ' Action 1 adds a new row without looking for an existing one. Unless the table itself
            ' forbids duplicates, sending the same trip twice with action 1 leaves two rows with
            ' the same pla_taxis and pla_temp. A later update or delete then acts on both rows and
            ' reports 2.
            If Trip.ResultActioncode = 1 Then
                ' The column list and the VALUES list run in the same order, and every @name used
                ' here must also be added to the parameter list below. A name that appears here
                ' but is never added makes SQL Server reject the statement at execution with a
                ' must-declare error, which the Catch returns as -1.
                Query = "INSERT INTO Planning (pla_bdr_id, pla_datum ,pla_tijdstip ,pla_tijdstip_locatie ,pla_extern ,pla_taxis ,pla_ophstraat ,pla_ophnummer ,pla_ophpostcode ,pla_ophstad,pla_besstraat,pla_bestnummer ,pla_bestpostcode,pla_beststad ,pla_opmerking ,pla_vervoer ,pla_rolstoel ,pla_combineren ,pla_lopers ,pla_rollers ,pla_reiziger ,pla_wagen ,pla_chauffeur,pla_route ,pla_van ,pla_naar ,pla_mut ,pla_km_sqr  ,pla_km_map ,pla_hulpstukken ,pla_minuten ,pla_soortvervoer ,pla_soortwagen ,pla_soortrit ,pla_filter ,pla_bedrag_1 ,pla_bedrag_2 ,pla_bedrag_3,pla_bedrag_4 ,pla_bedrag_5 ,pla_bedrag ,pla_naam_reiziger ,pla_status ,pla_proces ,pla_telefoon ,pla_bellen ,pla_voorin ,pla_tarief_bedrijf ,pla_verwijzer ,pla_reden ,pla_machtiging ,pla_begeleiding ,pla_tekst,pla_rc ,pla_lsn ,pla_tijdstip_toewijzen ,pla_tijdstip_bestemmen ,pla_tijdstip_vrijmelden ,pla_vektis, pla_vektis_subnummer ,pla_uzovi ,pla_ntr ,pla_temp ,pla_referentie ,pla_btw_perc ,pla_vlucht ,pla_iata ,pla_vluchttijd ,pla_nss_code,pla_oph_land ,pla_best_land ,pla_ophnummertoe ,pla_bestnummertoe ,pla_taxis_export ,pla_taxis_datum ,pla_email ,pla_spoed ,pla_planning ,pla_indicaties ,pla_aankomst ,pla_pasnummer ,pla_start_straat ,pla_start_stad ,pla_eind_straat,pla_eind_stad ,pla_odo_start ,pla_odo_stop ,pla_txtext_opmerking ,pla_txtext_ontvanger ,pla_txtext_vanaf ,pla_txtext_actief ,pla_tvtext_verwacht ,pla_soap_status ,pla_extern_locatie ,pla_extern_kostenplaats ,pla_extern_ritnummer,pla_extern_statuscode,pla_vip ,pla_oph_latitude ,pla_oph_longitude ,pla_best_latitude ,pla_best_longitude ,pla_eigenaar ,pla_isretour ,pla_isretour_datum ,pla_isretour_tijdstip ,pla_kopie_ritten ,pla_zone_van ,pla_zone_naar ,pla_zone_aantal,pla_zone_gemeente ,pla_zone_begeleiding ,pla_zone_familie ,pla_zone_passagier ,pla_planning_taxis ,pla_planning_chauffeur ,pla_extern_projectnummer ,pla_nooitplannen ,pla_routesleutel ,pla_emailassistent ,pla_col_tariefletter,pla_subcentrale ,pla_zone_vervoersoort ,pla_zone_familie_aantal  ,pla_zone_begeleiding_aantal ,pla_retour_rbs ,pla_coupon ,pla_tijdstip_aanrijden ,pla_tijdstip_toewijzer  ,pla_auto_toewijzen ,pla_sms ,pla_smsnummer ,pla_vrij_factuur1,pla_vrij_factuur2 ,pla_wachttijd_bedrag ,pla_wachttijd_minuten ,pla_belbus ,pla_oph_syn  ,pla_bes_syn ,pla_barcode ,pla_wachtseconden ,pla_tijdstip_in_minimaal ,pla_tijdstip_in_maximaal ,pla_tijdstip_uit_maximaal  ,pla_auto_start,pla_auto_einde ,pla_auto_wagen ,pla_auto_prioriteit ,pla_oph_taxizone ,pla_bes_taxizone ,pla_kleur ,pla_redenloosmelden ,pla_norm_aanrijkm ,pla_norm_aanrijtijd ,pla_norm_segmentkm ,pla_norm_segmenttijd ,pla_is_koprit  ,pla_is_materiaal,pla_vlag ,pla_wachtrit ,pla_start_wacht, pla_eind_wacht ,pla_start_retour ,pla_eind_retour ,pla_heenrit ,pla_zitplaats ,pla_alarm  ,pla_alarm_verwerkt ,pla_alarm_soort ,pla_alarm_trigger ,pla_alarm_minuten ,pla_zones_extern  ,pla_centralist_trigger,pla_centralist_trigger_teller ,pla_begeleider ,pla_bedrag_opd ,pla_bedrag_onder ,pla_beladen_minuten ,pla_onbeladen_minuten ,pla_beladen_km ,pla_onbeladen_km ,pla_tx_payment_type ,pla_tx_stop_type ,pla_tx_max_speed ,pla_tx_beladen,pla_tx_arrival_stop ,pla_tx_paid_amount ,pla_tx_paid_extra) VALUES(@pla_bdr_id, @pla_datum , @pla_tijdstip ,@pla_tijdstip_locatie ,@pla_extern ,@pla_taxis ,@pla_ophstraat ,@pla_ophnummer ,@pla_ophpostcode ,@pla_ophstad,@pla_besstraat,@pla_bestnummer ,@pla_bestpostcode,@pla_beststad ,@pla_opmerking ,@pla_vervoer ,@pla_rolstoel ,@pla_combineren ,@pla_lopers ,@pla_rollers ,@pla_reiziger ,@pla_wagen ,@pla_chauffeur,@pla_route ,@pla_van ,@pla_naar ,@pla_mut ,@pla_km_sqr  ,@pla_km_map ,@pla_hulpstukken ,@pla_minuten ,@pla_soortvervoer ,@pla_soortwagen ,@pla_soortrit ,@pla_filter ,@pla_bedrag_1 ,@pla_bedrag_2 ,@pla_bedrag_3,@pla_bedrag_4 ,@pla_bedrag_5 ,@pla_bedrag ,@pla_naam_reiziger ,@pla_status ,@pla_proces ,@pla_telefoon ,@pla_bellen ,@pla_voorin ,@pla_tarief_bedrijf ,@pla_verwijzer ,@pla_reden ,@pla_machtiging ,@pla_begeleiding ,@pla_tekst,@pla_rc ,@pla_lsn ,@pla_tijdstip_toewijzen ,@pla_tijdstip_bestemmen ,@pla_tijdstip_vrijmelden ,@pla_vektis,@pla_vektis_subnummer ,@pla_uzovi ,@pla_ntr ,@pla_temp ,@pla_referentie ,@pla_btw_perc ,@pla_vlucht ,@pla_iata ,@pla_vluchttijd ,@pla_nss_code,@pla_oph_land ,@pla_best_land ,@pla_ophnummertoe ,@pla_bestnummertoe ,@pla_taxis_export ,@pla_taxis_datum ,@pla_email ,@pla_spoed ,@pla_planning ,@pla_indicaties ,@pla_aankomst ,@pla_pasnummer ,@pla_start_straat ,@pla_start_stad ,@pla_eind_straat,@pla_eind_stad ,@pla_odo_start ,@pla_odo_stop ,@pla_txtext_opmerking ,@pla_txtext_ontvanger ,@pla_txtext_vanaf ,@pla_txtext_actief ,@pla_tvtext_verwacht ,@pla_soap_status ,@pla_extern_locatie ,@pla_extern_kostenplaats ,@pla_extern_ritnummer,@pla_extern_statuscode,@pla_vip ,@pla_oph_latitude ,@pla_oph_longitude ,@pla_best_latitude ,@pla_best_longitude ,@pla_eigenaar ,@pla_isretour ,@pla_isretour_datum ,@pla_isretour_tijdstip ,@pla_kopie_ritten ,@pla_zone_van ,@pla_zone_naar ,@pla_zone_aantal,@pla_zone_gemeente ,@pla_zone_begeleiding ,@pla_zone_familie ,@pla_zone_passagier ,@pla_planning_taxis ,@pla_planning_chauffeur ,@pla_extern_projectnummer ,@pla_nooitplannen ,@pla_routesleutel ,@pla_emailassistent ,@pla_col_tariefletter,@pla_subcentrale ,@pla_zone_vervoersoort ,@pla_zone_familie_aantal  ,@pla_zone_begeleiding_aantal ,@pla_retour_rbs ,@pla_coupon ,@pla_tijdstip_aanrijden ,@pla_tijdstip_toewijzer  ,@pla_auto_toewijzen ,@pla_sms ,@pla_smsnummer ,@pla_vrij_factuur1,@pla_vrij_factuur2 ,@pla_wachttijd_bedrag ,@pla_wachttijd_minuten ,@pla_belbus ,@pla_oph_syn  ,@pla_bes_syn ,@pla_barcode ,@pla_wachtseconden ,@pla_tijdstip_in_minimaal ,@pla_tijdstip_in_maximaal ,@pla_tijdstip_uit_maximaal  ,@pla_auto_start,@pla_auto_einde ,@pla_auto_wagen ,@pla_auto_prioriteit ,@pla_oph_taxizone ,@pla_bes_taxizone ,@pla_kleur ,@pla_redenloosmelden ,@pla_norm_aanrijkm ,@pla_norm_aanrijtijd ,@pla_norm_segmentkm ,@pla_norm_segmenttijd ,@pla_is_koprit  ,@pla_is_materiaal,@pla_vlag ,@pla_wachtrit ,@pla_start_wacht,@pla_eind_wacht ,@pla_start_retour ,@pla_eind_retour ,@pla_heenrit ,@pla_zitplaats ,@pla_alarm  ,@pla_alarm_verwerkt ,@pla_alarm_soort ,@pla_alarm_trigger ,@pla_alarm_minuten ,@pla_zones_extern  ,@pla_centralist_trigger,@pla_centralist_trigger_teller ,@pla_begeleider ,@pla_bedrag_opd ,@pla_bedrag_onder ,@pla_beladen_minuten ,@pla_onbeladen_minuten ,@pla_beladen_km ,@pla_onbeladen_km ,@pla_tx_payment_type ,@pla_tx_stop_type ,@pla_tx_max_speed ,@pla_tx_beladen,@pla_tx_arrival_stop ,@pla_tx_paid_amount ,@pla_tx_paid_extra)"
            End If

            ' Action 2 rewrites every listed column of the matching rows, not just the fields the
            ' client changed. A property the client leaves unset overwrites the stored value with
            ' whatever it binds to. pla_taxis and pla_temp are set to the same values the WHERE
            ' matches on, so an update never moves a row to another trip id or key.
            If Trip.ResultActioncode = 2 Then
                ' The WHERE compares with @pla_where_temp, not @pla_temp. @pla_temp is typed
                ' SqlDbType.Text, and SQL Server does not allow text values with the = operator,
                ' so the filter needs the NVarChar copy bound further down. Example: trip pla_id
                ' 512 sent with key K touches only rows where pla_taxis = 512 and pla_temp = K. If
                ' no such row exists, nothing changes and the reply is 0 with "UPDATED".
                Query = "UPDATE Planning SET pla_bdr_id = @pla_bdr_id,pla_datum = @pla_datum ,pla_tijdstip = @pla_tijdstip , pla_tijdstip_locatie = @pla_tijdstip_locatie,pla_extern = @pla_extern, pla_taxis = @pla_taxis, pla_ophstraat = @pla_ophstraat, pla_ophnummer = @pla_ophnummer,pla_ophpostcode = @pla_ophpostcode, pla_ophstad = @pla_ophstad,pla_besstraat = @pla_besstraat,pla_bestnummer = @pla_bestnummer,pla_bestpostcode = @pla_bestpostcode ,pla_beststad = @pla_beststad,pla_opmerking = @pla_opmerking,pla_vervoer = @pla_vervoer,pla_rolstoel = @pla_rolstoel,pla_combineren = @pla_combineren,pla_lopers = @pla_lopers,pla_rollers = @pla_rollers ,pla_reiziger = @pla_reiziger,pla_wagen = @pla_wagen,pla_chauffeur = @pla_chauffeur,pla_route = @pla_route,pla_van = @pla_van,pla_naar = @pla_naar,pla_mut = @pla_mut ,pla_km_sqr = @pla_km_sqr,pla_km_map = @pla_km_map,pla_hulpstukken = @pla_hulpstukken,pla_minuten = @pla_minuten,pla_soortvervoer = @pla_soortvervoer,pla_soortwagen = @pla_soortwagen,pla_soortrit = @pla_soortrit,pla_filter = @pla_filter,pla_bedrag_1 = @pla_bedrag_1,pla_bedrag_2 = @pla_bedrag_2,pla_bedrag_3 = @pla_bedrag_3,pla_bedrag_4 = @pla_bedrag_4,pla_bedrag_5 = @pla_bedrag_5,pla_bedrag = @pla_bedrag,pla_naam_reiziger = @pla_naam_reiziger,pla_status = @pla_status,pla_proces = @pla_proces,pla_telefoon = @pla_telefoon,pla_bellen = @pla_bellen,pla_voorin = @pla_voorin,pla_tarief_bedrijf = @pla_tarief_bedrijf,pla_verwijzer = @pla_verwijzer,pla_reden = @pla_reden,pla_machtiging = @pla_machtiging,pla_begeleiding = @pla_begeleiding,pla_tekst = @pla_tekst,pla_rc = @pla_rc,pla_lsn = @pla_lsn,pla_tijdstip_toewijzen = @pla_tijdstip_toewijzen,pla_tijdstip_bestemmen = @pla_tijdstip_bestemmen,pla_tijdstip_vrijmelden = @pla_tijdstip_vrijmelden,pla_vektis = @pla_vektis,pla_vektis_subnummer = @pla_vektis_subnummer,pla_uzovi = @pla_uzovi ,pla_ntr = @pla_ntr,pla_temp = @pla_temp,pla_referentie = @pla_referentie,pla_btw_perc = @pla_btw_perc,pla_vlucht = @pla_vlucht,pla_iata = @pla_iata,pla_vluchttijd = @pla_vluchttijd,pla_nss_code = @pla_nss_code,pla_oph_land = @pla_oph_land,pla_best_land = @pla_best_land,pla_ophnummertoe = @pla_ophnummertoe,pla_bestnummertoe = @pla_bestnummertoe,pla_taxis_export = @pla_taxis_export,pla_taxis_datum = @pla_taxis_datum ,pla_email = @pla_email,pla_spoed = @pla_spoed,pla_planning = @pla_planning,pla_indicaties = @pla_indicaties,pla_aankomst = @pla_aankomst,pla_pasnummer = @pla_pasnummer,pla_start_straat = @pla_start_straat,pla_start_stad = @pla_start_stad,pla_eind_straat = @pla_eind_straat,pla_eind_stad = @pla_eind_stad,pla_odo_start = @pla_odo_start,pla_odo_stop = @pla_odo_stop,pla_txtext_opmerking = @pla_txtext_opmerking,pla_txtext_ontvanger = @pla_txtext_ontvanger,pla_txtext_vanaf = @pla_txtext_vanaf,pla_txtext_actief = @pla_txtext_actief,pla_tvtext_verwacht = @pla_tvtext_verwacht,pla_soap_status = @pla_soap_status,pla_extern_locatie = @pla_extern_locatie,pla_extern_kostenplaats = @pla_extern_kostenplaats,pla_extern_ritnummer = @pla_extern_ritnummer,pla_extern_statuscode = @pla_extern_statuscode,pla_vip = @pla_vip ,pla_oph_latitude = @pla_oph_latitude,pla_oph_longitude = @pla_oph_longitude,pla_best_latitude = @pla_best_latitude,pla_best_longitude = @pla_best_longitude,pla_eigenaar = @pla_eigenaar,pla_isretour = @pla_isretour,pla_isretour_datum = @pla_isretour_datum,pla_isretour_tijdstip = @pla_isretour_tijdstip,pla_kopie_ritten = @pla_kopie_ritten,pla_zone_van = @pla_zone_van,pla_zone_naar = @pla_zone_naar,pla_zone_aantal = @pla_zone_aantal,pla_zone_gemeente = @pla_zone_gemeente,pla_zone_begeleiding = @pla_zone_begeleiding,pla_zone_familie = @pla_zone_familie,pla_zone_passagier = @pla_zone_passagier,pla_planning_taxis = @pla_planning_taxis,pla_planning_chauffeur = @pla_planning_chauffeur,pla_extern_projectnummer = @pla_extern_projectnummer ,pla_nooitplannen = @pla_nooitplannen,pla_routesleutel = @pla_routesleutel,pla_emailassistent = @pla_emailassistent,pla_col_tariefletter = @pla_col_tariefletter,pla_subcentrale = @pla_subcentrale,pla_zone_vervoersoort = @pla_zone_vervoersoort,pla_zone_familie_aantal = @pla_zone_familie_aantal,pla_zone_begeleiding_aantal = @pla_zone_begeleiding_aantal,pla_retour_rbs = @pla_retour_rbs,pla_coupon = @pla_coupon,pla_tijdstip_aanrijden = @pla_tijdstip_aanrijden,pla_tijdstip_toewijzer = @pla_tijdstip_toewijzer,pla_auto_toewijzen = @pla_auto_toewijzen,pla_sms = @pla_sms,pla_smsnummer = @pla_smsnummer,pla_vrij_factuur1 = @pla_vrij_factuur1,pla_vrij_factuur2 = @pla_vrij_factuur2,pla_wachttijd_bedrag = @pla_wachttijd_bedrag,pla_wachttijd_minuten = @pla_wachttijd_minuten,pla_belbus = @pla_belbus,pla_oph_syn = @pla_oph_syn,pla_bes_syn = @pla_bes_syn,pla_barcode = @pla_barcode,pla_wachtseconden = @pla_wachtseconden,pla_tijdstip_in_minimaal = @pla_tijdstip_in_minimaal,pla_tijdstip_in_maximaal = @pla_tijdstip_in_maximaal,pla_tijdstip_uit_maximaal = @pla_tijdstip_uit_maximaal,pla_auto_start = @pla_auto_start,pla_auto_einde = @pla_auto_einde,pla_auto_wagen = @pla_auto_wagen,pla_auto_prioriteit = @pla_auto_prioriteit,pla_oph_taxizone = @pla_oph_taxizone,pla_bes_taxizone = @pla_bes_taxizone,pla_kleur = @pla_kleur,pla_redenloosmelden = @pla_redenloosmelden,pla_norm_aanrijkm = @pla_norm_aanrijkm,pla_norm_aanrijtijd = @pla_norm_aanrijtijd,pla_norm_segmentkm = @pla_norm_segmentkm,pla_norm_segmenttijd = @pla_norm_segmenttijd,pla_is_koprit = @pla_is_koprit,pla_is_materiaal = @pla_is_materiaal,pla_vlag = @pla_vlag,pla_wachtrit = @pla_wachtrit,pla_start_wacht = @pla_start_wacht,pla_eind_wacht = @pla_eind_wacht,pla_start_retour = @pla_start_retour,pla_eind_retour = @pla_eind_retour,pla_heenrit = @pla_heenrit,pla_zitplaats = @pla_zitplaats,pla_alarm = @pla_alarm,pla_alarm_verwerkt = @pla_alarm_verwerkt,pla_alarm_soort = @pla_alarm_soort,pla_alarm_trigger = @pla_alarm_trigger,pla_alarm_minuten = @pla_alarm_minuten,pla_zones_extern = @pla_zones_extern,pla_centralist_trigger = @pla_centralist_trigger,pla_centralist_trigger_teller = @pla_centralist_trigger_teller,pla_begeleider = @pla_begeleider,pla_bedrag_opd = @pla_bedrag_opd,pla_bedrag_onder = @pla_bedrag_onder,pla_beladen_minuten = @pla_beladen_minuten,pla_onbeladen_minuten = @pla_onbeladen_minuten,pla_beladen_km = @pla_beladen_km,pla_onbeladen_km = @pla_onbeladen_km,pla_tx_payment_type = @pla_tx_payment_type,pla_tx_stop_type = @pla_tx_stop_type,pla_tx_max_speed = @pla_tx_max_speed,pla_tx_beladen = @pla_tx_beladen,pla_tx_arrival_stop = @pla_tx_arrival_stop,pla_tx_paid_amount = @pla_tx_paid_amount,pla_tx_paid_extra = @pla_tx_paid_extra WHERE pla_taxis=@pla_taxis AND pla_temp=@pla_where_temp"
            End If

            ' Action 3 uses the same two-value match as an update. A trip can therefore be removed
            ' only with the key it was stored under, and a key from another caller matches none of
            ' its rows.
            If Trip.ResultActioncode = 3 Then
                Query = "DELETE FROM Planning WHERE pla_taxis=@pla_taxis AND pla_temp=@pla_where_temp"
            End If

            ' The command text is fixed here, before any parameter exists. All parameters are
            ' added for every action. SQL Server accepts parameters that a statement never
            ' references, so the DELETE carries the full set but reads only @pla_taxis and
            ' @pla_where_temp.
            Dim cmdPlanning As New SqlCommand(Query, cnGarvolio)

            ' One parameter list serves all three statements, so a parameter added for INSERT or
            ' UPDATE must be added here once. A text property left Nothing is sent as an empty
            ' string below, as SqlClient would otherwise report the parameter as not supplied.
            cmdPlanning.Parameters.Add("@pla_bdr_id", SqlDbType.Int).Value = Trip.pla_bdr_id
            ' SqlDbType.DateTime cannot hold DateTime.MinValue, the default of an unset .NET date.
            ' If any date property in this list arrives at that value, ExecuteNonQuery throws an
            ' out-of-range error, and the caller gets -1 with that message. Nothing is written in
            ' that case.
            cmdPlanning.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = Trip.pla_datum
            cmdPlanning.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = Trip.pla_tijdstip
            cmdPlanning.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = Trip.pla_tijdstip_locatie
            cmdPlanning.Parameters.Add("@pla_extern", SqlDbType.Int).Value = Trip.pla_extern
            ' @pla_taxis is filled from the client's pla_id, not from a property named pla_taxis.
            ' This value is the trip's identity on the client side. Together with the key, it is
            ' the only thing UPDATE and DELETE match on. It is also the Trip ID written to the
            ' event log above.
            cmdPlanning.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = Trip.pla_id
            ' Text parameters carry each string as sent, with no length set on the client side. If
            ' the target column is narrower than a value, the server rejects the statement at
            ' execution and the Catch returns -1.
            cmdPlanning.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = Trip.pla_ophstraat
            cmdPlanning.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = Trip.pla_ophnummer
            cmdPlanning.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = Trip.pla_ophpostcode
            cmdPlanning.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = Trip.pla_ophstad
            cmdPlanning.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = Trip.pla_besstraat
            cmdPlanning.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = Trip.pla_bestnummer
            cmdPlanning.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = Trip.pla_bestpostcode
            cmdPlanning.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = Trip.pla_beststad
            cmdPlanning.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = Trip.pla_opmerking
            cmdPlanning.Parameters.Add("@pla_vervoer", SqlDbType.Int).Value = Trip.pla_vervoer
            cmdPlanning.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = Trip.pla_rolstoel
            cmdPlanning.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = Trip.pla_combineren
            cmdPlanning.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = Trip.pla_lopers
            cmdPlanning.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = Trip.pla_rollers
            cmdPlanning.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = Trip.pla_reiziger
            cmdPlanning.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = Trip.pla_wagen
            cmdPlanning.Parameters.Add("@pla_chauffeur", SqlDbType.Int).Value = Trip.pla_chauffeur
            cmdPlanning.Parameters.Add("@pla_route", SqlDbType.Int).Value = Trip.pla_route
            cmdPlanning.Parameters.Add("@pla_van", SqlDbType.Int).Value = Trip.pla_van
            cmdPlanning.Parameters.Add("@pla_naar", SqlDbType.Int).Value = Trip.pla_naar
            cmdPlanning.Parameters.Add("@pla_mut", SqlDbType.Int).Value = Trip.pla_mut
            ' Decimal parameters are added without precision or scale, so SqlClient takes them
            ' from each value as it is bound. The server then converts the value to the column's
            ' own definition.
            cmdPlanning.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = Trip.pla_km_sqr
            cmdPlanning.Parameters.Add("@pla_km_map", SqlDbType.Decimal).Value = Trip.pla_km_map
            cmdPlanning.Parameters.Add("@pla_hulpstukken", SqlDbType.Int).Value = Trip.pla_hulpstukken
            cmdPlanning.Parameters.Add("@pla_minuten", SqlDbType.Int).Value = Trip.pla_minuten
            cmdPlanning.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = Trip.pla_soortvervoer
            cmdPlanning.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = Trip.pla_soortwagen
            cmdPlanning.Parameters.Add("@pla_soortrit", SqlDbType.Text).Value = Trip.pla_soortrit
            cmdPlanning.Parameters.Add("@pla_filter", SqlDbType.Text).Value = Trip.pla_filter
            cmdPlanning.Parameters.Add("@pla_bedrag_1", SqlDbType.Decimal).Value = Trip.pla_bedrag_1
            cmdPlanning.Parameters.Add("@pla_bedrag_2", SqlDbType.Decimal).Value = Trip.pla_bedrag_2
            cmdPlanning.Parameters.Add("@pla_bedrag_3", SqlDbType.Decimal).Value = Trip.pla_bedrag_3
            cmdPlanning.Parameters.Add("@pla_bedrag_4", SqlDbType.Decimal).Value = Trip.pla_bedrag_4
            cmdPlanning.Parameters.Add("@pla_bedrag_5", SqlDbType.Decimal).Value = Trip.pla_bedrag_5
            cmdPlanning.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_bedrag
            cmdPlanning.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = Trip.pla_naam_reiziger
            cmdPlanning.Parameters.Add("@pla_status", SqlDbType.Text).Value = Trip.pla_status
            cmdPlanning.Parameters.Add("@pla_proces", SqlDbType.Int).Value = Trip.pla_proces
            cmdPlanning.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = Trip.pla_telefoon
            cmdPlanning.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = Trip.pla_bellen
            cmdPlanning.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = Trip.pla_voorin
            cmdPlanning.Parameters.Add("@pla_tarief_bedrijf", SqlDbType.Int).Value = Trip.pla_tarief_bedrijf
            cmdPlanning.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = Trip.pla_verwijzer
            cmdPlanning.Parameters.Add("@pla_reden", SqlDbType.Int).Value = Trip.pla_reden
            cmdPlanning.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = Trip.pla_machtiging
            cmdPlanning.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = Trip.pla_begeleiding
            cmdPlanning.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = Trip.pla_tekst
            cmdPlanning.Parameters.Add("@pla_rc", SqlDbType.Int).Value = Trip.pla_rc
            cmdPlanning.Parameters.Add("@pla_lsn", SqlDbType.Int).Value = Trip.pla_lsn
            cmdPlanning.Parameters.Add("@pla_tijdstip_toewijzen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_toewijzen
            cmdPlanning.Parameters.Add("@pla_tijdstip_bestemmen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_bestemmen
            cmdPlanning.Parameters.Add("@pla_tijdstip_vrijmelden", SqlDbType.DateTime).Value = Trip.pla_tijdstip_vrijmelden
            cmdPlanning.Parameters.Add("@pla_vektis", SqlDbType.Int).Value = Trip.pla_vektis
            cmdPlanning.Parameters.Add("@pla_vektis_subnummer", SqlDbType.Int).Value = Trip.pla_vektis_subnummer
            cmdPlanning.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = Trip.pla_uzovi
            cmdPlanning.Parameters.Add("@pla_ntr", SqlDbType.Int).Value = Trip.pla_ntr
            ' The stored pla_temp comes from the caller's key and not from any Trip property. The
            ' next UPDATE or DELETE for this trip must arrive with this same key to find the row.
            cmdPlanning.Parameters.Add("@pla_temp", SqlDbType.Text).Value = GarvolioKey
            cmdPlanning.Parameters.Add("@pla_referentie", SqlDbType.Text).Value = Trip.pla_referentie
            cmdPlanning.Parameters.Add("@pla_btw_perc", SqlDbType.Decimal).Value = Trip.pla_btw_perc
            cmdPlanning.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = Trip.pla_vlucht
            cmdPlanning.Parameters.Add("@pla_iata", SqlDbType.Text).Value = Trip.pla_iata
            cmdPlanning.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = Trip.pla_vluchttijd
            cmdPlanning.Parameters.Add("@pla_nss_code", SqlDbType.Text).Value = Trip.pla_nss_code
            cmdPlanning.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = Trip.pla_oph_land
            cmdPlanning.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = Trip.pla_best_land
            cmdPlanning.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = Trip.pla_ophnummertoe
            cmdPlanning.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = Trip.pla_bestnummertoe
            cmdPlanning.Parameters.Add("@pla_taxis_export", SqlDbType.Int).Value = Trip.pla_taxis_export
            cmdPlanning.Parameters.Add("@pla_taxis_datum", SqlDbType.DateTime).Value = Trip.pla_taxis_datum
            cmdPlanning.Parameters.Add("@pla_email", SqlDbType.Text).Value = Trip.pla_email
            cmdPlanning.Parameters.Add("@pla_spoed", SqlDbType.Int).Value = Trip.pla_spoed
            cmdPlanning.Parameters.Add("@pla_planning", SqlDbType.Int).Value = Trip.pla_planning
            cmdPlanning.Parameters.Add("@pla_indicaties", SqlDbType.Int).Value = Trip.pla_indicaties
            cmdPlanning.Parameters.Add("@pla_aankomst", SqlDbType.DateTime).Value = Trip.pla_aankomst
            cmdPlanning.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_pasnummer
            cmdPlanning.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = Trip.pla_start_straat
            cmdPlanning.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = Trip.pla_start_stad
            cmdPlanning.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = Trip.pla_eind_straat
            cmdPlanning.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = Trip.pla_eind_stad
            cmdPlanning.Parameters.Add("@pla_odo_start", SqlDbType.Decimal).Value = Trip.pla_odo_start
            cmdPlanning.Parameters.Add("@pla_odo_stop", SqlDbType.Decimal).Value = Trip.pla_odo_stop
            cmdPlanning.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = Trip.pla_txtext_opmerking
            cmdPlanning.Parameters.Add("@pla_txtext_ontvanger", SqlDbType.Text).Value = Trip.pla_txtext_ontvanger
            cmdPlanning.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = Trip.pla_txtext_vanaf
            cmdPlanning.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = Trip.pla_txtext_actief
            cmdPlanning.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = Trip.pla_tvtext_verwacht
            cmdPlanning.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = Trip.pla_soap_status
            cmdPlanning.Parameters.Add("@pla_extern_locatie", SqlDbType.Text).Value = Trip.pla_extern_locatie
            cmdPlanning.Parameters.Add("@pla_extern_kostenplaats", SqlDbType.Text).Value = Trip.pla_extern_kostenplaats
            cmdPlanning.Parameters.Add("@pla_extern_ritnummer", SqlDbType.Int).Value = Trip.pla_extern_ritnummer
            cmdPlanning.Parameters.Add("@pla_extern_statuscode", SqlDbType.Int).Value = Trip.pla_extern_statuscode
            cmdPlanning.Parameters.Add("@pla_vip", SqlDbType.Int).Value = Trip.pla_vip
            cmdPlanning.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
            cmdPlanning.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
            cmdPlanning.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
            cmdPlanning.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
            cmdPlanning.Parameters.Add("@pla_eigenaar", SqlDbType.Text).Value = Trip.pla_eigenaar
            cmdPlanning.Parameters.Add("@pla_isretour", SqlDbType.Int).Value = Trip.pla_isretour
            cmdPlanning.Parameters.Add("@pla_isretour_datum", SqlDbType.DateTime).Value = Trip.pla_isretour_datum
            cmdPlanning.Parameters.Add("@pla_isretour_tijdstip", SqlDbType.DateTime).Value = Trip.pla_isretour_tijdstip
            cmdPlanning.Parameters.Add("@pla_kopie_ritten", SqlDbType.Int).Value = Trip.pla_kopie_ritten
            cmdPlanning.Parameters.Add("@pla_zone_van", SqlDbType.Int).Value = Trip.pla_zone_van
            cmdPlanning.Parameters.Add("@pla_zone_naar", SqlDbType.Int).Value = Trip.pla_zone_naar
            cmdPlanning.Parameters.Add("@pla_zone_aantal", SqlDbType.Int).Value = Trip.pla_zone_aantal
            cmdPlanning.Parameters.Add("@pla_zone_gemeente", SqlDbType.Decimal).Value = Trip.pla_zone_gemeente
            cmdPlanning.Parameters.Add("@pla_zone_begeleiding", SqlDbType.Decimal).Value = Trip.pla_zone_begeleiding
            cmdPlanning.Parameters.Add("@pla_zone_familie", SqlDbType.Decimal).Value = Trip.pla_zone_familie
            cmdPlanning.Parameters.Add("@pla_zone_passagier", SqlDbType.Decimal).Value = Trip.pla_zone_passagier
            cmdPlanning.Parameters.Add("@pla_planning_taxis", SqlDbType.Int).Value = Trip.pla_planning_taxis
            cmdPlanning.Parameters.Add("@pla_planning_chauffeur", SqlDbType.Int).Value = Trip.pla_planning_chauffeur
            cmdPlanning.Parameters.Add("@pla_extern_projectnummer", SqlDbType.Text).Value = Trip.pla_extern_projectnummer
            cmdPlanning.Parameters.Add("@pla_nooitplannen", SqlDbType.Int).Value = Trip.pla_nooitplannen
            cmdPlanning.Parameters.Add("@pla_routesleutel", SqlDbType.Text).Value = Trip.pla_routesleutel
            cmdPlanning.Parameters.Add("@pla_emailassistent", SqlDbType.Int).Value = Trip.pla_emailassistent
            cmdPlanning.Parameters.Add("@pla_col_tariefletter", SqlDbType.Text).Value = Trip.pla_col_tariefletter
            cmdPlanning.Parameters.Add("@pla_subcentrale", SqlDbType.Int).Value = Trip.pla_subcentrale
            cmdPlanning.Parameters.Add("@pla_zone_vervoersoort", SqlDbType.Text).Value = Trip.pla_zone_vervoersoort
            cmdPlanning.Parameters.Add("@pla_zone_familie_aantal", SqlDbType.Int).Value = Trip.pla_zone_familie_aantal
            cmdPlanning.Parameters.Add("@pla_zone_begeleiding_aantal", SqlDbType.Int).Value = Trip.pla_zone_begeleiding_aantal
            cmdPlanning.Parameters.Add("@pla_retour_rbs", SqlDbType.Int).Value = Trip.pla_retour_rbs
            cmdPlanning.Parameters.Add("@pla_coupon", SqlDbType.Text).Value = Trip.pla_coupon
            cmdPlanning.Parameters.Add("@pla_tijdstip_aanrijden", SqlDbType.DateTime).Value = Trip.pla_tijdstip_aanrijden
            cmdPlanning.Parameters.Add("@pla_tijdstip_toewijzer", SqlDbType.DateTime).Value = Trip.pla_tijdstip_toewijzer
            cmdPlanning.Parameters.Add("@pla_auto_toewijzen", SqlDbType.Int).Value = Trip.pla_auto_toewijzen
            cmdPlanning.Parameters.Add("@pla_sms", SqlDbType.Int).Value = Trip.pla_sms
            cmdPlanning.Parameters.Add("@pla_smsnummer", SqlDbType.Text).Value = Trip.pla_smsnummer
            cmdPlanning.Parameters.Add("@pla_vrij_factuur1", SqlDbType.Text).Value = Trip.pla_vrij_factuur1
            cmdPlanning.Parameters.Add("@pla_vrij_factuur2", SqlDbType.Text).Value = Trip.pla_vrij_factuur2
            cmdPlanning.Parameters.Add("@pla_wachttijd_bedrag", SqlDbType.Decimal).Value = Trip.pla_wachttijd_bedrag
            cmdPlanning.Parameters.Add("@pla_wachttijd_minuten", SqlDbType.Int).Value = Trip.pla_wachttijd_minuten
            cmdPlanning.Parameters.Add("@pla_belbus", SqlDbType.Int).Value = Trip.pla_belbus
            cmdPlanning.Parameters.Add("@pla_oph_syn", SqlDbType.Text).Value = Trip.pla_oph_syn
            cmdPlanning.Parameters.Add("@pla_bes_syn", SqlDbType.Text).Value = Trip.pla_bes_syn
            cmdPlanning.Parameters.Add("@pla_barcode", SqlDbType.Text).Value = Trip.pla_barcode
            cmdPlanning.Parameters.Add("@pla_wachtseconden", SqlDbType.Int).Value = Trip.pla_wachtseconden
            cmdPlanning.Parameters.Add("@pla_tijdstip_in_minimaal", SqlDbType.DateTime).Value = Trip.pla_tijdstip_in_minimaal
            cmdPlanning.Parameters.Add("@pla_tijdstip_in_maximaal", SqlDbType.DateTime).Value = Trip.pla_tijdstip_in_maximaal
            cmdPlanning.Parameters.Add("@pla_tijdstip_uit_maximaal", SqlDbType.DateTime).Value = Trip.pla_tijdstip_uit_maximaal
            cmdPlanning.Parameters.Add("@pla_auto_start", SqlDbType.Int).Value = Trip.pla_auto_start
            cmdPlanning.Parameters.Add("@pla_auto_einde", SqlDbType.Int).Value = Trip.pla_auto_einde
            cmdPlanning.Parameters.Add("@pla_auto_wagen", SqlDbType.Int).Value = Trip.pla_auto_wagen
            cmdPlanning.Parameters.Add("@pla_auto_prioriteit", SqlDbType.Int).Value = Trip.pla_auto_prioriteit
            cmdPlanning.Parameters.Add("@pla_oph_taxizone", SqlDbType.Int).Value = Trip.pla_oph_taxizone
            cmdPlanning.Parameters.Add("@pla_bes_taxizone", SqlDbType.Int).Value = Trip.pla_bes_taxizone
            cmdPlanning.Parameters.Add("@pla_kleur", SqlDbType.Text).Value = Trip.pla_kleur
            cmdPlanning.Parameters.Add("@pla_redenloosmelden", SqlDbType.Text).Value = Trip.pla_redenloosmelden
            cmdPlanning.Parameters.Add("@pla_norm_aanrijkm", SqlDbType.Decimal).Value = Trip.pla_norm_aanrijkm
            cmdPlanning.Parameters.Add("@pla_norm_aanrijtijd", SqlDbType.Int).Value = Trip.pla_norm_aanrijtijd
            cmdPlanning.Parameters.Add("@pla_norm_segmentkm", SqlDbType.Decimal).Value = Trip.pla_norm_segmentkm
            cmdPlanning.Parameters.Add("@pla_norm_segmenttijd", SqlDbType.Int).Value = Trip.pla_norm_segmenttijd
            cmdPlanning.Parameters.Add("@pla_is_koprit", SqlDbType.Int).Value = Trip.pla_is_koprit
            cmdPlanning.Parameters.Add("@pla_is_materiaal", SqlDbType.Int).Value = Trip.pla_is_materiaal
            cmdPlanning.Parameters.Add("@pla_vlag", SqlDbType.Int).Value = Trip.pla_vlag
            cmdPlanning.Parameters.Add("@pla_wachtrit", SqlDbType.Int).Value = Trip.pla_wachtrit
            cmdPlanning.Parameters.Add("@pla_start_wacht", SqlDbType.DateTime).Value = Trip.pla_start_wacht
            cmdPlanning.Parameters.Add("@pla_eind_wacht", SqlDbType.DateTime).Value = Trip.pla_eind_wacht
            cmdPlanning.Parameters.Add("@pla_start_retour", SqlDbType.DateTime).Value = Trip.pla_start_retour
            cmdPlanning.Parameters.Add("@pla_eind_retour", SqlDbType.DateTime).Value = Trip.pla_eind_retour
            cmdPlanning.Parameters.Add("@pla_heenrit", SqlDbType.Int).Value = Trip.pla_heenrit
            cmdPlanning.Parameters.Add("@pla_zitplaats", SqlDbType.Int).Value = Trip.pla_zitplaats
            cmdPlanning.Parameters.Add("@pla_alarm", SqlDbType.Int).Value = Trip.pla_alarm
            cmdPlanning.Parameters.Add("@pla_alarm_verwerkt", SqlDbType.Int).Value = Trip.pla_alarm_verwerkt
            cmdPlanning.Parameters.Add("@pla_alarm_soort", SqlDbType.Int).Value = Trip.pla_alarm_soort
            cmdPlanning.Parameters.Add("@pla_alarm_trigger", SqlDbType.Int).Value = Trip.pla_alarm_trigger
            cmdPlanning.Parameters.Add("@pla_alarm_minuten", SqlDbType.Int).Value = Trip.pla_alarm_minuten
            cmdPlanning.Parameters.Add("@pla_zones_extern", SqlDbType.Int).Value = Trip.pla_zones_extern
            cmdPlanning.Parameters.Add("@pla_centralist_trigger", SqlDbType.Int).Value = Trip.pla_centralist_trigger
            cmdPlanning.Parameters.Add("@pla_centralist_trigger_teller", SqlDbType.Int).Value = Trip.pla_centralist_trigger_teller
            cmdPlanning.Parameters.Add("@pla_begeleider", SqlDbType.Int).Value = Trip.pla_begeleider
            cmdPlanning.Parameters.Add("@pla_bedrag_opd", SqlDbType.Decimal).Value = Trip.pla_bedrag_opd
            cmdPlanning.Parameters.Add("@pla_bedrag_onder", SqlDbType.Decimal).Value = Trip.pla_bedrag_onder
            cmdPlanning.Parameters.Add("@pla_beladen_minuten", SqlDbType.Int).Value = Trip.pla_beladen_minuten
            cmdPlanning.Parameters.Add("@pla_onbeladen_minuten", SqlDbType.Int).Value = Trip.pla_onbeladen_minuten
            cmdPlanning.Parameters.Add("@pla_beladen_km", SqlDbType.Decimal).Value = Trip.pla_beladen_km
            cmdPlanning.Parameters.Add("@pla_onbeladen_km", SqlDbType.Decimal).Value = Trip.pla_onbeladen_km
            cmdPlanning.Parameters.Add("@pla_tx_payment_type", SqlDbType.Int).Value = Trip.pla_tx_payment_type
            cmdPlanning.Parameters.Add("@pla_tx_stop_type", SqlDbType.Int).Value = Trip.pla_tx_stop_type
            cmdPlanning.Parameters.Add("@pla_tx_max_speed", SqlDbType.Int).Value = Trip.pla_tx_max_speed
            cmdPlanning.Parameters.Add("@pla_tx_beladen", SqlDbType.Int).Value = Trip.pla_tx_beladen
            cmdPlanning.Parameters.Add("@pla_tx_arrival_stop", SqlDbType.Int).Value = Trip.pla_tx_arrival_stop
            cmdPlanning.Parameters.Add("@pla_tx_paid_amount", SqlDbType.Decimal).Value = Trip.pla_tx_paid_amount
            cmdPlanning.Parameters.Add("@pla_tx_paid_extra", SqlDbType.Decimal).Value = Trip.pla_tx_paid_extra
            ' This copy of the key is typed NVarChar so it can stand on the right of = in the
            ' WHERE. If() turns a Nothing key into an empty string here, the same value the loop
            ' below would give it. With size 4000, a longer key is cut when sent. The filter would
            ' then differ from the full key stored through @pla_temp, and no row would match.
            cmdPlanning.Parameters.Add("@pla_where_temp", SqlDbType.NVarChar, 4000).Value = If(GarvolioKey, "")
            ' The loop must run after the last Add so it sees the whole list. It checks every
            ' parameter, whatever its SqlDbType. A parameter added after this loop with a Nothing
            ' value would reach SqlClient unset, and execution would fail with a not-supplied
            ' error.
            For Each Parameter As SqlParameter In cmdPlanning.Parameters
                If Parameter.Value Is Nothing Then Parameter.Value = ""
            Next

            ' The action code is tested again here rather than reusing the earlier choice, so
            ' these three tests must stay in step with the three that picked the statement.
            ' ExecuteNonQuery returns the count of rows the statement changed. For a single insert
            ' this is normally 1, though rows changed by a trigger on the table are counted too.
            If Trip.ResultActioncode = 1 Then
                Confirmation.ResultCode = cmdPlanning.ExecuteNonQuery()
                ' The message is set only after ExecuteNonQuery returns. An exception during
                ' execution therefore never leaves "INSERTED" in the reply; the Catch builds a
                ' fresh confirmation instead.
                Confirmation.ResultMessage = "INSERTED"
            End If

            If Trip.ResultActioncode = 2 Then
                ' ExecuteNonQuery without parentheses is the same call in Visual Basic. The count
                ' is the number of rows matched by pla_taxis and the key. It is 0 when the trip
                ' was never inserted under this key and more than 1 when duplicates exist. The
                ' message is "UPDATED" in every case, so only ResultCode shows whether anything
                ' changed.
                Confirmation.ResultCode = cmdPlanning.ExecuteNonQuery
                Confirmation.ResultMessage = "UPDATED"
            End If

            If Trip.ResultActioncode = 3 Then
                ' A delete for a trip stored twice returns 2 with "DELETED". Repeating the same
                ' delete returns 0 with "DELETED" rather than an error, so a client can resend a
                ' delete without it failing.
                Confirmation.ResultCode = cmdPlanning.ExecuteNonQuery
                Confirmation.ResultMessage = "DELETED"
            End If

            ' Returning from inside the Try still runs the Finally block. The connection is closed
            ' after the confirmation is complete and before the method hands it back.
            Return Confirmation
        Catch ex As Exception
            ' Any exception from building the connection string, opening, binding or executing
            ' ends here. The Confirmation built in the Try is dropped, and the client receives -1
            ' with the exception's own message text. Each action runs as a single statement, which
            ' SQL Server applies as a whole or not at all, so a failure during execution leaves no
            ' half-applied change from this call.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        Finally
            ' Calling Close on a SqlConnection that never opened, for example when opening failed,
            ' does nothing and does not throw. Closing here also returns the connection to the
            ' pool when pooling is enabled.
            cnGarvolio.Close()
        End Try
    End Function

End Class
