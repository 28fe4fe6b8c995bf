-- The database of the service: every table and column that its SQL reads or writes.
-- T-SQL, loaded through the SQL Server stand-in (stubs/).

create table Adressen (
    adr_id int identity(1,1),
    adr_fax nvarchar(max),
    adr_gsm nvarchar(max),
    adr_huisnummer nvarchar(max),
    adr_land nvarchar(max),
    adr_postcode nvarchar(max),
    adr_rei_id int,
    adr_stad nvarchar(max),
    adr_straat nvarchar(max),
    adr_telefoon nvarchar(max),
    adr_toevoeging nvarchar(max)
)
GO
create table Luchthavens (
    air_iata nvarchar(max),
    air_icao nvarchar(max),
    air_lan_alpha2 nvarchar(max),
    air_omschrijving nvarchar(max)
)
GO
create table BerichtenBox (
    bbo_id int identity(1,1),
    bbo_actie int,
    bbo_datum datetime,
    bbo_pakket nvarchar(max),
    bbo_verwerking datetime,
    bbo_verwerkt int,
    bbo_wag_id int
)
GO
create table Bedrijven (
    bdr_id int identity(1,1),
    bdr_bedrijfsnaam nvarchar(max),
    bdr_btwnummer nvarchar(max),
    bdr_email nvarchar(max),
    bdr_huisnummer nvarchar(max),
    bdr_kvk nvarchar(max),
    bdr_postcode nvarchar(max),
    bdr_stad nvarchar(max),
    bdr_straat nvarchar(max),
    bdr_telefoon nvarchar(max)
)
GO
create table Brandstof (
    bra_bdr_id int,
    bra_bedrag decimal(18,2),
    bra_liters int,
    bra_odometer_huidig decimal(18,2),
    bra_odometer_vorig decimal(18,2),
    bra_wag_id int
)
GO
create table BedrijfsTarieven (
    bta_id int identity(1,1),
    bta_actief int,
    bta_bdr_id int,
    bta_bedrag decimal(18,2),
    bta_extra decimal(18,2),
    bta_iata int,
    bta_km_grens decimal(18,2),
    bta_land nvarchar(max),
    bta_nummer nvarchar(max),
    bta_omschrijving nvarchar(max),
    bta_postcode nvarchar(max),
    bta_soort int,
    bta_stad nvarchar(max),
    bta_stad_extra nvarchar(max),
    bta_straat nvarchar(max),
    bta_toelichting_tarief nvarchar(max),
    bta_vast_omschrijving nvarchar(max),
    bta_web_omschrijving nvarchar(max),
    bta_web_redirect nvarchar(max),
    bta_web_soortvervoer nvarchar(max)
)
GO
create table Chauffeurs (
    chf_id int identity(1,1),
    chf_actief int,
    chf_bdr_id int,
    chf_bsn nvarchar(max),
    chf_email nvarchar(max),
    chf_extern int,
    chf_mobiel nvarchar(max),
    chf_naam nvarchar(max),
    chf_taxis int,
    chf_tussenvoegsel nvarchar(max),
    chf_voornaam nvarchar(max),
    chf_zoeknaam nvarchar(max)
)
GO
create table Constanten (
    con_aanvraag_verzenden int,
    con_bdr_id int,
    con_contant int,
    con_iphone_chf int,
    con_iphone_zone int,
    con_mobile_actief int,
    con_mobile_eindtijd datetime,
    con_mobile_start datetime,
    con_tarief int
)
GO
create table Coupons (
    cou_actief int,
    cou_gebruik datetime,
    cou_referentie nvarchar(max),
    cou_rit int,
    cou_vervaldatum datetime
)
GO
create table Dossiers (
    dos_id int identity(1,1),
    dos_aanmaakdatum datetime,
    dos_bdr_id int,
    dos_betalende int,
    dos_betalende_aanhefnaam nvarchar(max),
    dos_betalende_adres nvarchar(max),
    dos_betalende_bedijf nvarchar(max),
    dos_betalende_btw nvarchar(max),
    dos_betalende_huisnummer nvarchar(max),
    dos_betalende_land nvarchar(max),
    dos_betalende_naam nvarchar(max),
    dos_betalende_postcode nvarchar(max),
    dos_betalende_ref nvarchar(max),
    dos_betalende_stad nvarchar(max),
    dos_betalende_telefoon nvarchar(max),
    dos_betalende_toevoeging nvarchar(max),
    dos_betalende_tussen nvarchar(max),
    dos_betalende_voornaam nvarchar(max),
    dos_budget decimal(18,2),
    dos_debiteur int,
    dos_omschrijving nvarchar(max),
    dos_realisatie decimal(18,2),
    dos_sluitdatum datetime,
    dos_sluitverwacht datetime,
    dos_standaard int,
    dos_status int,
    dos_status_planning int,
    dos_sub_omschrijving nvarchar(max),
    dos_vaste_adressen int
)
GO
create table ExterneBronnen (
    ebr_code nvarchar(max)
)
GO
create table ESVGebruikers (
    ege_id int identity(1,1),
    ege_actief int,
    ege_deb_id int,
    ege_inlognaam nvarchar(max),
    ege_wachtwoord nvarchar(max)
)
GO
create table ESVBerichten (
    esv_datum datetime default getdate(),
    esv_ege_id int,
    esv_inhoud nvarchar(max),
    esv_latitude decimal(18,8),
    esv_longitude decimal(18,8),
    esv_opmerking nvarchar(max),
    esv_type int
)
GO
create table GPS (
    gps_id int identity(1,1),
    gos_bdr_id int,
    gps_datum_utc datetime,
    gps_imei nvarchar(max),
    gps_latitude decimal(18,8),
    gps_longitude decimal(18,8),
    gps_snelheid int,
    gps_statuscode nvarchar(max),
    gps_versie nvarchar(max)
)
GO
create table Grootboeken (
    gro_id int identity(1,1),
    gro_actief int,
    gro_bdr_id int,
    gro_grootboek nvarchar(max),
    gro_omschrijving nvarchar(max),
    gro_zoeker nvarchar(max)
)
GO
create table InterneActies (
    iac_code int,
    iac_rit int
)
GO
create table Ritstaten (
    lsn_id int identity(1,1),
    lsn_aanvang datetime,
    lsn_actie nvarchar(max) default 'B',
    lsn_bdr_id int,
    lsn_bedrag_afgedragen decimal(18,2),
    lsn_bedrag_contant decimal(18,2),
    lsn_bedrag_rc decimal(18,2),
    lsn_bedrag_totaal decimal(18,2),
    lsn_bedrag_verschil decimal(18,2),
    lsn_bedrag_verschil_kosten decimal(18,2),
    lsn_chf_id int,
    lsn_einde datetime,
    lsn_kilometers decimal(18,2),
    lsn_kilometerstand_aanvang decimal(18,2),
    lsn_kilometerstand_einde decimal(18,2),
    lsn_km_loos decimal(18,2),
    lsn_kosten decimal(18,2),
    lsn_loos int,
    lsn_omschrijving nvarchar(max),
    lsn_pau_id int,
    lsn_pauze int,
    lsn_rit int,
    lsn_ritten int,
    lsn_route int,
    lsn_status int,
    lsn_taxizone int,
    lsn_taxizone_tijd datetime,
    lsn_wag_id int
)
GO
create table StatusMeldingen (
    mel_actief int,
    mel_chauffeur int,
    mel_opmerking nvarchar(max),
    mel_ritnummer int,
    mel_status int,
    mel_type int,
    mel_wagen int
)
GO
create table Nieuwsberichten (
    nie_id int identity(1,1),
    nie_actief int,
    nie_bericht nvarchar(max),
    nie_code int,
    nie_datum datetime,
    nie_tos nvarchar(max)
)
GO
create table Pauzes (
    pau_id int identity(1,1),
    pau_einde datetime,
    pau_lsn_id int,
    pau_start datetime
)
GO
create table Planning (
    pla_id int identity(1,1),
    pla_aankomst datetime,
    pla_alarm int,
    pla_alarm_minuten int,
    pla_alarm_soort int,
    pla_alarm_trigger int,
    pla_alarm_verwerkt int,
    pla_auto_einde int,
    pla_auto_prioriteit int,
    pla_auto_start int,
    pla_auto_toewijzen int,
    pla_auto_wagen int,
    pla_barcode nvarchar(max),
    pla_bdr_id int,
    pla_bedrag decimal(18,2),
    pla_bedrag_1 decimal(18,2),
    pla_bedrag_2 decimal(18,2),
    pla_bedrag_3 decimal(18,2),
    pla_bedrag_4 decimal(18,2),
    pla_bedrag_5 decimal(18,2),
    pla_bedrag_onder decimal(18,2),
    pla_bedrag_opd decimal(18,2),
    pla_begeleider int,
    pla_begeleiding int,
    pla_beladen_km decimal(18,2),
    pla_beladen_minuten int,
    pla_belbus int,
    pla_bellen int,
    pla_bes_syn nvarchar(max),
    pla_bes_taxizone int,
    pla_besstraat nvarchar(max),
    pla_best_land nvarchar(max),
    pla_best_latitude decimal(18,8),
    pla_best_longitude decimal(18,8),
    pla_bestnummer nvarchar(max),
    pla_bestnummertoe nvarchar(max),
    pla_bestpostcode nvarchar(max),
    pla_beststad nvarchar(max),
    pla_btw decimal(18,2) default 0,
    pla_btw_perc decimal(18,2) default 0,
    pla_centralist_trigger int,
    pla_centralist_trigger_teller int,
    pla_chauffeur int,
    pla_col_tariefletter nvarchar(max),
    pla_combineren int,
    pla_coupon nvarchar(max),
    pla_datum datetime,
    pla_datumtijd as cast(dateadd(day, datediff(day, pla_tijdstip, pla_datum), pla_tijdstip) as datetime) persisted,
    pla_eigenaar nvarchar(max),
    pla_eind_retour datetime,
    pla_eind_stad nvarchar(max),
    pla_eind_straat nvarchar(max),
    pla_eind_wacht datetime,
    pla_email nvarchar(max),
    pla_emailassistent int,
    pla_extern int,
    pla_extern_kostenplaats nvarchar(max),
    pla_extern_locatie nvarchar(max),
    pla_extern_projectnummer nvarchar(max),
    pla_extern_ritnummer int,
    pla_extern_statuscode int,
    pla_filter nvarchar(max),
    pla_heenrit int,
    pla_hulpstukken int,
    pla_iata nvarchar(max),
    pla_indicaties int,
    pla_is_koprit int,
    pla_is_materiaal int,
    pla_isretour int,
    pla_isretour_datum datetime,
    pla_isretour_tijdstip datetime,
    pla_kleur nvarchar(max),
    pla_km_map decimal(18,2),
    pla_km_sqr decimal(18,2),
    pla_kopie_ritten int,
    pla_lopers int,
    pla_lsn int,
    pla_machtiging nvarchar(max),
    pla_minuten int,
    pla_mut int,
    pla_naam_reiziger nvarchar(max),
    pla_naar int,
    pla_netto decimal(18,2) default 0,
    pla_nooitplannen int,
    pla_norm_aanrijkm decimal(18,2),
    pla_norm_aanrijtijd int,
    pla_norm_segmentkm decimal(18,2),
    pla_norm_segmenttijd int,
    pla_nss_code nvarchar(max),
    pla_ntr int,
    pla_odo_start decimal(18,2),
    pla_odo_stop decimal(18,2),
    pla_onbeladen_km decimal(18,2),
    pla_onbeladen_minuten int,
    pla_oph_land nvarchar(max),
    pla_oph_latitude decimal(18,8),
    pla_oph_longitude decimal(18,8),
    pla_oph_syn nvarchar(max),
    pla_oph_taxizone int,
    pla_ophnummer nvarchar(max),
    pla_ophnummertoe nvarchar(max),
    pla_ophpostcode nvarchar(max),
    pla_ophstad nvarchar(max),
    pla_ophstraat nvarchar(max),
    pla_opmerking nvarchar(max),
    pla_pasnummer nvarchar(max),
    pla_planning int,
    pla_planning_chauffeur int,
    pla_planning_taxis int,
    pla_proces int,
    pla_rc int,
    pla_reden int,
    pla_redenloosmelden nvarchar(max),
    pla_referentie nvarchar(max),
    pla_reiziger int,
    pla_retour_rbs int,
    pla_rollers int,
    pla_rolstoel int,
    pla_route int,
    pla_routesleutel nvarchar(max),
    pla_sms int,
    pla_smsnummer nvarchar(max),
    pla_soap_status int,
    pla_soortrit nvarchar(max),
    pla_soortvervoer nvarchar(max),
    pla_soortwagen nvarchar(max),
    pla_spoed int,
    pla_start_retour datetime,
    pla_start_stad nvarchar(max),
    pla_start_straat nvarchar(max),
    pla_start_wacht datetime,
    pla_status nvarchar(max),
    pla_subcentrale int,
    pla_tarief_bedrijf int,
    pla_taxis int,
    pla_taxis_datum datetime,
    pla_taxis_export int,
    pla_tekst nvarchar(max),
    pla_telefoon nvarchar(max),
    pla_temp nvarchar(max),
    pla_tijdstip datetime,
    pla_tijdstip_aanrijden datetime,
    pla_tijdstip_bestemmen datetime,
    pla_tijdstip_in_maximaal datetime,
    pla_tijdstip_in_minimaal datetime,
    pla_tijdstip_locatie datetime,
    pla_tijdstip_toewijzen datetime,
    pla_tijdstip_toewijzer datetime,
    pla_tijdstip_uit_maximaal datetime,
    pla_tijdstip_vrijmelden datetime,
    pla_totaal decimal(18,2) default 0,
    pla_tvtext_verwacht datetime,
    pla_tx_arrival_stop int,
    pla_tx_beladen int,
    pla_tx_max_speed int,
    pla_tx_paid_amount decimal(18,2),
    pla_tx_paid_extra decimal(18,2),
    pla_tx_payment_type int,
    pla_tx_stop_type int,
    pla_txtext_actief int,
    pla_txtext_ontvanger nvarchar(max),
    pla_txtext_opmerking nvarchar(max),
    pla_txtext_vanaf datetime,
    pla_uzovi int,
    pla_van int,
    pla_vektis int,
    pla_vektis_subnummer int,
    pla_vervoer int,
    pla_verwijzer int,
    pla_vip int,
    pla_vlag int,
    pla_vlucht nvarchar(max),
    pla_vluchttijd datetime,
    pla_voorin int,
    pla_vrij_factuur1 nvarchar(max),
    pla_vrij_factuur2 nvarchar(max),
    pla_wachtrit int,
    pla_wachtseconden int,
    pla_wachttijd_bedrag decimal(18,2),
    pla_wachttijd_minuten int,
    pla_wagen int,
    pla_zitplaats int,
    pla_zone_aantal nvarchar(max) default 0,
    pla_zone_begeleiding decimal(18,2),
    pla_zone_begeleiding_aantal int,
    pla_zone_familie decimal(18,2),
    pla_zone_familie_aantal int,
    pla_zone_gemeente decimal(18,2),
    pla_zone_naar int,
    pla_zone_passagier decimal(18,2),
    pla_zone_van int,
    pla_zone_vervoersoort nvarchar(max),
    pla_zones_extern int
)
GO
create table portaal (
    por_id int identity(1,1),
    por_actief int,
    por_bedrijf int,
    por_inlogcode nvarchar(max),
    por_leerling int,
    por_paswoord nvarchar(max)
)
GO
create table Reizigers (
    rei_id int identity(1,1),
    re_geslacht int,
    rei_aanhefnaam nvarchar(max),
    rei_actief int,
    rei_bank nvarchar(max),
    rei_bank_naam nvarchar(max),
    rei_bdr_id int,
    rei_bedrijfsnaam nvarchar(max),
    rei_begeleiding int,
    rei_bellen int,
    rei_betalende int,
    rei_boekhouding nvarchar(max),
    rei_bsn nvarchar(max),
    rei_btwnummer nvarchar(max),
    rei_col_gezinspas int,
    rei_col_hoofd int,
    rei_col_rekenregel int,
    rei_col_tariefletter nvarchar(max),
    rei_col_vervoersoort nvarchar(max),
    rei_combineren int,
    rei_email nvarchar(max),
    rei_extern int,
    rei_filter nvarchar(max),
    rei_gebdatum datetime,
    rei_geenbus int,
    rei_kvk nvarchar(max),
    rei_naam nvarchar(max),
    rei_primair int,
    rei_rc int,
    rei_rolstoel int,
    rei_secundair int,
    rei_subcentrale int,
    rei_taxis int,
    rei_tussenvoegsel nvarchar(max),
    rei_uzovi int,
    rei_voorin int,
    rei_voorletters nvarchar(max),
    rei_voornaam nvarchar(max),
    rei_zf_nummer nvarchar(max),
    rei_zoekcode nvarchar(max),
    rei_zone int
)
GO
create table SoapActiviteit (
    soa_actie int,
    soa_blokkeren int,
    soa_computer nvarchar(max),
    soa_datum datetime,
    soa_gebruiker nvarchar(max),
    soa_installatiecode nvarchar(max),
    soa_licentie datetime,
    soa_module int,
    soa_versie nvarchar(max)
)
GO
create table Straten (
    str_id int identity(1,1),
    str_cebucocode int,
    str_gemeentecode int,
    str_gemeentenaam nvarchar(max),
    str_huisnr_tm int,
    str_huisnr_van int,
    str_lettercombinatie nvarchar(max),
    str_plaatsnaam nvarchar(max),
    str_plaatsnaam_ptt nvarchar(max),
    str_provincienaam nvarchar(max),
    str_reeksindicatie nvarchar(max),
    str_straatnaam nvarchar(max),
    str_straatnaam_nen nvarchar(max),
    str_straatnaam_ptt nvarchar(max),
    str_wijkcode int,
    str_zone int
)
GO
create table Subcentrales (
    sub_actief int,
    sub_bdr_id int,
    sub_creator nvarchar(max),
    sub_email nvarchar(max),
    sub_identificatie nvarchar(max),
    sub_omschrijving nvarchar(max),
    sub_paswoord nvarchar(max),
    sub_telefoon nvarchar(max),
    sub_tosid nvarchar(max)
)
GO
create table TaxisNet (
    tax_actief int,
    tax_bedrijfsnaam nvarchar(max),
    tax_email_centrale nvarchar(max),
    tax_land nvarchar(max),
    tax_methode nvarchar(max),
    tax_postcode nvarchar(max),
    tax_provincie nvarchar(max),
    tax_soap_adres nvarchar(max),
    tax_stad nvarchar(max),
    tax_subcentrale nvarchar(max),
    tax_target int,
    tax_tel_centrale nvarchar(max),
    tax_type int,
    tax_vervaldatum datetime
)
GO
create table TaxisnetClient (
    tcl_actief int,
    tcl_debiteur int,
    tcl_filter nvarchar(max),
    tcl_sleutel nvarchar(max),
    tcl_tariefcode int,
    tcl_tekst nvarchar(max),
    tcl_tekst_type int
)
GO
create table Terminals (
    ter_id int identity(1,1),
    ter_actief int,
    ter_apparaatcode nvarchar(max),
    ter_chauffeur int,
    ter_code nvarchar(max),
    ter_debiteur int,
    ter_inlognaam nvarchar(max),
    ter_paswoord nvarchar(max),
    ter_token nvarchar(max),
    ter_wagen int
)
GO
create table Tokens (
    tok_token nvarchar(max)
)
GO
create table Transacties (
    tra_chauffeur int,
    tra_code int,
    tra_gebruiker nvarchar(max),
    tra_opmerking nvarchar(max),
    tra_rit int,
    tra_ritstaat int,
    tra_wagen int
)
GO
create table Wagens (
    wag_id int identity(1,1),
    wag_actief int,
    wag_apk datetime,
    wag_apk_datum datetime,
    wag_bct_activering datetime,
    wag_bct_identificatie nvarchar(max),
    wag_bct_keuring datetime,
    wag_bdr_id int,
    wag_dat_id int,
    wag_gps int,
    wag_imei nvarchar(max),
    wag_kenteken nvarchar(max),
    wag_lopers int,
    wag_merk nvarchar(max),
    wag_model nvarchar(max),
    wag_omschrijving nvarchar(max),
    wag_rollers int,
    wag_taxameter_keuring datetime,
    wag_taxis int,
    wag_type nvarchar(max),
    wag_vergunning datetime,
    wag_zoeker nvarchar(max)
)
GO
create table WagenSoorten (
    wso_id nvarchar(max),
    wso_omschrijving nvarchar(max)
)
GO
create table zwartelijst (
    zwa_datum datetime,
    zwa_sleutel nvarchar(max)
)
GO
create table Skype (
    SkypeNumber nvarchar(max),
    SkypeResultByte int,
    SkypeRitnummer int
)
GO
create procedure proc_routestatus_controle @WAGEN int as
update Ritstaten set lsn_route = isnull((select min(pla_route) from Planning where pla_wagen = @WAGEN and pla_status in ('T', 'K', 'R') and pla_route > 0), 0)
where lsn_status = 0 and lsn_wag_id = @WAGEN
GO
create procedure BIJWERKENLSN @LSN int, @BDR int as
update Ritstaten set lsn_ritten = (select count(*) from Planning where pla_lsn = @LSN), lsn_pauze = (select count(*) from Pauzes where pau_lsn_id = @LSN)
where lsn_id = @LSN and lsn_bdr_id = @BDR
GO
