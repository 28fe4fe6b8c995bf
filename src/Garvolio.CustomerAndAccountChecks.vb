Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns one row per entry in WagenSoorten, or a single element with Resultcode -1 when isok
    ''' is False. Rows are counted first to size the array, and then a reader fills it.
    ''' </summary>
    Private Function CheckCarTypesInfo(ByVal isok As Boolean) As GarvolioCarTypesInfo()
        Dim con As New SqlConnection
        Dim cmd As New SqlCommand
        Dim Aantal As Integer
        Dim query As String
        Dim strWsoId As String
        Dim strWsoOms As String
        Dim objGarvolioInfo() As GarvolioCarTypesInfo

        ' The count runs before isok is checked, so the database is queried even when the caller
        ' is rejected.
        Try
            con.ConnectionString = Me.BuildServiceConnectionString
            query = "select count(*) as Aantal From Wagensoorten"
            con.Open()
            cmd = New SqlCommand(query, con)
            Aantal = cmd.ExecuteScalar()
        Finally
            con.Close()
        End Try

        ' On the rejection path only Resultcode and ResultMessage are set on element 0; wso_id and
        ' wso_omschrijving keep their default values.
        If isok = False Then
            ReDim Preserve objGarvolioInfo(0)
            objGarvolioInfo(0).Resultcode = -1
            objGarvolioInfo(0).ResultMessage = "USER NOT FOUND"
            Return objGarvolioInfo
        End If

        ' The array is sized from the earlier count. A count of 0 gives ReDim (-1), which in
        ' VB.NET makes an empty array, so an empty table yields zero elements.
        ReDim Preserve objGarvolioInfo(Aantal - 1)

        Try
            Dim iCount As Integer
            Dim rdr As SqlDataReader
            Dim select_cmd As String


            ' The same SqlConnection is reused. Its ConnectionString can only be set while the
            ' connection is closed, which the first Finally block ensures.
            con.ConnectionString = BuildServiceConnectionString()

            ' ISNULL turns NULL columns into empty strings, so the String assignments below never
            ' receive DBNull.
            select_cmd = "select isnull(wso_id,''), isnull(wso_omschrijving,'') from WagenSoorten"

            con.Open()
            cmd = New SqlCommand(select_cmd, con)
            rdr = cmd.ExecuteReader()

            iCount = 0
            While rdr.Read()
                ' The count and this select are separate statements, so rows added in between can
                ' exceed the counted size. This guard grows the array by one slot each time that
                ' happens. If rows were removed instead, the trailing elements stay at their
                ' default values.
                If iCount > UBound(objGarvolioInfo) Then ReDim Preserve objGarvolioInfo(iCount)
                strWsoId = rdr(0)
                strWsoOms = rdr(1)
                objGarvolioInfo(iCount).wso_id = strWsoId
                objGarvolioInfo(iCount).wso_omschrijving = strWsoOms
                objGarvolioInfo(iCount).Resultcode = 0
                objGarvolioInfo(iCount).ResultMessage = "SUCCESS"
                iCount += 1
            End While
            rdr.Close()
            Return objGarvolioInfo
        Finally
            con.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns current vehicle positions with driver and status, limited to Totalrecords rows, or a
    ''' single Resultcode -1 element when isok is False. The same count-then-read pattern as
    ''' CheckCarTypesInfo is used, with a final trim to the rows actually read.
    ''' </summary>
    Private Function CheckCarGPSInformations(ByVal isok As Boolean, ByVal Totalrecords As Integer) As GarvolioCarLocations()
        Dim con As New SqlConnection
        Dim cmd As New SqlCommand
        Dim Aantal As Integer
        Dim query As String
        Dim strWagen As String
        Dim strChauffeur As String
        Dim strStatus As String
        Dim strLatitude As String
        Dim strLongitude As String
        Dim objGarvolioInfo() As GarvolioCarLocations

        Try
            con.ConnectionString = Me.BuildServiceConnectionString
            ' The join keeps only trips with lsn_status=0 and company 1, and it takes each
            ' vehicle's newest GPS row (the highest GPS_id for its wag_imei). The count must use
            ' the same joins as the select below so that the array is large enough.
            query = "select count(*) as Aantal from Wagens inner join Ritstaten on lsn_wag_id=wag_id and lsn_status=0 inner join Chauffeurs on chf_id=lsn_chf_id inner join GPS on GPS_id= (select max(GPS_id) from GPS where GPS_Imei=wag_imei) where wag_bdr_id=1"
            con.Open()
            cmd = New SqlCommand(query, con)
            Aantal = cmd.ExecuteScalar()
        Finally
            con.Close()
        End Try

        If isok = False Then
            ReDim Preserve objGarvolioInfo(0)
            objGarvolioInfo(0).Resultcode = -1
            objGarvolioInfo(0).ResultMessage = "USER NOT FOUND"
            Return objGarvolioInfo
        End If

        ReDim Preserve objGarvolioInfo(Aantal - 1)

        Try
            Dim iCount As Integer
            Dim rdr As SqlDataReader
            Dim select_cmd As String

            con.ConnectionString = BuildServiceConnectionString()

            ' The driver name joins three parts with single spaces, so an empty middle part gives
            ' a double space. For example, "Jan", "" and "Smit" become "Jan  Smit". Latitude and
            ' longitude default to 0 and are converted to String when read.
            select_cmd = "select top (@Totalrecords) isnull(wag_taxis,0) As Wagen, isnull(chf_voornaam,'') + ' ' + isnull(chf_tussenvoegsel,'') + ' ' + isnull(chf_naam,'') As Chauffeur, isnull(lsn_actie,'') as Status, isnull(GPS_Latitude,0) As Latitude, isnull(GPS_Longitude,0) As Longitude from Wagens inner join Ritstaten on lsn_wag_id=wag_id and lsn_status=0 inner join Chauffeurs on chf_id=lsn_chf_id inner join GPS on GPS_id= (select max(GPS_id) from GPS where GPS_Imei=wag_imei) where wag_bdr_id=1"

            con.Open()
            cmd = New SqlCommand(select_cmd, con)
            ' TOP (@Totalrecords) takes the limit as a parameter, so the caller's number caps the
            ' row count in SQL rather than in the loop.
            cmd.Parameters.AddWithValue("@Totalrecords", Totalrecords)
            rdr = cmd.ExecuteReader()

            iCount = 0
            While rdr.Read()
                strWagen = rdr(0)
                strChauffeur = rdr(1)
                strStatus = rdr(2)
                strLatitude = rdr(3)
                strLongitude = rdr(4)
                objGarvolioInfo(iCount).Wagen = strWagen
                objGarvolioInfo(iCount).Chauffeur = strChauffeur
                objGarvolioInfo(iCount).Status = strStatus
                objGarvolioInfo(iCount).Latitude = strLatitude
                objGarvolioInfo(iCount).Longitude = strLongitude
                objGarvolioInfo(iCount).Resultcode = 0
                objGarvolioInfo(iCount).ResultMessage = "SUCCESS"
                iCount += 1
            End While
            rdr.Close()
            ' This trims the array to the rows read. For example, with a count of 10 and
            ' Totalrecords 3, the array 0..9 becomes 0..2. With no rows, iCount is 0 and ReDim
            ' (-1) leaves an empty array.
            ReDim Preserve objGarvolioInfo(iCount - 1)
            Return objGarvolioInfo
        Finally
            con.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether company 1 has at least one traveller with the given rei_taxis value. When
    ''' the count is 0 the function ends without a Return, so VB.NET yields the Boolean default,
    ''' False.
    ''' </summary>
    Private Function CheckCustomer(ByVal Taxis As Integer) As Boolean

        Dim con As New SqlConnection
        Dim cmd As New SqlCommand
        Dim Aantal As Integer


        Try
            con.ConnectionString = Me.BuildServiceConnectionString

            Dim select_cmd As String

            ' The Taxis value is passed as a parameter rather than concatenated into the SQL text.
            select_cmd = "select count(*) as Aantal From Reizigers where rei_bdr_id=1 AND rei_taxis = @Taxis"


            con.Open()
            cmd = New SqlCommand(select_cmd, con)
            cmd.Parameters.AddWithValue("@Taxis", Taxis)
            Aantal = cmd.ExecuteScalar()

            If Aantal > 0 Then
                Return True
            End If
        Finally
            con.Close()
        End Try

    End Function

    ''' <summary>
    ''' Fetches the primary address of the traveller whose rei_id equals CustomerID. If no traveller
    ''' matches, the object comes back with only its initial values.
    ''' </summary>
    Private Function CheckCustomerAddressByCustomerID(ByVal CustomerID As Integer) As GarvolioCustomerAddress
        Dim con As New SqlConnection
        Dim cmd As New SqlCommand
        Dim garvolioAddress As New GarvolioCustomerAddress

        Try
            con.ConnectionString = Me.BuildServiceConnectionString

            Dim select_cmd As String


            ' The LEFT JOIN keeps a traveller who has no primary address. In that case every
            ' ISNULL default applies, so adr_id and adr_rei_id are 0 and the text fields are
            ' empty.
            select_cmd = "select TOP 1 isnull(adr_id,0), isnull(adr_straat,''), isnull(adr_huisnummer,''), isnull(adr_toevoeging,''), isnull(adr_postcode,''), isnull(adr_stad,''), isnull(adr_telefoon,''), isnull(adr_land,''), isnull(adr_gsm,''), isnull(adr_fax,''), isnull(adr_rei_id,0) " & _
                         " From Reizigers LEFT JOIN Adressen ON adr_id = rei_primair where rei_id = @CustomerID"

            Dim rdr As SqlDataReader

            con.Open()
            cmd = New SqlCommand(select_cmd, con)
            cmd.Parameters.AddWithValue("@CustomerID", CustomerID)
            rdr = cmd.ExecuteReader()


            ' TOP 1 means this loop runs at most once. It is effectively an If that copies the
            ' single row.
            While rdr.Read()

                garvolioAddress.adr_id = rdr(0)
                garvolioAddress.adr_straat = rdr(1)
                garvolioAddress.adr_huisnummer = rdr(2)
                garvolioAddress.adr_toevoeging = rdr(3)
                garvolioAddress.adr_postcode = rdr(4)
                garvolioAddress.adr_stad = rdr(5)
                garvolioAddress.adr_telefoon = rdr(6)
                garvolioAddress.adr_land = rdr(7)
                garvolioAddress.adr_gsm = rdr(8)
                garvolioAddress.adr_fax = rdr(9)
                garvolioAddress.adr_rei_id = rdr(10)

            End While
            rdr.Close()
            Return garvolioAddress
        Finally
            con.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads one dossier by dos_id into a GarvolioDossier that InitDossier has prepared first.
    ''' Those prepared values are what the caller receives when no dossier matches.
    ''' </summary>
    Private Function CheckDossierByID(ByVal Dossier As Integer) As GarvolioDossier
        Dim con As New SqlConnection
        Dim cmd As New SqlCommand
        Dim GarvolioDos As New GarvolioDossier
        ' Initialising before the query means a missing dos_id still returns a fully set object
        ' instead of one holding only default values.
        GarvolioDos = InitDossier(GarvolioDos)

        Try
            con.ConnectionString = Me.BuildServiceConnectionString

            Dim select_cmd As String


            ' The column order here fixes the reader indexes 0 to 27 used below. Adding or moving
            ' a column means renumbering every assignment after it. Unlike the others,
            ' dos_aanmaakdatum, dos_sluitverwacht and dos_sluitdatum are not wrapped in ISNULL.
            select_cmd = "select TOP 1 isnull(dos_id,0), isnull(dos_bdr_id,0), dos_aanmaakdatum, ISNULL(dos_betalende,0), ISNULL(dos_betalende_aanhefnaam,'')," &
                         " ISNULL(dos_betalende_adres,''), ISNULL(dos_betalende_bedijf,''), ISNULL(dos_betalende_btw,''), ISNULL(dos_betalende_huisnummer,'')," &
                         " ISNULL(dos_betalende_land,''), ISNULL(dos_betalende_naam,''), ISNULL(dos_betalende_postcode,''), ISNULL(dos_betalende_ref,'')," &
                         " ISNULL(dos_betalende_stad,''), ISNULL(dos_betalende_telefoon,''), ISNULL(dos_betalende_toevoeging,''), ISNULL(dos_betalende_tussen,'')," &
                         " ISNULL(dos_betalende_voornaam,''), isnull(dos_budget,0), isnull(dos_realisatie,0), isnull(dos_vaste_adressen,0), isnull(dos_sub_omschrijving,'')," &
                         " isnull(dos_omschrijving,''), dos_sluitverwacht, dos_sluitdatum, isnull(dos_debiteur,0), isnull(dos_standaard,0), isnull(dos_status,0) " &
                         " From dossiers WHERE DOS_ID=@Dossier"

            Dim rdr As SqlDataReader

            con.Open()
            cmd = New SqlCommand(select_cmd, con)
            cmd.Parameters.AddWithValue("@Dossier", Dossier)
            rdr = cmd.ExecuteReader()


            ' With TOP 1 on a key filter, this copies at most one row.
            While rdr.Read()

                GarvolioDos.dos_id = rdr(0)
                GarvolioDos.dos_bdr_id = rdr(1)
                GarvolioDos.dos_aanmaakdatum = CStr(rdr(2))
                GarvolioDos.dos_betalende = rdr(3)
                GarvolioDos.dos_betalende_aanhefnaam = rdr(4)

                GarvolioDos.dos_betalende_adres = rdr(5)
                GarvolioDos.dos_betalende_bedijf = rdr(6)
                GarvolioDos.dos_betalende_btw = rdr(7)
                GarvolioDos.dos_betalende_huisnummer = rdr(8)
                GarvolioDos.dos_betalende_land = rdr(9)
                GarvolioDos.dos_betalende_naam = rdr(10)
                GarvolioDos.dos_betalende_postcode = rdr(11)
                GarvolioDos.dos_betalende_ref = rdr(12)
                GarvolioDos.dos_betalende_stad = rdr(13)
                GarvolioDos.dos_betalende_telefoon = rdr(14)
                GarvolioDos.dos_betalende_toevoeging = rdr(15)
                GarvolioDos.dos_betalende_tussen = rdr(16)
                GarvolioDos.dos_betalende_voornaam = rdr(17)
                GarvolioDos.dos_budget = rdr(18)
                GarvolioDos.dos_realisatie = rdr(19)
                GarvolioDos.dos_vaste_adressen = rdr(20)
                GarvolioDos.dos_sub_omschrijving = rdr(21)
                GarvolioDos.dos_omschrijving = rdr(22)
                GarvolioDos.dos_sluitverwacht = rdr(23)
                GarvolioDos.dos_sluitdatum = rdr(24)
                GarvolioDos.dos_debiteur = rdr(25)
                GarvolioDos.dos_standaard = rdr(26)
                GarvolioDos.dos_status = rdr(27)


            End While
            rdr.Close()
            Return GarvolioDos
        Finally
            con.Close()
        End Try

    End Function

    ''' <summary>
    ''' Ensures a Subcentrales row exists for TOSID and returns its credentials. The steps are:
    ''' count rows with that TOSID, insert one with a generated password if none exist, then read
    ''' back the active row.
    ''' </summary>
    Private Function RegisterSubAccount(Creator As String, Company As String, Email As String, Phone As String, TOSID As String) As GarvolioSubAccount
        Dim con As New SqlConnection
        Dim cmd As New SqlCommand
        Dim GarvolioSub As New GarvolioSubAccount
        Dim ICount As Integer = 0

        ' These start values are returned unchanged, ResultCode -1 and "FAILED", when a TOSID
        ' already exists but none of its rows has sub_actief=1.
        GarvolioSub.Login = ""
        GarvolioSub.Password = ""
        GarvolioSub.TOSID = ""
        GarvolioSub.ResultCode = -1
        GarvolioSub.ResultMessage = "FAILED"
        ' check if TOSID exists
        Try
            con.ConnectionString = Me.BuildServiceConnectionString

            Dim select_cmd As String


            ' Any exception in this count returns immediately with its message, so no insert is
            ' tried after a failed lookup.
            select_cmd = "select count(*) as Aantal From Subcentrales where sub_tosid=@TOSID"

            con.Open()
            cmd = New SqlCommand(select_cmd, con)
            cmd.Parameters.AddWithValue("@TOSID", If(TOSID, ""))
            ICount = cmd.ExecuteScalar()

        Catch ex As Exception
            GarvolioSub.Login = ""
            GarvolioSub.Password = ""
            GarvolioSub.TOSID = ""
            GarvolioSub.ResultCode = -1
            GarvolioSub.ResultMessage = ex.Message
            Return GarvolioSub
        Finally
            con.Close()
        End Try
        ' insert subaccount if TOSID is not found
        If ICount = 0 Then
            ' Each of the nested Finally blocks calls Close. SqlConnection.Close may be called on
            ' a closed connection, so the double call has no effect.
            Try
                con.ConnectionString = Me.BuildServiceConnectionString

                Dim insert_cmd As String

                insert_cmd = "INSERT INTO Subcentrales (sub_omschrijving, sub_bdr_id, sub_paswoord, sub_tosid, sub_telefoon, sub_email, sub_creator) VALUES (@Company,1,@Password,@TOSID,@Phone,@Email,@Creator)"


                Try
                    con.Open()

                    cmd = New SqlCommand(insert_cmd, con)
                    cmd.Parameters.AddWithValue("@Company", If(Company, ""))
                    ' The password is generated here and stored only in the database. The caller
                    ' receives it through the read-back select below, not from this value.
                    cmd.Parameters.AddWithValue("@Password", GenerateSubAccountPassword())
                    cmd.Parameters.AddWithValue("@TOSID", If(TOSID, ""))
                    cmd.Parameters.AddWithValue("@Phone", If(Phone, ""))
                    cmd.Parameters.AddWithValue("@Email", If(Email, ""))
                    cmd.Parameters.AddWithValue("@Creator", If(Creator, ""))
                    cmd.ExecuteNonQuery()

                    GarvolioSub.Login = ""
                    GarvolioSub.Password = ""
                    GarvolioSub.TOSID = ""
                    GarvolioSub.ResultCode = 0
                    GarvolioSub.ResultMessage = "SUCCESS"

                Catch ex As Exception
                    GarvolioSub.Login = ""
                    GarvolioSub.Password = ""
                    GarvolioSub.TOSID = ""
                    GarvolioSub.ResultCode = -1
                    GarvolioSub.ResultMessage = ex.Message
                    Return GarvolioSub
                Finally
                    con.Close()
                End Try

            Finally
                con.Close()
            End Try
        End If
        ' select subaccount and pass info
        Try
            con.ConnectionString = Me.BuildServiceConnectionString
            Dim select_cmd As String
            ' The read-back filters on sub_actief=1. If a newly inserted row is not active, this
            ' finds nothing, and the result stays ResultCode 0 "SUCCESS" with empty Login,
            ' Password and TOSID.
            select_cmd = "select TOP 1 isnull(sub_paswoord,''), sub_identificatie, sub_tosid From Subcentrales where sub_actief=1 AND sub_tosid = @TOSID"
            Dim rdr As SqlDataReader


            con.Open()
            cmd = New SqlCommand(select_cmd, con)
            cmd.Parameters.AddWithValue("@TOSID", If(TOSID, ""))
            rdr = cmd.ExecuteReader()


            ' Returning inside the loop hands back the first active row. ResultCode 1 tells the
            ' caller that credentials were found, as opposed to 0, which only confirms that an
            ' insert succeeded.
            While rdr.Read()
                GarvolioSub.Password = rdr(0)
                GarvolioSub.Login = rdr(1).ToString
                GarvolioSub.TOSID = rdr(2)
                GarvolioSub.ResultCode = 1
                GarvolioSub.ResultMessage = "SUCCESS"
                Return GarvolioSub
            End While
            rdr.Close()
            Return GarvolioSub
        Catch ex As Exception
            GarvolioSub.Login = ""
            GarvolioSub.Password = ""
            GarvolioSub.TOSID = ""
            GarvolioSub.ResultCode = -1
            GarvolioSub.ResultMessage = ex.Message
            Return GarvolioSub
        Finally
            con.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds a 12-character password: "SOA_" followed by eight characters picked with a
    ''' cryptographic random generator.
    ''' </summary>
    Private Shared Function GenerateSubAccountPassword() As String
        ' The 32 symbols omit I, O, 0 and 1. Because 256 is a multiple of 32, b Mod 32 picks each
        ' symbol with equal chance.
        Const chars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim bytes(7) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Dim sb As New System.Text.StringBuilder("SOA_")
        For Each b As Byte In bytes
            ' Each byte selects one symbol. For example, byte 200 gives 200 Mod 32 = 8, which is
            ' "J" in this string.
            sb.Append(chars(b Mod chars.Length))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Stores Token in Tokens unless it is already there. It returns True both when the token is
    ''' newly inserted and when it already exists, and False only when a database call throws.
    ''' </summary>
    Private Function RegisterToken(Token As String) As Boolean
        Dim ICount As Integer = 0
        Dim con As New SqlConnection
        Dim cmd As New SqlCommand
        ' check if token exists
        Try
            con.ConnectionString = Me.BuildServiceConnectionString

            Dim select_cmd As String


            ' A null Token is stored and searched as an empty string, so a null token and an empty
            ' token count as the same value.
            select_cmd = "select count(*) as Aantal From Tokens where tok_token=@Token"

            con.Open()
            cmd = New SqlCommand(select_cmd, con)
            cmd.Parameters.AddWithValue("@Token", If(Token, ""))
            ICount = cmd.ExecuteScalar()

        Catch ex As Exception
            Return False
        Finally
            con.Close()
        End Try
        ' insert token
        If ICount = 0 Then

            Try
                con.ConnectionString = Me.BuildServiceConnectionString

                Dim insert_cmd As String

                insert_cmd = "INSERT INTO Tokens (tok_token) VALUES (@Token)"


                Try
                    con.Open()

                    cmd = New SqlCommand(insert_cmd, con)
                    cmd.Parameters.AddWithValue("@Token", If(Token, ""))
                    ' ExecuteScalar runs the INSERT only for its side effect. Its return value is
                    ' ignored.
                    cmd.ExecuteScalar()
                    Return True

                Catch ex As Exception
                    Return False
                Finally
                    con.Close()
                End Try

            Finally
                con.Close()
            End Try
        End If
        ' This line is reached when the token already existed, so finding a duplicate is reported
        ' as success.
        Return True
    End Function

End Class
