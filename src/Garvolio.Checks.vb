Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.Server
Imports System.Web


Partial Public Class Garvolio
	Inherits System.Web.Services.WebService

	''' <summary>
	''' Finds active travellers by BSN or by birth date plus postcode. A first query counts the
	''' matches to size the array, and a second query reads the rows. A failure in the count query
	''' comes back as a one-element array with Resultcode -1. A failure in the row query has no
	''' Catch here, so it reaches the caller.
	''' </summary>
	Private Function CheckESVRelationInfo(ByVal isok As Boolean, ByVal Logincode As String, ByVal Password As String, ByVal BirthDate As Date, ByVal Zip As String, ByVal BSN As String) As GarvolioESVRelation()
		Dim xArray() As GarvolioESVRelation
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String
		Dim Aantal As Integer

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			' Rei_bsn > '' leaves out empty and NULL BSNs, so a traveller with a blank BSN can
			' match only through the birth date and postcode branch. Spaces are stripped on both
			' sides, so "1234 AB" matches "1234AB". The rei_actief test applies to both branches.
			SQLString = "SELECT count(*) as Aantal " & _
						"from reizigers inner join Adressen on adr_id=rei_primair " & _
						"where (((Rei_bsn > '') and (replace(rei_bsn,' ','') = replace(@bsn,' ',''))) " & _
						"or ((rei_gebdatum = @gebdatum) AND (replace(adr_postcode,' ','')= replace(@postcode,' ','') ))) " & _
						"and rei_actief=1"
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@bsn", If(BSN, ""))
			sqlcmd.Parameters.AddWithValue("@gebdatum", BirthDate)
			sqlcmd.Parameters.AddWithValue("@postcode", If(Zip, ""))
			' With Option Strict Off, the Object that ExecuteScalar returns converts to Integer
			' implicitly.
			Aantal = sqlcmd.ExecuteScalar
		Catch ex As Exception
			' ReDim Preserve on an array that was never sized creates a new one-element array.
			ReDim Preserve xArray(0)
			xArray(0).Resultcode = -1
			xArray(0).ResultMessage = ex.Message
			Return xArray
		Finally
			dbConnection.Close()
		End Try

		' isok is tested only after the count query has run, so the database is read even when the
		' caller gets the -1 entry.
		If Not isok Then
			ReDim Preserve xArray(0)
			xArray(0).Resultcode = -1
			xArray(0).ResultMessage = "NO RELATIONS FOUND"
			Return xArray
		Else
			' With Aantal = 0 the bounds are 0 To -1, which gives an empty array, so no match
			' returns zero elements rather than an error entry. With Aantal = 3 the indexes run
			' from 0 to 2.
			ReDim Preserve xArray(0 To Aantal - 1)
			Try
				dbConnection.ConnectionString = BuildServiceConnectionString()
				SQLString = "select isnull(rei_id,0) As Sleutel, isnull(rei_taxis,0) As Nummer, ISNULL(rei_voornaam,'') As Voornaam, ISNULL(rei_tussenvoegsel,'') As Tussenvoegsel,"
				SQLString = SQLString & "ISNULL(rei_naam,'') As Naam, ISNULL(rei_aanhefnaam,'') As Aanhefnaam, isnull(rei_bsn,'') As BSN, ISNULL(rei_gebdatum,0) As Geboortedatum,"
				SQLString = SQLString & "ISNULL(adr_straat,'') as Straat, ISNULL(adr_huisnummer,'') As Huisnummer, ISNULL(adr_toevoeging,'') As Toevoeging,"
				SQLString = SQLString & "ISNULL(adr_postcode,'') As Postcode, ISNULL(adr_stad,'') As Stad, ISNULL(adr_land,'') As Land,"
				SQLString = SQLString & "ISNULL(adr_telefoon,'') as Telefoon, ISNULL(adr_gsm,'') as Mobiel, isnull(rei_rolstoel,0) As Rolstoel, isnull(rei_combineren,0) as Combineren "
				' This WHERE clause repeats the count query above. The two must stay identical, or
				' the preallocated size and the rows read will disagree.
				SQLString = SQLString & "from reizigers inner join Adressen on adr_id=rei_primair where (((Rei_bsn > '') and (replace(rei_bsn,' ','') = replace(@bsn,' ',''))) " & _
										"or ((rei_gebdatum = @gebdatum) AND (replace(adr_postcode,' ','')= replace(@postcode,' ','') ))) " & _
										"and rei_actief=1"
				dbConnection.Open()
				sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
				sqlcmd.Parameters.AddWithValue("@bsn", If(BSN, ""))
				sqlcmd.Parameters.AddWithValue("@gebdatum", BirthDate)
				sqlcmd.Parameters.AddWithValue("@postcode", If(Zip, ""))
				Dim dbReader As SqlClient.SqlDataReader
				dbReader = sqlcmd.ExecuteReader
				Dim Row As Integer = 0
				' Each column is read by position, so the SELECT list order must match the order
				' of these assignments. The ISNULL wrappers keep DBNull out of the fields.
				While dbReader.Read()
					' Rows that appear between the count and this read grow the array one element
					' at a time.
					If Row > UBound(xArray) Then ReDim Preserve xArray(Row)
					xArray(Row).Sleutel = dbReader.Item(0)
					xArray(Row).Nummer = dbReader.Item(1)
					xArray(Row).Voornaam = dbReader.Item(2)
					xArray(Row).Tussenvoegsel = dbReader.Item(3)
					xArray(Row).Naam = dbReader.Item(4)
					xArray(Row).Aanhefnaam = dbReader.Item(5)
					xArray(Row).BSN = dbReader.Item(6)
					xArray(Row).Geboortedatum = dbReader.Item(7)
					xArray(Row).Straat = dbReader.Item(8)
					xArray(Row).Huisnummer = dbReader.Item(9)
					xArray(Row).Toevoeging = dbReader.Item(10)
					xArray(Row).Postcode = dbReader.Item(11)
					xArray(Row).Stad = dbReader.Item(12)
					xArray(Row).Land = dbReader.Item(13)
					xArray(Row).Telefoon = dbReader.Item(14)
					xArray(Row).Mobiel = dbReader.Item(15)
					xArray(Row).Rolstoel = dbReader.Item(16)
					xArray(Row).Combineren = dbReader.Item(17)
					xArray(Row).Resultcode = 0
					xArray(Row).ResultMessage = "SUCCESS"
					Row = Row + 1
				End While
				dbReader.Close()
				Return xArray
			Finally
				dbConnection.Close()
			End Try
		End If
	End Function

	''' <summary>
	''' Returns the airports for one country code, sorted by description, with the same
	''' count-then-read pattern as CheckESVRelationInfo. Neither query has a Catch, so database
	''' errors reach the caller. A false isok gives a single "USER NOT FOUND" entry with resultcode
	''' -1.
	''' </summary>
	Private Function CheckAirportsInfo(ByVal isok As Boolean, ByVal country As String) As GarvolioAirport()
		Dim xArray() As GarvolioAirport
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String
		Dim Aantal As Integer

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select count(*) as Aantal From Luchthavens where Air_lan_alpha2=@land"
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@land", If(country, ""))
			' This count sets the array size. The reader below can still grow the array if more
			' rows arrive.
			Aantal = sqlcmd.ExecuteScalar
		Finally
			dbConnection.Close()
		End Try
		If Not isok Then
			ReDim Preserve xArray(0)
			xArray(0).resultcode = -1
			xArray(0).resultmessage = "USER NOT FOUND"
			Return xArray
		Else
			' Zero airports give an empty array, not an error entry.
			ReDim Preserve xArray(0 To Aantal - 1)
			Try
				dbConnection.ConnectionString = BuildServiceConnectionString()
				' The columns come back unnamed and are read by index, so the select order must
				' stay IATA, ICAO, description, country.
				SQLString = "select isnull(Air_iata,''), isnull(Air_icao,''), isnull(Air_omschrijving,''), isnull(Air_lan_alpha2,'') from luchthavens where Air_lan_alpha2=@land order by Air_omschrijving"
				dbConnection.Open()
				sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
				sqlcmd.Parameters.AddWithValue("@land", If(country, ""))
				Dim dbReader As SqlClient.SqlDataReader
				dbReader = sqlcmd. _
				   ExecuteReader
				Dim Row As Integer = 0
				While dbReader.Read()
					If Row > UBound(xArray) Then ReDim Preserve xArray(Row)
					xArray(Row).Air_iata = dbReader.Item(0)
					xArray(Row).Air_icao = dbReader.Item(1)
					xArray(Row).Air_omschrijving = dbReader.Item(2)
					xArray(Row).Air_lan_alpha2 = dbReader.Item(3)
					xArray(Row).resultcode = 0
					xArray(Row).resultmessage = "SUCCESS"
					Row = Row + 1
				End While
				dbReader.Close()
				Return xArray
			Finally
				dbConnection.Close()
			End Try
		End If
	End Function

	''' <summary>
	''' Loads the partner settings that InsertGarvolioTripToCentrale uses for the traveller
	''' fallback, filter, tariff and message. Unlike CheckGarvolioKey, it does not filter on
	''' tcl_actief, which is why the caller runs the key check first. When no row matches, the
	''' object keeps its values from New, and Resultcode and ResultMessage are never set to success.
	''' </summary>
	Private Function GetGarvolioTaxisnetClientKey(ByVal TaxisnetClientKey As String) As GarvolioTaxisnetClient
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim xGarvolioTaxisnetClient As New GarvolioTaxisnetClient

		Try
			Dim SQLString As String
			dbConnection.ConnectionString = BuildServiceConnectionString()
			' TOP 1 has no ORDER BY, so if a key occurs twice the server decides which row is
			' returned. Through ISNULL, a NULL tcl_tekst_type reads as 0, and the insert then
			' replaces its message with tcl_tekst.
			SQLString = "select TOP 1 isnull(tcl_debiteur,0), isnull(tcl_sleutel,'')," &
					" isnull(tcl_filter,''), isnull(tcl_tariefcode,0), isnull(tcl_tekst,''), isnull(tcl_tekst_type,0) " &
				"From TaxisnetClient where tcl_sleutel = @sleutel"
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@sleutel", If(TaxisnetClientKey, ""))
			Dim dbReader As SqlClient.SqlDataReader
			dbReader = sqlcmd.ExecuteReader
			Do While dbReader.Read()
				xGarvolioTaxisnetClient.tcl_debiteur = dbReader.Item(0)
				xGarvolioTaxisnetClient.tcl_sleutel = dbReader.Item(1)
				xGarvolioTaxisnetClient.tcl_filter = dbReader.Item(2)
				xGarvolioTaxisnetClient.tcl_tariefcode = dbReader.Item(3)
				xGarvolioTaxisnetClient.tcl_tekst = dbReader.Item(4)
				xGarvolioTaxisnetClient.tcl_tekst_type = dbReader.Item(5)

				xGarvolioTaxisnetClient.Resultcode = 0
				xGarvolioTaxisnetClient.ResultMessage = "SUCCESS"
			Loop
			dbReader.Close()
			Return xGarvolioTaxisnetClient
		Finally
			dbConnection.Close()
		End Try
	End Function

	''' <summary>
	''' Returns True when at least one active coupon with this reference has not expired.
	''' getdate()-1 is exactly one day earlier, so a coupon that expired less than 24 hours ago
	''' still passes. For example, at 10:00 a coupon expiring at 11:00 the previous day counts.
	''' </summary>
	Private Function CheckTaxibon(ByVal Taxibon As String) As Boolean
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select count(*) as Aantal From Coupons where " &
						"cou_actief=1 AND cou_referentie = @referentie AND " &
						"(cou_vervaldatum > (getdate()-1)) "
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@referentie", If(Taxibon, ""))
			Return CInt(sqlcmd.ExecuteScalar) > 0
		Finally
			dbConnection.Close()
		End Try
	End Function

	''' <summary>
	''' Matches an active portal login on exact code and password and returns its debtor, user id
	''' and company. All three stay 0 when no row matches. A matched row with NULL columns also
	''' yields 0 through ISNULL. With several matches, TOP 1 keeps only one.
	''' </summary>
	Private Function CheckDebiteurFromPortaal(ByVal Inlogcode As String, ByVal Paswoord As String) As GarvolioPortaal
		Dim dbConnection As New SqlClient.SqlConnection
		Dim xGarvolioPortaal As GarvolioPortaal
		xGarvolioPortaal.Debiteur = 0
		xGarvolioPortaal.Gebruiker = 0
		xGarvolioPortaal.Bedrijf = 0

		Try
			Dim SQLString As String
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select TOP 1 isnull(por_leerling,0), isnull(por_id,0), isnull(por_bedrijf,0) " &
				"From portaal where por_actief=1 AND por_inlogcode=@inlogcode AND por_paswoord = @paswoord"
			dbConnection.Open()
			Dim sqlcmd As New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@inlogcode", If(Inlogcode, ""))
			sqlcmd.Parameters.AddWithValue("@paswoord", If(Paswoord, ""))
			Dim dbReader As SqlClient.SqlDataReader
			dbReader = sqlcmd.ExecuteReader
			Do While dbReader.Read()
				xGarvolioPortaal.Debiteur = dbReader.Item(0)
				xGarvolioPortaal.Gebruiker = dbReader.Item(1)
				xGarvolioPortaal.Bedrijf = dbReader.Item(2)
			Loop
			dbReader.Close()
			Return xGarvolioPortaal
		Finally
			dbConnection.Close()
		End Try
	End Function

	''' <summary>
	''' Returns True when a dossier with this id belongs to the given debtor. Both arguments are
	''' Integers, so they go into the SQL text as digits rather than as parameters.
	''' </summary>
	Private Function CheckDossier(ByVal DossierID As Integer, ByVal Eigenaar As Integer) As Boolean
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select count(*) as Aantal From dossiers where " &
						"dos_debiteur=" & Eigenaar & " AND dos_id = " & DossierID
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			Return CInt(sqlcmd.ExecuteScalar) > 0
		Finally
			dbConnection.Close()
		End Try
	End Function

	''' <summary>
	''' Returns True only for a trip of this owner that is still in status W and has a nonzero
	''' pla_taxis. InitGarvolioPlanning sets status W but pla_taxis 0, so a row stored with those
	''' defaults fails here until pla_taxis is filled.
	''' </summary>
	Private Function CheckTrip(ByVal TripID As Integer, ByVal Eigenaar As String) As Boolean
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select count(*) as Aantal From Planning where " &
						"pla_eigenaar=@eigenaar AND pla_id = " & TripID & " AND pla_status = 'W' AND (pla_taxis <> 0)"
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@eigenaar", If(Eigenaar, ""))
			Return CInt(sqlcmd.ExecuteScalar) > 0
		Finally
			dbConnection.Close()
		End Try
	End Function

	''' <summary>
	''' Runs the same test as CheckTrip, but finds the trip by pla_extern_ritnummer instead of
	''' pla_id.
	''' </summary>
	Private Function CheckTripOwner(ByVal TripExternal As Integer, ByVal Eigenaar As String) As Boolean
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select count(*) as Aantal From Planning where " &
						"pla_eigenaar=@eigenaar AND pla_extern_ritnummer = " & TripExternal & " AND pla_status = 'W' AND (pla_taxis <> 0)"
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@eigenaar", If(Eigenaar, ""))
			Return CInt(sqlcmd.ExecuteScalar) > 0
		Finally
			dbConnection.Close()
		End Try
	End Function

	''' <summary>
	''' Fills the planning fields with defaults: numbers 0, texts empty, both country codes NL,
	''' status W, soortrit S, soortvervoer P and pla_bdr_id 1. pla_eigenaar is not set here. Callers
	''' should use the returned value.
	''' </summary>
	Private Function InitGarvolioPlanning(ByVal xGarvolioPlanning As GarvolioPlanning) As GarvolioPlanning
		' Each Date.Now is read separately, so the timestamps set below can differ by a few ticks.
		xGarvolioPlanning.pla_aankomst = Date.Now
		xGarvolioPlanning.pla_bdr_id = 1
		xGarvolioPlanning.pla_bedrag = 0
		xGarvolioPlanning.pla_begeleiding = 0
		xGarvolioPlanning.pla_bellen = 0
		xGarvolioPlanning.pla_besstraat = ""
		xGarvolioPlanning.pla_best_land = "NL"
		xGarvolioPlanning.pla_best_latitude = 0
		xGarvolioPlanning.pla_best_longitude = 0
		xGarvolioPlanning.pla_bestnummer = ""
		xGarvolioPlanning.pla_bestnummertoe = ""
		xGarvolioPlanning.pla_bestpostcode = ""
		xGarvolioPlanning.pla_beststad = ""
		xGarvolioPlanning.pla_chauffeur = 0
		xGarvolioPlanning.pla_combineren = 0
		xGarvolioPlanning.pla_datum = Date.Now
		xGarvolioPlanning.pla_eind_stad = ""
		xGarvolioPlanning.pla_eind_straat = ""
		xGarvolioPlanning.pla_extern = 0
		xGarvolioPlanning.pla_extern_ritnummer = 0
		xGarvolioPlanning.pla_filter = ""
		xGarvolioPlanning.pla_iata = ""
		xGarvolioPlanning.pla_id = 0
		xGarvolioPlanning.pla_km_sqr = 0
		xGarvolioPlanning.pla_lopers = 0
		xGarvolioPlanning.pla_machtiging = 0
		xGarvolioPlanning.pla_naam_reiziger = ""
		xGarvolioPlanning.pla_naar = 0
		xGarvolioPlanning.pla_odo_start = 0
		xGarvolioPlanning.pla_odo_stop = 0
		xGarvolioPlanning.pla_oph_land = "NL"
		xGarvolioPlanning.pla_oph_latitude = 0
		xGarvolioPlanning.pla_oph_longitude = 0
		xGarvolioPlanning.pla_ophnummer = ""
		xGarvolioPlanning.pla_ophnummertoe = ""
		xGarvolioPlanning.pla_ophpostcode = ""
		xGarvolioPlanning.pla_ophstad = ""
		xGarvolioPlanning.pla_ophstraat = ""
		xGarvolioPlanning.pla_opmerking = ""
		xGarvolioPlanning.pla_pasnummer = ""
		xGarvolioPlanning.pla_planning = 0
		xGarvolioPlanning.pla_rc = 0
		xGarvolioPlanning.pla_reden = 0
		xGarvolioPlanning.pla_reiziger = 0
		xGarvolioPlanning.pla_rollers = 0
		xGarvolioPlanning.pla_rolstoel = 0
		xGarvolioPlanning.pla_route = 0
		' This default is -1, unlike the other numeric fields, which start at 0.
		xGarvolioPlanning.pla_soap_status = -1
		xGarvolioPlanning.pla_soortrit = "S"
		xGarvolioPlanning.pla_soortvervoer = "P"
		xGarvolioPlanning.pla_start_stad = ""
		xGarvolioPlanning.pla_status = "W"
		xGarvolioPlanning.pla_taxis = 0
		xGarvolioPlanning.pla_tekst = ""
		xGarvolioPlanning.pla_telefoon = ""
		xGarvolioPlanning.pla_tijdstip = Date.Now
		xGarvolioPlanning.pla_tijdstip_bestemmen = Date.Now
		xGarvolioPlanning.pla_tijdstip_locatie = Date.Now
		xGarvolioPlanning.pla_tijdstip_toewijzen = Date.Now
		xGarvolioPlanning.pla_tijdstip_vrijmelden = Date.Now
		xGarvolioPlanning.pla_tvtext_verwacht = Date.Now
		xGarvolioPlanning.pla_txtext_actief = 0
		xGarvolioPlanning.pla_txtext_ontvanger = ""
		xGarvolioPlanning.pla_txtext_opmerking = ""
		xGarvolioPlanning.pla_txtext_vanaf = Date.Now
		xGarvolioPlanning.pla_uzovi = 0
		xGarvolioPlanning.pla_van = 0
		xGarvolioPlanning.pla_verwijzer = 0
		xGarvolioPlanning.pla_vlucht = ""
		xGarvolioPlanning.pla_vluchttijd = Date.Now
		xGarvolioPlanning.pla_voorin = 0
		xGarvolioPlanning.pla_wagen = 0
		xGarvolioPlanning.pla_start_straat = ""
		Return xGarvolioPlanning
	End Function

	''' <summary>
	''' Sets dossier dates from the current time. For a dossier created at noon on day D, the
	''' expected close is noon on D+14 and the close date is noon on D+365. The payer fields stay 0
	''' or empty, and dos_bdr_id is 1.
	''' </summary>
	Private Function InitDossier(ByVal xGarvolioDossier As GarvolioDossier) As GarvolioDossier
		xGarvolioDossier.dos_id = 0
		xGarvolioDossier.dos_omschrijving = ""
		xGarvolioDossier.dos_sub_omschrijving = ""
		xGarvolioDossier.dos_bdr_id = 1
		xGarvolioDossier.dos_aanmaakdatum = Date.Now
		xGarvolioDossier.dos_sluitdatum = Date.Now.AddDays(365)
		xGarvolioDossier.dos_sluitverwacht = Date.Now.AddDays(14)
		xGarvolioDossier.dos_status = 0
		xGarvolioDossier.dos_debiteur = 0
		xGarvolioDossier.dos_budget = 0
		xGarvolioDossier.dos_realisatie = 0
		xGarvolioDossier.dos_betalende = 0
		xGarvolioDossier.dos_betalende_ref = ""
		xGarvolioDossier.dos_betalende_naam = ""
		xGarvolioDossier.dos_betalende_tussen = ""
		xGarvolioDossier.dos_betalende_voornaam = ""
		xGarvolioDossier.dos_betalende_aanhefnaam = ""
		xGarvolioDossier.dos_betalende_bedijf = ""
		xGarvolioDossier.dos_betalende_btw = ""
		xGarvolioDossier.dos_betalende_adres = ""
		xGarvolioDossier.dos_betalende_huisnummer = ""
		xGarvolioDossier.dos_betalende_toevoeging = ""
		xGarvolioDossier.dos_betalende_postcode = ""
		xGarvolioDossier.dos_betalende_stad = ""
		xGarvolioDossier.dos_betalende_land = ""
		xGarvolioDossier.dos_betalende_telefoon = ""
		xGarvolioDossier.dos_status_adm = 0
		xGarvolioDossier.dos_status_planning = 0
		xGarvolioDossier.dos_vaste_adressen = 0
		xGarvolioDossier.dos_standaard = 0
		Return xGarvolioDossier
	End Function

	''' <summary>
	''' Returns whether the constants row for company 1 has con_iphone_chf set to 1. Every call also
	''' writes one of two messages to the event log. The log write comes after the query and before
	''' the return, so an event log error reaches the caller instead of the result.
	''' </summary>
	Private Function CheckAutoConnectDriver() As Boolean
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String
		Dim Aantal As Integer
		Dim source As String = "Taxis Garvolio Soap Server"
		Dim logName As String = "Taxis Garvolio Soap Server"
		Dim message As String

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select count(*) as Aantal From Constanten where " &
						"con_iphone_chf=1 AND con_bdr_id=1"
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			Aantal = CInt(sqlcmd.ExecuteScalar)
			message = "CheckAutoConnectDriver uitgeschakeld "
			' Any matching row selects the second message, the same condition that makes the
			' function return True.
			If Aantal > 0 Then
				message = "CheckAutoConnectDriver ingeschakeld "
			End If

			If Not System.Diagnostics.EventLog.SourceExists(source) Then _
				System.Diagnostics.EventLog.CreateEventSource(source, logName)
			System.Diagnostics.EventLog.WriteEntry(source, message,
							System.Diagnostics.EventLogEntryType.Information, 234)
			Return Aantal > 0
		Finally
			dbConnection.Close()
		End Try
	End Function


	''' <summary>
	''' A partner key is valid only when an active TaxisnetClient row carries it. A Nothing key is
	''' sent as an empty string rather than as NULL.
	''' </summary>
	Private Function CheckGarvolioKey(ByVal GarvolioKey As String) As Boolean
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select count(*) as Aantal From TaxisnetClient where " &
						"tcl_actief=1 AND tcl_sleutel = @sleutel"
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@sleutel", If(GarvolioKey, ""))
			Return CInt(sqlcmd.ExecuteScalar) > 0
		Finally
			dbConnection.Close()
		End Try
	End Function

	''' <summary>
	''' Counts the block-list entries for this device whose zwa_datum is already past. An entry
	''' dated in the future does not block until that moment has passed.
	''' </summary>
	Private Function CheckBlackList(ByVal CarIMEI As String) As Integer
		Dim dbConnection As New SqlClient.SqlConnection
		Dim dbReader As SqlClient.SqlDataReader
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String
		Dim Aantal As Integer = 0

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "SELECT COUNT(*) as Aantal FROM zwartelijst WHERE zwa_sleutel = @sleutel AND (zwa_datum < getdate())"

			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			sqlcmd.Parameters.AddWithValue("@sleutel", If(CarIMEI, ""))
			dbReader = sqlcmd.ExecuteReader
			' COUNT(*) without GROUP BY always returns exactly one row, so this loop runs once.
			While dbReader.Read()
				Aantal = dbReader.Item(0)
			End While
			dbReader.Close()
			Return Aantal
		Finally
			dbConnection.Close()
		End Try
	End Function

	''' <summary>
	''' Returns the text between the first StartTAG and the first EindTAG, both found without regard
	''' to case. InStr is 1-based and Substring is 0-based. For "&lt;a&gt;xy&lt;/a&gt;" with
	''' "&lt;a&gt;" and "&lt;/a&gt;", StartIndex is 1 and EndIndex is 6, which gives Substring(3, 2)
	''' = "xy". The length subtracts Len(EindTAG) and adds 1, so it equals the inner length when the
	''' end tag is one character longer than the start tag.
	''' </summary>
	Private Function XMLGetTAG(ByVal XML As String, ByVal StartTAG As String, ByVal EindTAG As String) As String
		Dim StartIndex As Integer
		Dim EndIndex As Integer
		Dim Result As String
		Try
			StartIndex = InStr(1, XML, StartTAG, CompareMethod.Text)
			EndIndex = InStr(1, XML, EindTAG, CompareMethod.Text)
			' InStr returns 0 for a missing tag. When the computed start or length falls outside
			' the string, Substring throws, and the Catch returns an empty string.
			Result = XML.Substring(StartIndex + Len(StartTAG) - 1, (EndIndex - StartIndex - Len(EindTAG) + 1))
		Catch ex As Exception
			Return ""
		End Try
		Return Result
	End Function

	''' <summary>
	''' Reads con_aanvraag_verzenden for the given company. Returns 1 when the value is nonzero and
	''' 0 when it is zero or NULL. Company is an Integer and goes into the SQL text as digits.
	''' </summary>
	Private Function CheckNightStatus(ByVal Company As Integer) As Integer
		Dim dbConnection As New SqlClient.SqlConnection
		Dim sqlcmd As New SqlClient.SqlCommand
		Dim SQLString As String
		Dim GarvolioNightStatus As New GarvolioNightStatus

		Try
			dbConnection.ConnectionString = BuildServiceConnectionString()
			SQLString = "select TOP 1 isnull(con_aanvraag_verzenden,0) From Constanten where con_bdr_id=" & Company
			dbConnection.Open()
			sqlcmd = New SqlClient.SqlCommand(SQLString, dbConnection)
			Dim dbReader As SqlClient.SqlDataReader
			dbReader = sqlcmd.ExecuteReader
			Do While dbReader.Read()
				' With no constants row for the company, this body never runs, and Actief keeps
				' its value from New.
				GarvolioNightStatus.Actief = (CInt(dbReader.Item(0)) <> 0)
			Loop
			dbReader.Close()
			Return If(GarvolioNightStatus.Actief, 1, 0)
		Finally
			dbConnection.Close()
		End Try
	End Function

End Class
