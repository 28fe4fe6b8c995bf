-- Test data, loaded through the SQL Server stand-in after the schema.
insert into Constanten (con_bdr_id, con_iphone_chf, con_iphone_zone, con_aanvraag_verzenden) values (1, 1, 0, 0);
GO
insert into Terminals (ter_code, ter_inlognaam, ter_paswoord, ter_actief, ter_wagen, ter_chauffeur, ter_debiteur) values ('12', '4712', 'secret', 1, 101, 201, 0);
GO
insert into Wagens (wag_id, wag_bdr_id, wag_taxis, wag_imei, wag_actief, wag_dat_id, wag_gps, wag_omschrijving, wag_kenteken) values (101, 1, 12, '356938035643809', 1, 0, 1, 'Mercedes E', '12-ABC-3');
insert into Wagens (wag_id, wag_bdr_id, wag_taxis, wag_imei, wag_actief, wag_dat_id, wag_gps, wag_omschrijving, wag_kenteken) values (102, 1, 801, '356938035643810', 1, 0, 1, 'Toyota Prius', '34-XYZ-5');
GO
insert into Chauffeurs (chf_id, chf_bdr_id, chf_taxis, chf_actief, chf_naam, chf_voornaam, chf_zoeknaam) values (201, 1, 4711, 1, 'Jansen', 'Piet', 'JANSEN');
insert into Chauffeurs (chf_id, chf_bdr_id, chf_taxis, chf_actief, chf_naam, chf_voornaam, chf_zoeknaam) values (202, 1, 5001, 1, 'de Vries', 'Anna', 'VRIES');
GO
update Constanten set con_contant = 301, con_tarief = 7 where con_bdr_id = 1;
insert into ExterneBronnen (ebr_code) values ('PARTNER1');
insert into TaxisnetClient (tcl_sleutel, tcl_actief, tcl_debiteur, tcl_filter, tcl_tariefcode, tcl_tekst, tcl_tekst_type) values ('TN-KEY-1', 1, 302, 'NET', 8, 'Rit ontvangen', 0);
insert into zwartelijst (zwa_sleutel, zwa_datum) values ('999000111', '2020-01-01');
GO
insert into Reizigers (rei_id, rei_bdr_id, rei_naam, rei_voornaam, rei_taxis, rei_primair, rei_actief) values (301, 1, 'Contant', '', 0, 0, 1);
insert into Reizigers (rei_id, rei_bdr_id, rei_naam, rei_voornaam, rei_taxis, rei_primair, rei_actief) values (302, 1, 'de Boer', 'Kees', 77, 401, 1);
insert into Adressen (adr_id, adr_rei_id, adr_straat, adr_huisnummer, adr_toevoeging, adr_postcode, adr_stad, adr_land) values (401, 302, 'Damrak', '5', 'A', '1012 LG', 'Amsterdam', 'NL');
GO
insert into portaal (por_id, por_inlogcode, por_paswoord, por_actief, por_leerling, por_bedrijf) values (1, '4712', 'secret', 1, 302, 1);
insert into Dossiers (dos_id, dos_debiteur, dos_bdr_id, dos_omschrijving, dos_status) values (501, 302, 1, 'Schoolvervoer', 0);
GO
insert into Planning (pla_id, pla_bdr_id, pla_status, pla_taxis, pla_extern_ritnummer, pla_eigenaar, pla_opmerking) values (601, 1, 'W', 12, 9001, '000', '');
insert into Planning (pla_id, pla_bdr_id, pla_status, pla_taxis, pla_extern_ritnummer, pla_eigenaar, pla_opmerking) values (602, 1, 'W', 12, 9002, '000', '');
insert into Planning (pla_id, pla_bdr_id, pla_status, pla_taxis, pla_extern_ritnummer, pla_eigenaar, pla_opmerking) values (603, 1, 'K', 12, 9003, '000', '');
GO
