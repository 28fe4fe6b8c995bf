Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security.Cryptography


Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region "Tariff and ticket information"
    ''' <summary>
    ''' Builds the tariff list from BedrijfsTarieven in two passes on one connection object. A count
    ''' query sizes the array, then a row query fills it. When isok is False, the caller gets a
    ''' single element with Resultcode -1 in place of tariffs.
    ''' </summary>
    Private Function CheckTariffInfo(ByVal isok As Boolean) As GarvolioTariffInfo()
        Dim MyArr() As GarvolioTariffInfo
        Dim conn As New SqlConnection
        Dim comm As New SqlCommand

        Dim cnt As Integer
        Dim sqlstring As String

        Try
            conn.ConnectionString = Me.BuildServiceConnectionString
            sqlstring = "select count(*) as Aantal From BedrijfsTarieven"
            conn.Open()
            Dim command As New SqlCommand(sqlstring, conn)
            cnt = CInt(command.ExecuteScalar)
        Finally
            ' Closing here lets the same SqlConnection get its ConnectionString set again and be
            ' reopened for the row query.
            conn.Close()
        End Try

        ' The count query has already run by this point, even for a rejected caller.
        If Not (isok) Then
            ' MyArr is still Nothing here, so ReDim Preserve creates a new one-element array with
            ' upper bound 0.
            ReDim Preserve MyArr(0)
            MyArr(0).Resultcode = -1
            MyArr(0).ResultMessage = "USER NOT FOUND"
            Return MyArr
        End If

        ' The upper bound is the count minus one. For example, 12 rows give indices 0 to 11, and a
        ' count of 0 gives an empty array.
        ReDim Preserve MyArr(cnt - 1)
        Dim myReader As SqlDataReader
        Dim i As Integer = 0
        Try
            conn.ConnectionString = Me.BuildServiceConnectionString

            ' Each isnull supplies a zero or empty-string default so the conversions below never
            ' see DBNull. The 18 columns map to reader indexes 0 to 17 in select order, so moving
            ' a column shifts every later index.
            sqlstring = "select isnull(bta_bedrag,0), isnull(bta_extra,0), isnull(bta_iata,''), isnull(bta_id,0), isnull(bta_km_grens,0), isnull(bta_land,''), isnull(bta_nummer,''),isnull(bta_omschrijving,''), isnull(bta_postcode,''), isnull(bta_soort,0), isnull(bta_stad,''), isnull(bta_stad_extra,''), isnull(bta_straat,''), isnull(bta_toelichting_tarief,''), isnull(bta_vast_omschrijving,''), isnull(bta_web_omschrijving,''), isnull(bta_web_redirect,''), isnull(bta_web_soortvervoer,'') from BedrijfsTarieven where bta_bdr_id=1 AND bta_actief=1"

            conn.Open()
            Dim command As New SqlCommand(sqlstring, conn)
            myReader = command.ExecuteReader
            ' i counts the rows read and doubles as the write position in MyArr.
            i = 0
            While myReader.Read
                ' Numeric columns go through CDbl or CInt and text columns through CStr. The
                ' target field types of GarvolioTariffInfo decide which conversion each index
                ' needs.
                MyArr(i).bta_bedrag = CDbl(myReader.Item(0))
                MyArr(i).bta_extra = CDbl(myReader.Item(1))
                MyArr(i).bta_iata = CInt(myReader.Item(2))
                MyArr(i).bta_id = CInt(myReader.Item(3))
                MyArr(i).bta_km_grens = CDbl(myReader.Item(4))
                MyArr(i).bta_land = CStr(myReader.Item(5))
                MyArr(i).bta_nummer = CStr(myReader.Item(6))
                MyArr(i).bta_omschrijving = CStr(myReader.Item(7))
                MyArr(i).bta_postcode = CStr(myReader.Item(8))
                MyArr(i).bta_soort = CInt(myReader.Item(9))
                MyArr(i).bta_stad = CStr(myReader.Item(10))
                MyArr(i).bta_stad_extra = CStr(myReader.Item(11))
                MyArr(i).bta_straat = CStr(myReader.Item(12))
                MyArr(i).bta_toelichting_tarief = CStr(myReader.Item(13))
                MyArr(i).bta_vast_omschrijving = CStr(myReader.Item(14))
                MyArr(i).bta_web_omschrijving = CStr(myReader.Item(15))
                MyArr(i).bta_web_redirect = CStr(myReader.Item(16))
                MyArr(i).bta_web_soortvervoer = CStr(myReader.Item(17))
                ' Only elements actually filled from a row get the success marker.
                MyArr(i).Resultcode = 0
                MyArr(i).ResultMessage = "SUCCESS"
                i += 1
            End While
            myReader.Close()
            ' Trims the array to the rows read. If the count was 12 and only 7 rows are active for
            ' company 1, i is 7 and the array keeps indices 0 to 6. With no rows, i is 0 and the
            ' bound -1 yields an empty array.
            ReDim Preserve MyArr(i - 1)

            ' Returning inside Try still runs Finally, so the connection is closed after the array
            ' is handed back.
            Return MyArr
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads one trip by its internal pla_id, joined to its driver sheet, vehicle, driver and
    ''' company. Every field is returned as a string, and Resultcode stays -1 with "FAILED" unless a
    ''' joined row is found.
    ''' </summary>
    Private Function CheckGarvolioTicketInfo( _
        ByVal Terminal As String, _
        ByVal Logincode As String, _
        ByVal Password As String, _
        ByVal TripID As Integer _
    ) As GarvolioTicketResponse
        Dim conn As New SqlConnection
        Dim comm As New SqlCommand
        Dim result As GarvolioTicketResponse

        ' The result starts out marked as failed. It only turns into success inside the reader
        ' loop.
        result = Nothing
        result.Resultcode = -1
        result.ResultMessage = "FAILED"

        Try
            conn.ConnectionString = Me.BuildServiceConnectionString

            ' The inner joins mean a planning row lacking a matching ritstaten, wagens, chauffeurs
            ' or bedrijven row produces no result, so the caller sees "FAILED" for that trip too.
            ' The isnull on pla_datumtijd with 0 yields SQL Server's base date rather than NULL.
            Dim sqlstring As String = "select TOP 1 isnull(pla_id,0), isnull(pla_extern_ritnummer,0), isnull(pla_datumtijd,0), isnull(pla_tijdstip,0), isnull(pla_tijdstip_bestemmen,0), isnull(pla_tijdstip_vrijmelden,0), isnull(pla_ophstraat,''), isnull(pla_ophnummer,''), isnull(pla_ophnummertoe,''), isnull(pla_ophpostcode,''), isnull(pla_ophstad,''), isnull(pla_besstraat,''), isnull(pla_bestnummer,''), isnull(pla_bestnummertoe,''), isnull(pla_bestpostcode,''), isnull(pla_beststad,''), isnull(pla_opmerking,''), isnull(pla_lopers,0), isnull(pla_rollers,0), isnull(pla_rolstoel,0), isnull(pla_soortvervoer,''), isnull(pla_soortwagen,''), isnull(pla_naam_reiziger,''), isnull(pla_totaal,0), isnull(pla_btw,0), isnull(pla_btw_perc,0), isnull(pla_netto,0), isnull(pla_pasnummer,''), isnull(pla_odo_start,0), isnull(pla_odo_stop,0), isnull(pla_zone_aantal,''), isnull(bdr_bedrijfsnaam,''), isnull(bdr_straat,''), isnull(bdr_huisnummer,''), isnull(bdr_postcode,''), isnull(bdr_stad,''), isnull(bdr_btwnummer,''), isnull(bdr_telefoon,''), isnull(bdr_email,''), isnull(bdr_kvk,''), isnull(wag_kenteken,''), isnull(wag_taxis,0), isnull(chf_zoeknaam,'') from planning inner join ritstaten on lsn_id=pla_lsn inner join wagens on wag_id=lsn_wag_id inner join chauffeurs on chf_id = lsn_chf_id inner join bedrijven on bdr_id=lsn_bdr_id where pla_id = @TripID"
            conn.Open()
            Dim command As New SqlCommand(sqlstring, conn)
            ' TripID is sent as a parameter rather than concatenated into the SQL text.
            command.Parameters.AddWithValue("@TripID", TripID)
            Dim MyReader As SqlDataReader
            MyReader = command.ExecuteReader
            ' With TOP 1, this loop body runs at most once.
            While (MyReader.Read())
                ' CStr turns numbers and dates into text. Date and time columns are formatted with
                ' the current culture, so their string form depends on the server's culture
                ' settings.
                result.pla_id = CStr(MyReader.Item(0))
                result.pla_extern_ritnummer = CStr(MyReader.Item(1))
                result.pla_datum = CStr(MyReader.Item(2))
                result.pla_tijdstip = CStr(MyReader.Item(3))
                result.pla_tijdstip_bestemmen = CStr(MyReader.Item(4))
                result.pla_tijdstip_vrijmelden = CStr(MyReader.Item(5))
                result.pla_ophstraat = CStr(MyReader.Item(6))
                result.pla_ophnummer = CStr(MyReader.Item(7))
                result.pla_ophnummertoe = CStr(MyReader.Item(8))
                result.pla_ophpostcode = CStr(MyReader.Item(9))
                result.pla_ophstad = CStr(MyReader.Item(10))
                result.pla_besstraat = CStr(MyReader.Item(11))
                result.pla_bestnummer = CStr(MyReader.Item(12))
                result.pla_bestnummertoe = CStr(MyReader.Item(13))
                result.pla_bestpostcode = CStr(MyReader.Item(14))
                result.pla_beststad = CStr(MyReader.Item(15))
                result.pla_opmerking = CStr(MyReader.Item(16))
                result.pla_lopers = CStr(MyReader.Item(17))
                result.pla_rollers = CStr(MyReader.Item(18))
                result.pla_rolstoel = CStr(MyReader.Item(19))
                result.pla_soortvervoer = CStr(MyReader.Item(20))
                result.pla_soortwagen = CStr(MyReader.Item(21))
                result.pla_naam_reiziger = CStr(MyReader.Item(22))
                result.pla_totaal = CStr(MyReader.Item(23))
                result.pla_btw = CStr(MyReader.Item(24))
                result.pla_btw_perc = CStr(MyReader.Item(25))
                result.pla_netto = CStr(MyReader.Item(26))
                result.pla_pasnummer = CStr(MyReader.Item(27))
                result.pla_odo_start = CStr(MyReader.Item(28))
                result.pla_odo_stop = CStr(MyReader.Item(29))
                result.pla_zone_aantal = CStr(MyReader.Item(30))

                ' Indexes 31 to 39 come from the joined company row, and 40 to 42 from the vehicle
                ' and driver rows.
                result.bdr_bedrijfsnaam = CStr(MyReader.Item(31))
                result.bdr_straat = CStr(MyReader.Item(32))
                result.bdr_huisnummer = CStr(MyReader.Item(33))
                result.bdr_postcode = CStr(MyReader.Item(34))
                result.bdr_stad = CStr(MyReader.Item(35))
                result.bdr_btwnummer = CStr(MyReader.Item(36))
                result.bdr_telefoon = CStr(MyReader.Item(37))
                result.bdr_email = CStr(MyReader.Item(38))
                result.bdr_kvk = CStr(MyReader.Item(39))
                result.wag_kenteken = CStr(MyReader.Item(40))
                result.wag_taxis = CStr(MyReader.Item(41))
                result.chf_zoeknaam = CStr(MyReader.Item(42))

                ' Success is only set once every field of the row has been copied, so a conversion
                ' error before this point leaves no success marker.
                result.Resultcode = 0
                result.ResultMessage = "SUCCESS"
            End While
            MyReader.Close()
            ' When no row was read, the failed result is returned instead of an exception.
            Return result

        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as CheckGarvolioTicketInfo, except it matches TripID against
    ''' pla_extern_ritnummer instead of pla_id. It also returns extra driver details and the
    ''' vehicle's wag_zoeker.
    ''' </summary>
    Private Function CheckGarvolioTicketInfoExternal( _
        ByVal Terminal As String, _
        ByVal Logincode As String, _
        ByVal Password As String, _
        ByVal TripID As Integer _
    ) As GarvolioTicketResponseExternal
        Dim conn As New SqlConnection
        Dim comm As New SqlCommand
        Dim result As GarvolioTicketResponseExternal

        ' As in the internal lookup, the failure markers stand until a row is read.
        result = Nothing
        result.Resultcode = -1
        result.ResultMessage = "FAILED"

        Try
            conn.ConnectionString = Me.BuildServiceConnectionString

            ' The first 43 columns match the internal ticket query index for index. Indexes 43 to
            ' 49 add the driver fields and wag_zoeker. Because the filter is pla_extern_ritnummer
            ' and TOP 1 has no ORDER BY, which trip is returned is not defined when several rows
            ' share that number.
            Dim sqlstring As String = "select TOP 1 isnull(pla_id,0), isnull(pla_extern_ritnummer,0), isnull(pla_datumtijd,0), isnull(pla_tijdstip,0), isnull(pla_tijdstip_bestemmen,0), isnull(pla_tijdstip_vrijmelden,0), isnull(pla_ophstraat,''), isnull(pla_ophnummer,''), isnull(pla_ophnummertoe,''), isnull(pla_ophpostcode,''), isnull(pla_ophstad,''), isnull(pla_besstraat,''), isnull(pla_bestnummer,''), isnull(pla_bestnummertoe,''), isnull(pla_bestpostcode,''), isnull(pla_beststad,''), isnull(pla_opmerking,''), isnull(pla_lopers,0), isnull(pla_rollers,0), isnull(pla_rolstoel,0), isnull(pla_soortvervoer,''), isnull(pla_soortwagen,''), isnull(pla_naam_reiziger,''), isnull(pla_totaal,0), isnull(pla_btw,0), isnull(pla_btw_perc,0), isnull(pla_netto,0), isnull(pla_pasnummer,''), isnull(pla_odo_start,0), isnull(pla_odo_stop,0), isnull(pla_zone_aantal,''), isnull(bdr_bedrijfsnaam,''), isnull(bdr_straat,''), isnull(bdr_huisnummer,''), isnull(bdr_postcode,''), isnull(bdr_stad,''), isnull(bdr_btwnummer,''), isnull(bdr_telefoon,''), isnull(bdr_email,''), isnull(bdr_kvk,''), isnull(wag_kenteken,''), isnull(wag_taxis,0), isnull(chf_zoeknaam,''), isnull(chf_extern,0), isnull(chf_taxis,0), isnull(chf_bsn,''), isnull(chf_naam,''), isnull(chf_tussenvoegsel,''), isnull(chf_voornaam,''), isnull(wag_zoeker,'') from planning inner join ritstaten on lsn_id=pla_lsn inner join wagens on wag_id=lsn_wag_id inner join chauffeurs on chf_id = lsn_chf_id inner join bedrijven on bdr_id=lsn_bdr_id where pla_extern_ritnummer = @TripID"
            conn.Open()
            Dim command As New SqlCommand(sqlstring, conn)
            ' The integer TripID is compared with pla_extern_ritnummer through this parameter.
            command.Parameters.AddWithValue("@TripID", TripID)
            Dim MyReader As SqlDataReader
            MyReader = command.ExecuteReader
            ' At most one iteration because of TOP 1.
            While (MyReader.Read())
                result.pla_id = CStr(MyReader.Item(0))
                result.pla_extern_ritnummer = CStr(MyReader.Item(1))
                result.pla_datum = CStr(MyReader.Item(2))
                result.pla_tijdstip = CStr(MyReader.Item(3))
                result.pla_tijdstip_bestemmen = CStr(MyReader.Item(4))
                result.pla_tijdstip_vrijmelden = CStr(MyReader.Item(5))
                result.pla_ophstraat = CStr(MyReader.Item(6))
                result.pla_ophnummer = CStr(MyReader.Item(7))
                result.pla_ophnummertoe = CStr(MyReader.Item(8))
                result.pla_ophpostcode = CStr(MyReader.Item(9))
                result.pla_ophstad = CStr(MyReader.Item(10))
                result.pla_besstraat = CStr(MyReader.Item(11))
                result.pla_bestnummer = CStr(MyReader.Item(12))
                result.pla_bestnummertoe = CStr(MyReader.Item(13))
                result.pla_bestpostcode = CStr(MyReader.Item(14))
                result.pla_beststad = CStr(MyReader.Item(15))
                result.pla_opmerking = CStr(MyReader.Item(16))
                result.pla_lopers = CStr(MyReader.Item(17))
                result.pla_rollers = CStr(MyReader.Item(18))
                result.pla_rolstoel = CStr(MyReader.Item(19))
                result.pla_soortvervoer = CStr(MyReader.Item(20))
                result.pla_soortwagen = CStr(MyReader.Item(21))
                result.pla_naam_reiziger = CStr(MyReader.Item(22))
                result.pla_totaal = CStr(MyReader.Item(23))
                result.pla_btw = CStr(MyReader.Item(24))
                result.pla_btw_perc = CStr(MyReader.Item(25))
                result.pla_netto = CStr(MyReader.Item(26))
                result.pla_pasnummer = CStr(MyReader.Item(27))
                result.pla_odo_start = CStr(MyReader.Item(28))
                result.pla_odo_stop = CStr(MyReader.Item(29))
                result.pla_zone_aantal = CStr(MyReader.Item(30))

                result.bdr_bedrijfsnaam = CStr(MyReader.Item(31))
                result.bdr_straat = CStr(MyReader.Item(32))
                result.bdr_huisnummer = CStr(MyReader.Item(33))
                result.bdr_postcode = CStr(MyReader.Item(34))
                result.bdr_stad = CStr(MyReader.Item(35))
                result.bdr_btwnummer = CStr(MyReader.Item(36))
                result.bdr_telefoon = CStr(MyReader.Item(37))
                result.bdr_email = CStr(MyReader.Item(38))
                result.bdr_kvk = CStr(MyReader.Item(39))
                result.wag_kenteken = CStr(MyReader.Item(40))
                result.wag_taxis = CStr(MyReader.Item(41))
                result.chf_zoeknaam = CStr(MyReader.Item(42))

                ' Unlike the string fields above, chf_extern and chf_taxis are converted with
                ' CInt. Their isnull default of 0 keeps that conversion from meeting DBNull.
                result.chf_extern = CInt(MyReader.Item(43))
                result.chf_taxis = CInt(MyReader.Item(44))
                result.chf_bsn = CStr(MyReader.Item(45))
                result.chf_naam = CStr(MyReader.Item(46))
                result.chf_tussenvoegsel = CStr(MyReader.Item(47))
                result.chf_voornaam = CStr(MyReader.Item(48))
                ' The wag_zoeker column is stored in the wag_zoeknaam field. Any rename on either
                ' side has to keep this mapping in step.
                result.wag_zoeknaam = CStr(MyReader.Item(49))

                ' Set only after all 50 columns have been copied.
                result.Resultcode = 0
                result.ResultMessage = "SUCCESS"
            End While
            MyReader.Close()
            Return result

        Finally
            ' Runs both after the return above and when a query or conversion throws, because
            ' there is no Catch.
            conn.Close()
        End Try
    End Function
#End Region
End Class
