-- Test data, loaded through the SQL Server stand-in after the schema. Trips and driver sheets
-- get their ids in the order they are inserted here (Planning 1-8, Ritstaten 1-2).
insert into Constanten (con_bdr_id, con_iphone_chf, con_iphone_zone, con_aanvraag_verzenden) values (1, 1, 0, 1);
GO
insert into Terminals (ter_code, ter_inlognaam, ter_paswoord, ter_actief, ter_wagen, ter_chauffeur, ter_debiteur) values ('12', '4712', 'secret', 1, 101, 201, 0);
GO
insert into Wagens (wag_id, wag_bdr_id, wag_taxis, wag_imei, wag_actief, wag_dat_id, wag_gps, wag_omschrijving, wag_kenteken, wag_model, wag_merk, wag_type, wag_bct_identificatie, wag_apk, wag_vergunning, wag_apk_datum, wag_taxameter_keuring, wag_bct_keuring, wag_bct_activering, wag_lopers, wag_rollers)
  values (101, 1, 12, '356938035643809', 1, 0, 1, 'Mercedes E', '12-ABC-3', 'E 220', 'Mercedes-Benz', 'T', 'BCT-101', '2027-03-01', '2028-01-01', '2027-03-01', '2027-06-01', '2027-06-01', '2024-06-01', 4, 0);
insert into Wagens (wag_id, wag_bdr_id, wag_taxis, wag_imei, wag_actief, wag_dat_id, wag_gps, wag_omschrijving, wag_kenteken, wag_model, wag_merk, wag_type, wag_bct_identificatie, wag_apk, wag_vergunning, wag_apk_datum, wag_taxameter_keuring, wag_bct_keuring, wag_bct_activering, wag_lopers, wag_rollers)
  values (102, 1, 801, '356938035643810', 1, 0, 1, 'Toyota Prius', '34-XYZ-5', 'Prius', 'Toyota', 'T', 'BCT-102', '2027-04-01', '2028-01-01', '2027-04-01', '2027-06-01', '2027-06-01', '2024-06-01', 4, 1);
insert into Wagens (wag_id, wag_bdr_id, wag_taxis, wag_imei, wag_actief, wag_dat_id, wag_gps, wag_omschrijving, wag_kenteken, wag_model, wag_merk, wag_type, wag_bct_identificatie, wag_apk, wag_vergunning, wag_apk_datum, wag_taxameter_keuring, wag_bct_keuring, wag_bct_activering, wag_lopers, wag_rollers)
  values (103, 1, 803, '356938035643811', 1, 0, 1, 'Skoda Octavia', '56-DEF-7', 'Octavia', 'Skoda', 'T', 'BCT-103', '2027-05-01', '2028-01-01', '2027-05-01', '2027-06-01', '2027-06-01', '2024-06-01', 4, 0);
GO
insert into Chauffeurs (chf_id, chf_bdr_id, chf_taxis, chf_actief, chf_naam, chf_voornaam, chf_zoeknaam) values (201, 1, 4711, 1, 'Jansen', 'Piet', 'JANSEN');
insert into Chauffeurs (chf_id, chf_bdr_id, chf_taxis, chf_actief, chf_naam, chf_voornaam, chf_zoeknaam) values (202, 1, 5001, 1, 'de Vries', 'Anna', 'VRIES');
insert into Chauffeurs (chf_id, chf_bdr_id, chf_taxis, chf_actief, chf_naam, chf_voornaam, chf_zoeknaam) values (203, 1, 6001, 1, 'Bakker', 'Jan', 'BAKKER');
GO
update Constanten set con_contant = 301, con_tarief = 7 where con_bdr_id = 1;
insert into ExterneBronnen (ebr_code) values ('PARTNER1');
insert into TaxisnetClient (tcl_sleutel, tcl_actief, tcl_debiteur, tcl_filter, tcl_tariefcode, tcl_tekst, tcl_tekst_type) values ('TN-KEY-1', 1, 302, 'NET', 8, 'Rit ontvangen', 0);
insert into zwartelijst (zwa_sleutel, zwa_datum) values ('999000111', '2020-01-01');
GO
insert into Reizigers (rei_id, rei_bdr_id, rei_naam, rei_voornaam, rei_taxis, rei_primair, rei_actief) values (301, 1, 'Contant', '', 0, 0, 1);
insert into Reizigers (rei_id, rei_bdr_id, rei_naam, rei_voornaam, rei_taxis, rei_primair, rei_actief) values (302, 1, 'de Boer', 'Kees', 77, 401, 1);
insert into Adressen (adr_id, adr_rei_id, adr_straat, adr_huisnummer, adr_toevoeging, adr_postcode, adr_stad, adr_land) values (401, 302, 'Damrak', '5', 'A', '1012 LG', 'Amsterdam', 'NL');
insert into Reizigers (rei_id, rei_bdr_id, rei_naam, rei_voornaam, rei_taxis, rei_primair, rei_actief) values (303, 1, 'Smit', 'Anouk', 79, 402, 1);
insert into Adressen (adr_id, adr_rei_id, adr_straat, adr_huisnummer, adr_toevoeging, adr_postcode, adr_stad, adr_land) values (402, 303, 'Spaarne', '1', '', '2011 CL', 'Haarlem', 'NL');
GO
insert into portaal (por_id, por_inlogcode, por_paswoord, por_actief, por_leerling, por_bedrijf) values (1, '4712', 'secret', 1, 302, 1);
insert into Dossiers (dos_id, dos_debiteur, dos_bdr_id, dos_omschrijving, dos_status, dos_status_planning, dos_aanmaakdatum, dos_sluitverwacht, dos_sluitdatum, dos_betalende,
  dos_betalende_naam, dos_betalende_voornaam, dos_betalende_adres, dos_betalende_huisnummer, dos_betalende_postcode, dos_betalende_stad, dos_betalende_land, dos_budget, dos_realisatie, dos_sub_omschrijving)
  values (501, 302, 1, 'Schoolvervoer', 0, 1, '2026-09-01', '2027-07-01', '2027-07-15', 302, 'de Boer', 'Kees', 'Damrak', '5', '1012 LG', 'Amsterdam', 'NL', 2500.00, 812.50, 'Schooljaar 2026');
