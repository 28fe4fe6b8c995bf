' Reads trip, ledger code, driver sheet, driver and vehicle records from SQL Server for the
' Garvolio web service and copies each row into a result object that the caller returns. Every
' method builds a fresh SqlConnection from BuildServiceConnectionString and closes it in a Finally
' block, so each call opens and releases its own connection. The two array-returning methods make
' two passes: a count query sizes the array, then a second query with the same filter fills it by
' position. The trip and driver sheet lookups preset result code -1 with "FAILED" and switch to 0
' with "SUCCESS" only when a row is actually read. The driver and vehicle lookups return objects
' with no result code at all.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.Script.Services

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService


#Region "Trip status information"
    ''' <summary>
    ''' Reads the planning row whose pla_id equals TripID into a GarvolioTripStatusInfoResponse.
    ''' Exceptions from opening the connection or reading the row are not caught here. They reach
    ''' the caller after the Finally block has closed the connection.
    ''' </summary>
    Private Function CheckGarvolioInternalInfo(Terminal As String, Logincode As String, Password As String, TripID As Integer) As GarvolioTripStatusInfoResponse
        Dim myConnection As New SqlConnection
        Dim myCommand As New SqlCommand
        Dim garvolioReturn As New GarvolioTripStatusInfoResponse
        ' Presetting the failure code means the no-row case needs no extra branch: if Read never
        ' returns True, the object goes back with -1 and "FAILED".
        garvolioReturn.Resultcode = -1
        garvolioReturn.ResultMessage = "FAILED"

        Try
            myConnection.ConnectionString = BuildServiceConnectionString()
            ' Each column is wrapped in isnull with 0 or '' so that a NULL arrives as a plain
            ' value rather than DBNull. Column order must match the reader indexes in the loop
            ' below. For example, inserting a column after pla_id shifts every later index by one.
            Dim sql As String = "select TOP 1 "
            sql += "isnull(pla_id,0), "
            sql += "isnull(pla_extern_ritnummer,0), "
            sql += "isnull(pla_datum,0), "
            sql += "isnull(pla_tijdstip,0), "
            sql += "isnull(pla_tijdstip_bestemmen,0), "
            sql += "isnull(pla_tijdstip_vrijmelden,0), "
            sql += "isnull(pla_ophstraat,''), "
            sql += "isnull(pla_ophnummer,''), "
            sql += "isnull(pla_ophnummertoe,''), "
            sql += "isnull(pla_ophpostcode,''), "
            sql += "isnull(pla_ophstad,''), "
            sql += "isnull(pla_besstraat,''), "
            sql += "isnull(pla_bestnummer,''), "
            sql += "isnull(pla_bestnummertoe,''), "
            sql += "isnull(pla_bestpostcode,''), "
            sql += "isnull(pla_beststad,''), "
            sql += "isnull(pla_opmerking,''), "
            sql += "isnull(pla_lopers,0), "
            sql += "isnull(pla_rollers,0), "
            sql += "isnull(pla_rolstoel,0), "
            sql += "isnull(pla_soortvervoer,''), "
            sql += "isnull(pla_soortwagen,''), "
            sql += "isnull(pla_naam_reiziger,''), "
            sql += "isnull(pla_totaal,0), "
            sql += "isnull(pla_btw,0), "
            sql += "isnull(pla_btw_perc,0), "
            sql += "isnull(pla_netto,0), "
            sql += "isnull(pla_pasnummer,''), "
            sql += "isnull(pla_odo_start,0), "
            sql += "isnull(pla_odo_stop,0), "
            sql += "isnull(pla_zone_aantal,''), "
            sql += "isnull(pla_status,''), "
            sql += "isnull(pla_planning,0), "
            sql += "isnull(pla_planning_taxis,0), "
            sql += "isnull(pla_planning_chauffeur,0), "
            sql += "isnull(pla_route,0), "
            sql += "isnull(pla_van,0), "
            sql += "isnull(pla_naar,0), "
            sql += "isnull(pla_eigenaar,'') "
            ' TripID is an Integer, so only its decimal digits are appended; for example, 1234
            ' gives "where pla_id = 1234".
            sql += "from planning where pla_id = " & TripID

            myConnection.Open()
            Dim myReader As SqlDataReader = New SqlCommand(sql, myConnection).ExecuteReader()

            ' Because the query uses TOP 1, this loop runs at most once, and it is the only place
            ' where the result code becomes 0.
            While myReader.Read()
                ' Each assignment converts the reader's Object value implicitly to the field's
                ' type. A column value that cannot convert throws InvalidCastException, which
                ' leaves the method without a result.
                garvolioReturn.pla_id = myReader(0)
                garvolioReturn.pla_extern = myReader(1)
                garvolioReturn.pla_datum = myReader(2)
                garvolioReturn.pla_tijdstip = myReader(3)
                garvolioReturn.pla_tijdstip_bestemmen = myReader(4)
                garvolioReturn.pla_tijdstip_vrijmelden = myReader(5)
                garvolioReturn.pla_ophstraat = myReader(6)
                garvolioReturn.pla_ophnummer = myReader(7)
                garvolioReturn.pla_ophnummertoe = myReader(8)
                garvolioReturn.pla_ophpostcode = myReader(9)
                garvolioReturn.pla_ophstad = myReader(10)
                garvolioReturn.pla_besstraat = myReader(11)
                garvolioReturn.pla_bestnummer = myReader(12)
                garvolioReturn.pla_bestnummertoe = myReader(13)
                garvolioReturn.pla_bestpostcode = myReader(14)
                garvolioReturn.pla_beststad = myReader(15)
                garvolioReturn.pla_opmerking = myReader(16)
                garvolioReturn.pla_lopers = myReader(17)
                garvolioReturn.pla_rollers = myReader(18)
                garvolioReturn.pla_rolstoel = myReader(19)
                garvolioReturn.pla_soortvervoer = myReader(20)
                garvolioReturn.pla_soortwagen = myReader(21)
                garvolioReturn.pla_naam_reiziger = myReader(22)
                garvolioReturn.pla_totaal = myReader(23)
                garvolioReturn.pla_btw = myReader(24)
                garvolioReturn.pla_btw_perc = myReader(25)
                garvolioReturn.pla_netto = myReader(26)
                garvolioReturn.pla_pasnummer = myReader(27)
                garvolioReturn.pla_odo_start = myReader(28)
                garvolioReturn.pla_odo_stop = myReader(29)
                garvolioReturn.pla_zone_aantal = myReader(30)
                garvolioReturn.pla_status = myReader(31)
                garvolioReturn.pla_planning = myReader(32)
                garvolioReturn.pla_planning_taxis = myReader(33)
                garvolioReturn.pla_planning_chauffeur = myReader(34)
                garvolioReturn.pla_route = myReader(35)
                garvolioReturn.pla_van = myReader(36)
                garvolioReturn.pla_naar = myReader(37)
                garvolioReturn.pla_eigenaar = myReader(38)
                garvolioReturn.Resultcode = 0
                garvolioReturn.ResultMessage = "SUCCESS"
            End While
            myReader.Close()

            ' Returning inside Try still runs the Finally block, so the connection is closed after
            ' the result is built.
            Return garvolioReturn

        Finally
            myConnection.Close()
        End Try

    End Function

#End Region


#Region "Ledger codes"
    ''' <summary>
    ''' Returns the active ledger codes for gro_bdr_id 1, ordered by gro_zoeker, or a single "USER
    ''' NOT FOUND" entry when isok is False. The count query runs before isok is checked, so it
    ''' executes in both cases.
    ''' </summary>
    Private Function CheckLedgerInfo(ByVal isok As Boolean) As GarvolioLedgerInfo()
        Dim myConnection As New SqlConnection
        Dim myCommand As New SqlCommand
        Dim myList As GarvolioLedgerInfo()

        Dim mySql As String
        Dim myCount As Integer

        Try
            myConnection.ConnectionString = BuildServiceConnectionString()
            ' This filter is the same as the one in the row query below, so the count matches the
            ' rows read unless the table changes between the two queries.
            mySql = "select count(*) as Aantal From Grootboeken where gro_actief=1 and gro_bdr_id=1"
            myConnection.Open()
            ' ExecuteScalar returns an Object that is converted implicitly to Integer. count(*)
            ' always yields a number, zero when nothing matches.
            myCount = New SqlCommand(mySql, myConnection).ExecuteScalar
        Finally
            ' Closing here lets the same SqlConnection object be given its connection string again
            ' and reopened for the second query.
            myConnection.Close()
        End Try

        ' When isok is False, the caller gets a one-element array with code -1, and the count just
        ' fetched is discarded.
        If (Not isok) Then
            ReDim Preserve myList(0)
            myList(0).Resultcode = -1
            myList(0).ResultMessage = "USER NOT FOUND"
            Return myList
        End If


        ' The array is sized from the count. For example, myCount 3 gives myList(2) with indices 0
        ' to 2, while myCount 0 gives myList(-1), an empty array that is returned with no entries.
        ' Preserve has nothing to keep because myList is still Nothing at this point.
        ReDim Preserve myList(myCount - 1)

        Try
            myConnection.ConnectionString = BuildServiceConnectionString()
            mySql = "select "
            mySql = mySql + "isnull(gro_id,0), "
            mySql = mySql + "isnull(gro_bdr_id,0), "
            mySql = mySql + "isnull(gro_grootboek,''), "
            mySql = mySql + "isnull(gro_omschrijving,''), "
            mySql = mySql + "isnull(gro_actief,0), "
            mySql = mySql + "isnull(gro_zoeker,'') "
            ' The order by gro_zoeker clause sets the order of the returned array.
            mySql = mySql + "from Grootboeken where gro_actief=1 and gro_bdr_id=1 order by gro_zoeker"
            myConnection.Open()
            Dim myReader As SqlDataReader = New SqlCommand(mySql, myConnection).ExecuteReader()

            ' myLoop is the next free index. Each row read is written into that position and
            ' marked with code 0.
            Dim myLoop As Integer = 0
            While myReader.Read()
                myList(myLoop).gro_id = myReader(0)
                myList(myLoop).gro_bdr_id = myReader(1)
                myList(myLoop).gro_grootboek = myReader(2)
                myList(myLoop).gro_omschrijving = myReader(3)
                myList(myLoop).gro_actief = myReader(4)
                myList(myLoop).gro_zoeker = myReader(5)
                myList(myLoop).Resultcode = 0
                myList(myLoop).ResultMessage = "SUCCESS"
                myLoop += 1
            End While
            myReader.Close()

            Return myList
        Finally
            myConnection.Close()
        End Try
    End Function
