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