insert into Dossiers (dos_id, dos_debiteur, dos_bdr_id, dos_omschrijving, dos_status, dos_status_planning, dos_aanmaakdatum, dos_sluitverwacht, dos_sluitdatum) values (502, 303, 1, 'Dagbesteding', 0, 1, '2026-09-01', '2027-07-01', '2027-07-15');
GO
insert into Planning (pla_bdr_id, pla_status, pla_taxis, pla_extern_ritnummer, pla_eigenaar, pla_opmerking) values (1, 'W', 12, 9001, '501', '');
insert into Planning (pla_bdr_id, pla_status, pla_taxis, pla_extern_ritnummer, pla_eigenaar, pla_opmerking) values (1, 'W', 12, 9002, '000', '');
insert into Planning (pla_bdr_id, pla_status, pla_taxis, pla_extern_ritnummer, pla_eigenaar, pla_opmerking) values (1, 'K', 12, 9003, '000', '');
GO
insert into Bedrijven (bdr_id, bdr_bedrijfsnaam, bdr_straat, bdr_huisnummer, bdr_postcode, bdr_stad, bdr_btwnummer, bdr_telefoon, bdr_email, bdr_kvk) values (1, 'Taxi Centrale Garvolio', 'Stationsplein', '1', '1012 AB', 'Amsterdam', 'NL001234567B01', '0201112233', 'info@taxi.example', '12345678');
insert into Ritstaten (lsn_bdr_id, lsn_wag_id, lsn_chf_id, lsn_status, lsn_aanvang, lsn_route, lsn_actie, lsn_rit) values (1, 101, 201, 0, '2026-12-20 06:00', 0, 'B', 0);
insert into Ritstaten (lsn_bdr_id, lsn_wag_id, lsn_chf_id, lsn_status, lsn_aanvang, lsn_route, lsn_actie, lsn_rit, lsn_kilometerstand_einde) values (1, 102, 202, 0, '2026-12-20 06:30', 0, 'B', 0, 5230);
insert into Planning (pla_bdr_id, pla_extern_ritnummer, pla_datum, pla_tijdstip, pla_tijdstip_bestemmen, pla_tijdstip_vrijmelden,
  pla_ophstraat, pla_ophnummer, pla_ophnummertoe, pla_ophpostcode, pla_ophstad, pla_besstraat, pla_bestnummer, pla_bestnummertoe, pla_bestpostcode, pla_beststad,
  pla_opmerking, pla_lopers, pla_rollers, pla_rolstoel, pla_soortvervoer, pla_soortwagen, pla_naam_reiziger, pla_totaal, pla_btw, pla_btw_perc, pla_netto,
  pla_pasnummer, pla_odo_start, pla_odo_stop, pla_status, pla_planning, pla_planning_taxis, pla_planning_chauffeur, pla_route, pla_van, pla_naar,
  pla_eigenaar, pla_lsn, pla_wagen, pla_chauffeur, pla_taxis, pla_reiziger, pla_soap_status)