#End Region


#Region "Driver sheets"
    ''' <summary>
    ''' Returns one sheet with lsn_status 0 for the given vehicle and driver. TOP 1 has no ORDER BY,
    ''' so when several such sheets exist, the query does not fix which one is returned.
    ''' </summary>
    Private Function CheckDriverSheetInfo(Wagen As Integer, Chauffeur As Integer) As GarvolioDriverSheetInfo
        Dim myConnection As New SqlConnection
        Dim myCommand As New SqlCommand
        Dim tmpResult As New GarvolioDriverSheetInfo
        tmpResult.Resultcode = -1
        tmpResult.ResultMessage = "FAILED"

        Try
            myConnection.ConnectionString = BuildServiceConnectionString()
            Dim sql As String = "select TOP 1 "
            ' Unlike most columns, lsn_id, lsn_status, lsn_actie and lsn_bdr_id are not wrapped in
            ' isnull. lsn_status is filtered to 0 and so is never NULL here. A NULL in any of the
            ' other three reaches its field as DBNull.Value, not as a default.
            sql += "lsn_id, "
            sql += "isnull(lsn_chf_id,0), "
            sql += "isnull(lsn_wag_id,0), "
            sql += "isnull(lsn_aanvang,0), "
            sql += "isnull(lsn_einde,0), "
            sql += "isnull(lsn_ritten,0), "
            sql += "isnull(lsn_rit,0), "
            sql += "isnull(lsn_route,0), "
            sql += "isnull(lsn_loos,0), "
            sql += "lsn_status, "
            sql += "lsn_actie, "
            sql += "isnull(lsn_kilometers,0), "
            sql += "isnull(lsn_km_loos,0), "
            sql += "isnull(lsn_bedrag_rc,0), "
            sql += "isnull(lsn_bedrag_contant,0), "
            sql += "isnull(lsn_bedrag_afgedragen,0), "
            sql += "isnull(lsn_bedrag_totaal,0), "
            sql += "isnull(lsn_bedrag_verschil,0), "
            sql += "isnull(lsn_pauze,0), "
            sql += "isnull(lsn_kosten,0), "
            sql += "isnull(lsn_bedrag_verschil_kosten,0), "
            sql += "isnull(lsn_kilometerstand_aanvang,0), "
            sql += "isnull(lsn_kilometerstand_einde,0), "
            sql += "lsn_bdr_id, "
            sql += "isnull(lsn_pau_id,0) "
            ' Both IDs are Integers appended as digits; for example, Wagen 12 and Chauffeur 7 give
            ' "lsn_wag_id = 12 AND lsn_chf_id=7".
            sql += "From Ritstaten where lsn_status=0 AND lsn_wag_id = " & Wagen & " AND lsn_chf_id=" & Chauffeur
            myConnection.Open()
            Dim myCommand2 As New SqlCommand(sql, myConnection)
            Dim myReader As SqlDataReader = myCommand2.ExecuteReader()

            ' With TOP 1 this loop runs at most once. A vehicle and driver pair with no status 0
            ' sheet keeps the -1 "FAILED" preset.
            While myReader.Read()
                tmpResult.lsn_id = myReader(0)
                tmpResult.lsn_chf_id = myReader(1)
                tmpResult.lsn_wag_id = myReader(2)
                tmpResult.lsn_aanvang = myReader(3)
                tmpResult.lsn_einde = myReader(4)
                tmpResult.lsn_ritten = myReader(5)
                tmpResult.lsn_rit = myReader(6)
                tmpResult.lsn_route = myReader(7)
                tmpResult.lsn_loos = myReader(8)
                tmpResult.lsn_status = myReader(9)
                tmpResult.lsn_actie = myReader(10)
                tmpResult.lsn_kilometers = myReader(11)
                tmpResult.lsn_km_loos = myReader(12)
                tmpResult.lsn_bedrag_rc = myReader(13)
                tmpResult.lsn_bedrag_contant = myReader(14)
                tmpResult.lsn_bedrag_afgedragen = myReader(15)
                tmpResult.lsn_bedrag_totaal = myReader(16)
                tmpResult.lsn_bedrag_verschil = myReader(17)
                tmpResult.lsn_pauze = myReader(18)
                tmpResult.lsn_kosten = myReader(19)
                tmpResult.lsn_bedrag_verschil_kosten = myReader(20)
                tmpResult.lsn_kilometerstand_aanvang = myReader(21)
                tmpResult.lsn_kilometerstand_einde = myReader(22)
                tmpResult.lsn_bdr_id = myReader(23)
                tmpResult.lsn_pau_id = myReader(24)
                tmpResult.Resultcode = 0
                tmpResult.ResultMessage = "SUCCESS"
            End While
            myReader.Close()

            Return tmpResult

        Finally
            myConnection.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns every sheet with status 0 or 1 for the vehicle and driver pair, counting first and
    ''' then filling an array by position.
    ''' </summary>
    Private Function CheckDriverSheetsInfo(Wagen As Integer, Chauffeur As Integer) As GarvolioDriverSheetInfo()
        Dim myConnection As New SqlConnection
        Dim myCommand As New SqlCommand
        Dim tmpResult() As GarvolioDriverSheetInfo
        Dim tmpCount As Integer

        Try
            myConnection.ConnectionString = BuildServiceConnectionString()
            ' This where clause must stay identical to the one in the row query, or the presized
            ' array will not match the rows read.
            Dim sql As String = "select count(*) as Aantal From Ritstaten where ((lsn_status=0) OR (lsn_status=1)) AND lsn_wag_id = " & Wagen & " AND lsn_chf_id=" & Chauffeur
            myConnection.Open()
            tmpCount = New SqlCommand(sql, myConnection).ExecuteScalar
        Finally
            myConnection.Close()
        End Try

        ' The array is sized from the count; for example, a count of 2 gives indices 0 and 1, and
        ' a count of 0 gives an empty array.
        ReDim Preserve tmpResult(tmpCount - 1)

        Try
            myConnection.ConnectionString = BuildServiceConnectionString()
            Dim sql As String = "select "
            sql += "lsn_id, "
            ' lsn_chf_id and lsn_wag_id need no isnull because the where clause matches them by
            ' equality, so a row with NULL there is never selected.
            sql += "lsn_chf_id, "
            sql += "lsn_wag_id, "
            sql += "isnull(lsn_aanvang,0), "
            sql += "isnull(lsn_einde,0), "
            sql += "isnull(lsn_ritten,0), "
            sql += "isnull(lsn_rit,0), "
            sql += "isnull(lsn_route,0), "
            sql += "isnull(lsn_loos,0), "
            sql += "isnull(lsn_status,0), "
            sql += "lsn_actie, "
            sql += "isnull(lsn_kilometers,0), "
            sql += "isnull(lsn_km_loos,0), "
            sql += "isnull(lsn_bedrag_rc,0), "
            sql += "isnull(lsn_bedrag_contant,0), "
            sql += "isnull(lsn_bedrag_afgedragen,0), "
            sql += "isnull(lsn_bedrag_totaal,0), "
            sql += "isnull(lsn_bedrag_verschil,0), "
            sql += "isnull(lsn_pauze,0), "
            sql += "isnull(lsn_kosten,0), "
            sql += "isnull(lsn_bedrag_verschil_kosten,0), "
            sql += "isnull(lsn_kilometerstand_aanvang,0), "
            sql += "isnull(lsn_kilometerstand_einde,0), "
            sql += "lsn_bdr_id, "
            sql += "isnull(lsn_pau_id,0) "
            ' There is no ORDER BY, so element order follows whatever order the server returns the
            ' rows in.
            sql += "From Ritstaten where ((lsn_status=0) OR (lsn_status=1)) AND lsn_wag_id = " & Wagen & " AND lsn_chf_id=" & Chauffeur
            myConnection.Open()
            Dim myCommand2 As New SqlCommand(sql, myConnection)
            Dim myReader As SqlDataReader = myCommand2.ExecuteReader()

            Dim myLoop As Integer = 0
            ' As with the ledger codes, rows are written into the array by position; it grows when
            ' a sheet was added after the count query.
            While myReader.Read()
                ' If the reader yields more rows than were counted, the array grows. For example,
                ' with a count of 2 and a third row, myLoop 2 exceeds UBound 1 and the array grows
                ' to (2). If fewer rows arrive than were counted, trailing elements keep their
                ' default values and never get code 0.
                If myLoop > UBound(tmpResult) Then ReDim Preserve tmpResult(myLoop)
                tmpResult(myLoop).lsn_id = myReader(0)
                tmpResult(myLoop).lsn_chf_id = myReader(1)
                tmpResult(myLoop).lsn_wag_id = myReader(2)
                tmpResult(myLoop).lsn_aanvang = myReader(3)
                tmpResult(myLoop).lsn_einde = myReader(4)
                tmpResult(myLoop).lsn_ritten = myReader(5)
                tmpResult(myLoop).lsn_rit = myReader(6)
                tmpResult(myLoop).lsn_route = myReader(7)
                tmpResult(myLoop).lsn_loos = myReader(8)
                tmpResult(myLoop).lsn_status = myReader(9)
                tmpResult(myLoop).lsn_actie = myReader(10)
                tmpResult(myLoop).lsn_kilometers = myReader(11)
                tmpResult(myLoop).lsn_km_loos = myReader(12)
                tmpResult(myLoop).lsn_bedrag_rc = myReader(13)
                tmpResult(myLoop).lsn_bedrag_contant = myReader(14)
                tmpResult(myLoop).lsn_bedrag_afgedragen = myReader(15)
                tmpResult(myLoop).lsn_bedrag_totaal = myReader(16)
                tmpResult(myLoop).lsn_bedrag_verschil = myReader(17)
                tmpResult(myLoop).lsn_pauze = myReader(18)
                tmpResult(myLoop).lsn_kosten = myReader(19)
                tmpResult(myLoop).lsn_bedrag_verschil_kosten = myReader(20)
                tmpResult(myLoop).lsn_kilometerstand_aanvang = myReader(21)
                tmpResult(myLoop).lsn_kilometerstand_einde = myReader(22)
                tmpResult(myLoop).lsn_bdr_id = myReader(23)
                tmpResult(myLoop).lsn_pau_id = myReader(24)
                tmpResult(myLoop).Resultcode = 0
                tmpResult(myLoop).ResultMessage = "SUCCESS"
                myLoop += 1
            End While
            myReader.Close()

            ' The array is returned as filled, including any growth or untouched trailing
            ' elements.
            Return tmpResult

        Finally
            myConnection.Close()
        End Try

    End Function

