' Private database lookups behind the web service, plus one coupon update. Each helper gets its
' connection string from BuildServiceConnectionString, opens its own SqlConnection, runs one
' statement and copies the first returned row into a result object or value. The lookups read
' travellers from reizigers, settings from Constanten, drivers from Chauffeurs and trip sheets
' from Ritstaten, while RegisterTaxibon writes to coupons. The helpers share no state, so they can
' be called in any order. Each one closes its connection in a Finally block, and only
' RegisterTaxibon catches errors from running its statement.
Imports System.Web
Imports System.Web.Services
Imports System.Xml.Serialization
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient


Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region "private subs and functions"

    ''' <summary>
    ''' Looks up a traveller by rei_id and maps the 31 selected columns by position into a
    ''' GarvolioCustomer.
    ''' </summary>
    Private Function CheckCustomerByID(ByVal ID As Integer) As GarvolioCustomer
        Dim serviceConnection As New SqlConnection
        Dim serviceCommand As New SqlCommand
        Dim result As GarvolioCustomer = Nothing
        ' Every column except rei_id's match key is wrapped in isnull, so the reader never returns
        ' DBNull and the typed assignments below always get a zero or an empty string. The order
        ' of this select list fixes the dr(n) indexes used in the loop, so adding or moving a
        ' column means renumbering every later assignment.
        Dim _servicesql As String = "select TOP 1 isnull(rei_id,0), isnull(rei_voornaam,''), isnull(rei_tussenvoegsel,''), isnull(rei_naam,''), isnull(rei_bdr_id,0), isnull(rei_filter,''), isnull(rei_taxis,0), isnull(rei_primair,0), isnull(rei_gebdatum,0), isnull(rei_email,''), isnull(rei_bedrijfsnaam,''), isnull(rei_aanhefnaam,''), isnull(rei_btwnummer,''), isnull(rei_kvk,''), isnull(rei_betalende,0), isnull(rei_rolstoel,0), isnull(rei_uzovi,0), isnull(rei_rc,0), isnull(rei_subcentrale,0), isnull(rei_zone,0), isnull(rei_col_rekenregel,0), isnull(rei_col_gezinspas,0), isnull(rei_bellen,0), isnull(rei_extern,0), isnull(rei_col_hoofd,0), isnull(rei_begeleiding,0), isnull(rei_combineren,0), isnull(rei_voorin,0), isnull(rei_secundair,0), isnull(re_geslacht,0), isnull(rei_geenbus,0) From reizigers where rei_id = @ID"
        Try
            serviceConnection.ConnectionString = BuildServiceConnectionString()
            serviceConnection.Open()
            serviceCommand = New SqlCommand(_servicesql, serviceConnection)
            serviceCommand.Parameters.AddWithValue("@ID", ID)
            Dim dr As SqlDataReader = serviceCommand.ExecuteReader()
            ' TOP 1 limits the reader to at most one row, so the loop body runs once or not at
            ' all.
            While dr.Read()
                result.rei_id = dr(0)
                result.rei_voornaam = dr(1)
                result.rei_tussenvoegsel = dr(2)
                result.rei_naam = dr(3)

                result.rei_bdr_id = dr(4)
                result.rei_filter = dr(5)

                result.rei_taxis = dr(6)
                result.rei_primair = dr(7)
                result.rei_gebdatum = dr(8)
                result.rei_email = dr(9)
                result.rei_bedrijfsnaam = dr(10)
                result.rei_aanhefnaam = dr(11)
                result.rei_btwnummer = dr(12)
                result.rei_kvk = dr(13)
                result.rei_betalende = dr(14)
                result.rei_rolstoel = dr(15)
                result.rei_uzovi = dr(16)
                result.rei_rc = dr(17)
                result.rei_subcentrale = dr(18)
                result.rei_zone = dr(19)
                result.rei_col_rekenregel = dr(20)
                result.rei_col_gezinspas = dr(21)
                result.rei_bellen = dr(22)
                result.rei_extern = dr(23)
                result.rei_col_hoofd = dr(24)
                result.rei_begeleiding = dr(25)
                result.rei_combineren = dr(26)
                result.rei_voorin = dr(27)
                result.rei_secundair = dr(28)
                result.rei_geslacht = dr(29)
                result.rei_geenbus = dr(30)
            End While
            dr.Close()
            ' When no traveller matches, the loop never runs and result is returned exactly as it
            ' was declared.
            Return result
        Finally
            serviceConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the mobile service window and its on/off flag from Constanten, reporting through
    ''' Resultcode and ResultMessage whether a row was found.
    ''' </summary>
    Private Function CheckHours() As GarvolioHours
        Dim serviceConnection As New SqlConnection
        Dim serviceCommand As New SqlCommand
        Dim result As New GarvolioHours
        ' The company is fixed to con_bdr_id=1 here. DATEPART splits each stored time into whole
        ' hour and minute numbers, so the client gets four separate parts rather than a time
        ' value.
        Dim _servicesql As String = "select TOP 1 con_mobile_actief, DATEPART(hour, con_mobile_start), DATEPART(minute, con_mobile_start), DATEPART(hour, con_mobile_eindtijd), DATEPART(minute, con_mobile_eindtijd) From Constanten where con_bdr_id=1"
        ' The failure markers are set first and replaced only inside the read loop, so an empty
        ' Constanten result comes back as -1 and "FAILED" without throwing.
        result.Resultcode = -1
        result.ResultMessage = "FAILED"
        Try
            serviceConnection.ConnectionString = BuildServiceConnectionString()
            serviceConnection.Open()
            serviceCommand = New SqlCommand(_servicesql, serviceConnection)
            Dim dr As SqlDataReader = serviceCommand.ExecuteReader()
            While dr.Read()
                result.con_mobile_actief = dr(0)
                ' CStr turns the numbers into text without zero padding, so a start time of 07:05
                ' comes out as "7" and "5".
                result.con_mobile_start_uur = CStr(dr(1))
                result.con_mobile_start_minuten = CStr(dr(2))
                result.con_mobile_einde_uur = CStr(dr(3))
                result.con_mobile_einde_minuten = CStr(dr(4))
                result.Resultcode = 0
                result.ResultMessage = "SUCCESS"
            End While
            dr.Close()
        Finally
            serviceConnection.Close()
        End Try
        ' The return sits after the Try, so result is only returned if no exception was raised;
        ' otherwise the exception propagates after the connection is closed.
        Return result
    End Function

    ''' <summary>
    ''' Same mapping as CheckCustomerByID but keyed on rei_Taxis. If several travellers share that
    ''' number, TOP 1 without ORDER BY leaves the choice of row to the database.
    ''' </summary>
    Private Function CheckCustomerByTaxis(ByVal Taxis As Integer) As GarvolioCustomer
        Dim serviceConnection As New SqlConnection
        Dim serviceCommand As New SqlCommand
        Dim result As GarvolioCustomer = Nothing
        ' The select list must keep the same column order as in CheckCustomerByID, because the
        ' assignments below use identical positional indexes.
        Dim _servicesql As String = "select TOP 1 isnull(rei_id,0), isnull(rei_voornaam,''), isnull(rei_tussenvoegsel,''), isnull(rei_naam,''), isnull(rei_bdr_id,0), isnull(rei_filter,''), isnull(rei_taxis,0), isnull(rei_primair,0), isnull(rei_gebdatum,0), isnull(rei_email,''), isnull(rei_bedrijfsnaam,''), isnull(rei_aanhefnaam,''), isnull(rei_btwnummer,''), isnull(rei_kvk,''), isnull(rei_betalende,0), isnull(rei_rolstoel,0), isnull(rei_uzovi,0), isnull(rei_rc,0), isnull(rei_subcentrale,0), isnull(rei_zone,0), isnull(rei_col_rekenregel,0), isnull(rei_col_gezinspas,0), isnull(rei_bellen,0), isnull(rei_extern,0), isnull(rei_col_hoofd,0), isnull(rei_begeleiding,0), isnull(rei_combineren,0), isnull(rei_voorin,0), isnull(rei_secundair,0), isnull(re_geslacht,0), isnull(rei_geenbus,0) From reizigers where rei_Taxis = @Taxis"
        Try
            serviceConnection.ConnectionString = BuildServiceConnectionString()
            serviceConnection.Open()
            serviceCommand = New SqlCommand(_servicesql, serviceConnection)
            serviceCommand.Parameters.AddWithValue("@Taxis", Taxis)
            Dim dr As SqlDataReader = serviceCommand.ExecuteReader()
            While dr.Read()
                result.rei_id = dr(0)
                result.rei_voornaam = dr(1)
                result.rei_tussenvoegsel = dr(2)
                result.rei_naam = dr(3)

                result.rei_bdr_id = dr(4)
                result.rei_filter = dr(5)

                result.rei_taxis = dr(6)
                result.rei_primair = dr(7)
                result.rei_gebdatum = dr(8)
                result.rei_email = dr(9)
                result.rei_bedrijfsnaam = dr(10)
                result.rei_aanhefnaam = dr(11)
                result.rei_btwnummer = dr(12)
                result.rei_kvk = dr(13)
                result.rei_betalende = dr(14)
                result.rei_rolstoel = dr(15)
                result.rei_uzovi = dr(16)
                result.rei_rc = dr(17)
                result.rei_subcentrale = dr(18)
                result.rei_zone = dr(19)
                result.rei_col_rekenregel = dr(20)
                result.rei_col_gezinspas = dr(21)
                result.rei_bellen = dr(22)
                result.rei_extern = dr(23)
                result.rei_col_hoofd = dr(24)
                result.rei_begeleiding = dr(25)
                result.rei_combineren = dr(26)
                result.rei_voorin = dr(27)
                result.rei_secundair = dr(28)
                result.rei_geslacht = dr(29)
                result.rei_geenbus = dr(30)
            End While
            dr.Close()
            Return result
        Finally
            serviceConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks the coupon whose cou_referentie equals Taxibon as used for trip Rit. It returns True
    ''' if the update ran and False if opening the connection or executing the statement threw.
    ''' </summary>
    Private Function RegisterTaxibon(ByVal Taxibon As String, ByVal Rit As Integer) As Boolean
        Dim serviceConnection As New SqlConnection
        Dim serviceCommand As New SqlCommand
        Try
            serviceConnection.ConnectionString = BuildServiceConnectionString()
            ' One statement stamps the use time with the server clock, deactivates the coupon and
            ' links it to the trip, so the three columns change together.
            Dim _servicesql As String = "Update coupons set cou_gebruik=getdate(), cou_actief=0, cou_rit= @Rit where cou_referentie=@Taxibon"
            Try
                serviceConnection.Open()
                serviceCommand = New SqlCommand(_servicesql, serviceConnection)
                serviceCommand.Parameters.AddWithValue("@Rit", Rit)
                ' If(Taxibon, "") gives the parameter a String value even when the caller passes
                ' Nothing.
                serviceCommand.Parameters.AddWithValue("@Taxibon", If(Taxibon, ""))
                ' The affected-row count is ignored, so an unknown reference still yields True
                ' while changing nothing.
                serviceCommand.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                Return False
            Finally
                serviceConnection.Close()
            End Try
        Finally
            serviceConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns con_contant for the given company from Constanten.
    ''' </summary>
    Private Function CheckDefaultCustomer(ByVal Company As Integer) As Integer
        Dim serviceConnection As New SqlConnection
        Dim serviceCommand As New SqlCommand
        ' An Integer starts at 0, and isnull maps a NULL column to 0, so both a missing company
        ' row and an unset value return 0.
        Dim result As Integer
        Dim _servicesql As String = "select TOP 1 isnull(con_contant,0) as Waarde From Constanten where con_bdr_id=@Company"
        Try
            serviceConnection.ConnectionString = BuildServiceConnectionString()
            serviceConnection.Open()
            serviceCommand = New SqlCommand(_servicesql, serviceConnection)
            serviceCommand.Parameters.AddWithValue("@Company", Company)
            Dim dr As SqlDataReader = serviceCommand.ExecuteReader()
            While dr.Read()
                result = dr(0)
            End While
            dr.Close()
            Return result
        Finally
            serviceConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns con_tarief for the given company in the same way as CheckDefaultCustomer, so a
    ''' missing row or a NULL value also gives 0.
    ''' </summary>
    Private Function CheckDefaultTariff(ByVal Company As Integer) As Integer
        Dim serviceConnection As New SqlConnection
        Dim serviceCommand As New SqlCommand
        Dim result As Integer
        Dim _servicesql As String = "select TOP 1 isnull(con_tarief,0) as Waarde From Constanten where con_bdr_id=@Company"
        Try
            serviceConnection.ConnectionString = BuildServiceConnectionString()
            serviceConnection.Open()
            serviceCommand = New SqlCommand(_servicesql, serviceConnection)
            serviceCommand.Parameters.AddWithValue("@Company", Company)
            Dim dr As SqlDataReader = serviceCommand.ExecuteReader()
            While dr.Read()
                result = dr(0)
            End While
            dr.Close()
            Return result
        Finally
            serviceConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds an active driver whose chf_taxis equals DriverID. The parameter is matched against the
    ''' taxi number, not chf_id.
    ''' </summary>
    Private Function CheckDriverInfo(ByVal DriverID As Integer) As GarvolioDriverInfo
        Dim serviceConnection As New SqlConnection
        Dim serviceCommand As New SqlCommand
        Dim result As New GarvolioDriverInfo
        ' chf_actief=1 excludes inactive drivers, so an existing but inactive driver also gets the
        ' FAILED result.
        Dim _servicesql As String = "select TOP 1 isnull(chf_id,0), isnull(chf_taxis,0), isnull(chf_voornaam,''), isnull(chf_tussenvoegsel,''), isnull(chf_naam,''), isnull(chf_mobiel,''), isnull(chf_email,''), isnull(chf_bdr_id,0) From Chauffeurs where chf_actief=1 AND chf_taxis = @DriverID"
        result.Resultcode = -1
        result.ResultMessage = "FAILED"
        Try
            serviceConnection.ConnectionString = BuildServiceConnectionString()
            serviceConnection.Open()
            serviceCommand = New SqlCommand(_servicesql, serviceConnection)
            serviceCommand.Parameters.AddWithValue("@DriverID", DriverID)
            Dim dr As SqlDataReader = serviceCommand.ExecuteReader()
            While dr.Read()
                result.chf_id = dr(0)
                result.chf_taxis = dr(1)
                result.chf_voornaam = dr(2)
                result.chf_tussenvoegsel = dr(3)
                result.chf_naam = dr(4)
                result.chf_mobiel = dr(5)
                result.chf_email = dr(6)
                result.chf_bdr_id = dr(7)
                ' Success is set only inside the loop, so Resultcode stays -1 unless a matching
                ' active driver row was read.
                result.Resultcode = 0
                result.ResultMessage = "SUCCESS"
            End While
            dr.Close()
            Return result
        Finally
            serviceConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fetches the open trip sheet for a car, meaning a Ritstaten row with lsn_status=0 and
    ''' lsn_wag_id equal to Wagen, and maps its 25 columns by position.
    ''' </summary>
    Private Function CheckDriverSheetInfoByCarNumber(ByVal Wagen As Integer) As GarvolioDriverSheetInfo
        Dim serviceConnection As New SqlConnection
        Dim serviceCommand As New SqlCommand
        Dim result As New GarvolioDriverSheetInfo
        ' lsn_id, lsn_status, lsn_actie and lsn_bdr_id are selected without isnull, so their
        ' values arrive as stored. lsn_status is always 0 here because of the filter. If a car has
        ' several open sheets, TOP 1 without ORDER BY leaves the choice to the database.
        Dim _servicesql As String = "select TOP 1 lsn_id, isnull(lsn_chf_id,0), isnull(lsn_wag_id,0), isnull(lsn_aanvang,0), isnull(lsn_einde,0), isnull(lsn_ritten,0), isnull(lsn_rit,0), isnull(lsn_route,0), isnull(lsn_loos,0), lsn_status, lsn_actie, isnull(lsn_kilometers,0), isnull(lsn_km_loos,0), isnull(lsn_bedrag_rc,0), isnull(lsn_bedrag_contant,0), isnull(lsn_bedrag_afgedragen,0), isnull(lsn_bedrag_totaal,0), isnull(lsn_bedrag_verschil,0), isnull(lsn_pauze,0), isnull(lsn_kosten,0), isnull(lsn_bedrag_verschil_kosten,0), isnull(lsn_kilometerstand_aanvang,0), isnull(lsn_kilometerstand_einde,0), lsn_bdr_id, isnull(lsn_pau_id,0) From Ritstaten where lsn_status=0 AND lsn_wag_id = @Wagen"
        result.Resultcode = -1
        result.ResultMessage = "FAILED"
        Try
            serviceConnection.ConnectionString = BuildServiceConnectionString()
            serviceConnection.Open()
            serviceCommand = New SqlCommand(_servicesql, serviceConnection)
            serviceCommand.Parameters.AddWithValue("@Wagen", Wagen)
            Dim dr As SqlDataReader = serviceCommand.ExecuteReader()
            While dr.Read()
                ' Indexes 0 to 24 follow the select list order above, so the two must change
                ' together.
                result.lsn_id = dr(0)
                result.lsn_chf_id = dr(1)
                result.lsn_wag_id = dr(2)
                result.lsn_aanvang = dr(3)
                result.lsn_einde = dr(4)
                result.lsn_ritten = dr(5)
                result.lsn_rit = dr(6)
                result.lsn_route = dr(7)
                result.lsn_loos = dr(8)
                result.lsn_status = dr(9)
                result.lsn_actie = dr(10)
                result.lsn_kilometers = dr(11)
                result.lsn_km_loos = dr(12)
                result.lsn_bedrag_rc = dr(13)
                result.lsn_bedrag_contant = dr(14)
                result.lsn_bedrag_afgedragen = dr(15)
                result.lsn_bedrag_totaal = dr(16)
                result.lsn_bedrag_verschil = dr(17)
                result.lsn_pauze = dr(18)
                result.lsn_kosten = dr(19)
                result.lsn_bedrag_verschil_kosten = dr(20)
                result.lsn_kilometerstand_aanvang = dr(21)
                result.lsn_kilometerstand_einde = dr(22)
                result.lsn_bdr_id = dr(23)
                result.lsn_pau_id = dr(24)
                ' As in the other checks, success is set only when a row was read; otherwise the
                ' -1 and "FAILED" defaults are returned with the other fields at their defaults.
                result.Resultcode = 0
                result.ResultMessage = "SUCCESS"
            End While
            dr.Close()
            Return result
        Finally
            serviceConnection.Close()
        End Try
    End Function
#End Region

End Class