values (1, 9010, '2026-12-20', '2026-12-20 09:00', '2026-12-20 09:05', '2026-12-20 09:30',
  'Dam', '1', '', '1012 JS', 'Amsterdam', 'Coolsingel', '40', null, '3011 AD', 'Rotterdam',
  'Graag bellen', 0, 0, 0, 'P', 'T', 'Kees de Boer', 121.00, 21.00, 21, 100.00,
  '', 1000, 1075, 'V', 0, 0, 0, 0, 0, 0,
  '000', 1, 101, 201, 12, 301, 13);
GO
update Planning set pla_mut = 1 where pla_extern_ritnummer = 9010;
insert into Planning (pla_bdr_id, pla_extern_ritnummer, pla_datum, pla_tijdstip, pla_status, pla_mut, pla_wagen, pla_lsn, pla_route, pla_van, pla_naar, pla_ophstraat, pla_ophstad, pla_taxis, pla_eigenaar, pla_reiziger)
  values (1, 9011, '2026-12-20 11:00', '2026-12-20 11:00', 'V', 1, 101, 1, 1, 0, 0, 'Spui', 'Den Haag', 12, '000', 302);
insert into Planning (pla_bdr_id, pla_extern_ritnummer, pla_datum, pla_tijdstip, pla_status, pla_mut, pla_wagen, pla_planning, pla_lsn, pla_ophstraat, pla_ophstad, pla_taxis, pla_eigenaar)
  values (1, 9012, '2026-12-21 08:00', '2026-12-21 08:00', 'W', 1, 0, 101, 0, 'Stationshal', 'Utrecht', 12, '000');
GO
insert into Coupons (cou_referentie, cou_actief, cou_vervaldatum) values ('TB-100', 1, '2030-01-01');
insert into Coupons (cou_referentie, cou_actief, cou_vervaldatum) values ('TB-OLD', 1, '2020-01-01');
insert into Planning (pla_bdr_id, pla_extern_ritnummer, pla_datum, pla_status, pla_mut, pla_wagen, pla_lsn, pla_ophstraat, pla_ophstad, pla_taxis, pla_eigenaar, pla_van)
  values (1, 9013, '2026-12-20 12:00', 'T', 1, 102, 2, 'Spui', 'Den Haag', 12, '000', 0);
insert into Planning (pla_bdr_id, pla_extern_ritnummer, pla_datum, pla_status, pla_mut, pla_wagen, pla_lsn, pla_ophstraat, pla_ophstad, pla_taxis, pla_eigenaar, pla_van)
  values (1, 9014, '2026-12-20 13:00', 'T', 1, 102, 2, 'Dam', 'Amsterdam', 12, '000', 0);
GO
insert into WagenSoorten (wso_id, wso_omschrijving) values ('T', 'Taxi');
insert into WagenSoorten (wso_id, wso_omschrijving) values ('B', 'Rolstoelbus');
insert into TaxisNet (tax_bedrijfsnaam, tax_stad, tax_postcode, tax_provincie, tax_land, tax_target, tax_actief, tax_vervaldatum, tax_type, tax_tel_centrale, tax_email_centrale, tax_soap_adres, tax_subcentrale, tax_methode)
  values ('Taxi Amsterdam', 'Amsterdam', '1017 AA', 'Noord-Holland', 'NL', 0, 1, '2030-01-01', 1, '0206777777', 'info@tca.example', 'http://127.0.0.1:8080/Garvolio.asmx', '1', '1');
insert into TaxisNet (tax_bedrijfsnaam, tax_stad, tax_postcode, tax_provincie, tax_land, tax_target, tax_actief, tax_vervaldatum, tax_type, tax_tel_centrale, tax_email_centrale, tax_soap_adres, tax_subcentrale, tax_methode)
  values ('Taxi Utrecht', 'Utrecht', '3511 AA', 'Utrecht', 'NL', 0, 1, '2030-01-01', 2, '0302300400', 'info@tcu.example', 'http://127.0.0.1:8080/Garvolio.asmx', '0', '2');
insert into TaxisNet (tax_bedrijfsnaam, tax_stad, tax_postcode, tax_provincie, tax_land, tax_target, tax_actief, tax_vervaldatum, tax_type, tax_tel_centrale, tax_email_centrale, tax_soap_adres, tax_subcentrale, tax_methode)
  values ('Taxi Rotterdam', 'Rotterdam', '3011 AA', 'Zuid-Holland', 'NL', 0, 1, '2020-01-01', 2, '0104626060', 'info@rtc.example', '', '0', '1');