#End Region


#Region "Driver and car lookups"
    ''' <summary>
    ''' Finds the first active driver whose chf_taxis equals TaxisChauffeur and returns its company,
    ''' ID and taxis value.
    ''' </summary>
    Private Function CheckDriverTaxis(TaxisChauffeur As String) As GarvolioChauffeur
        Dim myConnection As New SqlConnection
        Dim myCommand As New SqlCommand
        Dim tmpResult As New GarvolioChauffeur

        Try
            myConnection.ConnectionString = BuildServiceConnectionString()
            ' TOP 1 without ORDER BY means that when several active drivers share a chf_taxis
            ' value, the query does not fix which one is returned.
            Dim sql As String = "select TOP 1 chf_bdr_id, chf_id, isnull(chf_taxis,0) From Chauffeurs where chf_actief=1 AND chf_taxis=@taxis"
            myConnection.Open()
            myCommand = New SqlCommand(sql, myConnection)
            ' The value is sent as a parameter rather than appended to the SQL text, and
            ' AddWithValue infers its type from the String. Unlike CheckImei, no substitute is
            ' made when TaxisChauffeur is Nothing.
            myCommand.Parameters.AddWithValue("@taxis", TaxisChauffeur)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            ' This loop runs at most once. Each field is written only if a row was read.
            While myReader.Read()
                tmpResult.Bedrijf = myReader(0)
                tmpResult.ID = myReader(1)
                tmpResult.Taxis = myReader(2)
            End While
            myReader.Close()

            ' When no row matches, a new GarvolioChauffeur with untouched fields is returned. This
            ' type carries no result code, so callers must detect the miss from those field
            ' values.
            Return tmpResult

        Finally
            myConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Looks up the first active vehicle by IMEI. Like the driver lookup, it returns an untouched
    ''' GarvolioWagen when nothing matches.
    ''' </summary>
    Private Function CheckImei(Imei As String) As GarvolioWagen
        Dim myConnection As New SqlConnection
        Dim myCommand As New SqlCommand
        Dim tmpResult As New GarvolioWagen

        Try
            myConnection.ConnectionString = BuildServiceConnectionString()
            ' Only active vehicles are matched. As with the driver lookup, TOP 1 without ORDER BY
            ' leaves the choice among duplicate IMEIs to the server.
            Dim sql As String = "select TOP 1 wag_bdr_id, wag_id, wag_imei, isnull(wag_dat_id,0), isnull(wag_gps,0) From Wagens where wag_actief=1 AND wag_imei=@imei"
            myConnection.Open()
            myCommand = New SqlCommand(sql, myConnection)
            ' A Nothing IMEI is replaced by String.Empty so that a parameter value is always
            ' supplied. The query then matches only vehicles whose stored wag_imei equals that
            ' value.
            myCommand.Parameters.AddWithValue("@imei", If(Imei, String.Empty))
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            While myReader.Read()
                tmpResult.Bedrijf = myReader(0)
                tmpResult.ID = myReader(1)
                ' wag_imei needs no isnull because it is matched by equality in the where clause,
                ' so it is never NULL here.
                tmpResult.Imei = myReader(2)
                ' wag_dat_id and wag_gps come back as 0 when NULL in the table, the same value an
                ' unmatched lookup leaves in an untouched field.
                tmpResult.Datacom = myReader(3)
                tmpResult.GPS = myReader(4)
            End While
            myReader.Close()

            Return tmpResult

        Finally
            myConnection.Close()
        End Try

    End Function

#End Region

End Class