insert into TaxisNet (tax_bedrijfsnaam, tax_stad, tax_postcode, tax_provincie, tax_land, tax_target, tax_actief, tax_vervaldatum, tax_type, tax_tel_centrale, tax_email_centrale, tax_soap_adres, tax_subcentrale, tax_methode)
  values ('Taxi Brussel', 'Brussel', 'B-1000', 'Brussel', 'BE', 0, 1, '2030-01-01', 1, '022682020', 'info@tbx.example', '', '0', '1');
GO
update Constanten set con_mobile_actief = 1, con_mobile_start = '1900-01-01 07:30', con_mobile_eindtijd = '1900-01-01 23:15' where con_bdr_id = 1;
insert into Nieuwsberichten (nie_bericht, nie_code, nie_datum, nie_actief, nie_tos) values ('Winterdienst actief', 1, '2026-12-01', 1, 'FFFFFFFFFF');
insert into Nieuwsberichten (nie_bericht, nie_code, nie_datum, nie_actief, nie_tos) values ('Kerstrooster staat online', 2, '2026-12-10', 1, 'FFFFFFFFFF');
insert into Nieuwsberichten (nie_bericht, nie_code, nie_datum, nie_actief, nie_tos) values ('Nieuwe tarieven', 3, '2026-12-12', 1, 'TOS-1');
insert into Grootboeken (gro_bdr_id, gro_actief, gro_grootboek, gro_omschrijving, gro_zoeker) values (1, 1, '8000', 'Omzet taxi', 'OMZET');
insert into Grootboeken (gro_bdr_id, gro_actief, gro_grootboek, gro_omschrijving, gro_zoeker) values (1, 1, '8100', 'Omzet zorgvervoer', 'ZORG');
insert into Grootboeken (gro_bdr_id, gro_actief, gro_grootboek, gro_omschrijving, gro_zoeker) values (1, 0, '8900', 'Vervallen', 'OUD');
insert into BedrijfsTarieven (bta_bdr_id, bta_actief, bta_omschrijving, bta_bedrag, bta_extra, bta_km_grens, bta_soort, bta_iata, bta_stad) values (1, 1, 'Schiphol vast', 49.50, 5.00, 25, 1, 1, 'Schiphol');
insert into BedrijfsTarieven (bta_bdr_id, bta_actief, bta_omschrijving, bta_bedrag, bta_extra, bta_km_grens, bta_soort, bta_iata, bta_stad) values (1, 1, 'Stadsrit', 12.00, 0, 5, 2, null, 'Amsterdam');
insert into BedrijfsTarieven (bta_bdr_id, bta_actief, bta_omschrijving, bta_bedrag, bta_extra, bta_km_grens, bta_soort, bta_iata, bta_stad) values (1, 0, 'Vervallen', 10.00, 0, 5, 2, 0, 'Amsterdam');
insert into BedrijfsTarieven (bta_bdr_id, bta_actief, bta_omschrijving, bta_bedrag, bta_extra, bta_km_grens, bta_soort, bta_iata, bta_stad) values (2, 1, 'Ander bedrijf', 11.00, 0, 5, 2, 0, 'Utrecht');
insert into Straten (str_wijkcode, str_lettercombinatie, str_huisnr_van, str_huisnr_tm, str_reeksindicatie, str_straatnaam, str_straatnaam_ptt, str_straatnaam_nen, str_plaatsnaam, str_plaatsnaam_ptt, str_gemeentenaam, str_gemeentecode, str_cebucocode, str_provincienaam, str_zone)
  values (1012, 'JS', 1, 25, '1', 'Dam', 'DAM', 'Dam', 'Amsterdam', 'AMSTERDAM', 'Amsterdam', 363, 1, 'Noord-Holland', 4);
insert into ESVGebruikers (ege_inlognaam, ege_wachtwoord, ege_actief, ege_deb_id) values ('esv1', 'esvpw', 1, 302);
GO
insert into BerichtenBox (bbo_wag_id, bbo_datum, bbo_pakket, bbo_actie, bbo_verwerkt) values (101, '2026-12-20 08:00', 'Graag naar Schiphol', 98, 0);
insert into BerichtenBox (bbo_wag_id, bbo_datum, bbo_pakket, bbo_actie, bbo_verwerkt) values (101, '2026-12-20 08:05', 'Rit 5 vervalt', 99, 0);
insert into BerichtenBox (bbo_wag_id, bbo_datum, bbo_pakket, bbo_actie, bbo_verwerkt) values (102, '2026-12-20 08:06', 'Andere wagen', 98, 0);
insert into Coupons (cou_referentie, cou_actief, cou_vervaldatum) values ('TB-200', 1, '2030-01-01');
update Planning set pla_soortrit = 'S' where pla_extern_ritnummer = 9011;
update Reizigers set rei_bsn = '1234 56782', rei_gebdatum = '1950-04-02' where rei_id = 302;
GO
