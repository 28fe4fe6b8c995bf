' Implements SOAP web methods of the partial Garvolio service that return car, car-type, GPS,
' centrale, ESV and chat data. Each method first checks the caller with CheckUser (terminal, login
' code, password), CheckESV (login code, password) or CheckMAC, and on failure returns a result
' with Resultcode -1, an empty DataSet, or whatever the helper returns when handed False. Some
' methods query SQL Server directly through BuildServiceConnectionString; others pass an
' authenticated flag to helpers such as CheckCarTypesInfo, CheckESVInfo and
' CheckDriverSheetInfoByCarNumber. Status is reported through Resultcode (0 success, -1 failure,
' -2 no records in the chat method) and ResultMessage, and connections are closed in Finally
' blocks.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Xml.Serialization
Imports System.Web
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mail

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Request active carsheet information
    ''' </summary>
    <WebMethod(Description:="Request active carsheet information")> _
    Public Function RequestGarvolioCarSheetInfo(Terminal As String, Logincode As String, Password As String, TransferCar As String, DriverID As Integer) As GarvolioDriverSheetInfo
        ' This object is only returned when authentication fails; the success path returns the
        ' sheet built by CheckDriverSheetInfoByCarNumber instead.
        Dim result As New GarvolioDriverSheetInfo

        If CheckUser(Terminal, Logincode, Password) = False Then
            result.Resultcode = -1
            result.ResultMessage = "USER NOT FOUND"
            Return result
        End If
        Dim CarInfo As New GarvolioCarInfo
        Dim DriverInfo As New GarvolioDriverInfo
        Dim cnDatabase As New SqlConnection
        Dim cmDatabase As New SqlCommand
        Dim sql As String
        Dim sdrReader As SqlDataReader
        ' The Try has no Catch, so a connection or query exception reaches the SOAP caller after
        ' the Finally block closes the connection.
        Try
            cnDatabase.ConnectionString = BuildServiceConnectionString()

            ' TOP 1 limits the match to a single active car. The isnull wrappers return 0 instead
            ' of NULL for those columns, while wag_kenteken, wag_imei, wag_model, wag_merk,
            ' wag_bct_identificatie, wag_type and wag_bdr_id come back exactly as stored.
            sql = "select TOP 1 wag_id, wag_omschrijving, isnull(wag_taxis,0), wag_kenteken, wag_imei, isnull(wag_apk,0), isnull(wag_vergunning,0), wag_model, wag_merk, isnull(wag_apk_datum,0), isnull(wag_taxameter_keuring,0), isnull(wag_bct_keuring,0), isnull(wag_bct_activering,0), wag_bct_identificatie, isnull(wag_lopers,0), isnull(wag_rollers,0), wag_type, wag_bdr_id From Wagens where wag_actief=1 AND wag_taxis = @TransferCar"

            cnDatabase.Open()

            cmDatabase = New SqlCommand(sql, cnDatabase)
            ' A null TransferCar is sent as an empty string so the parameter always carries a
            ' value.
            cmDatabase.Parameters.AddWithValue("@TransferCar", If(TransferCar, ""))
            sdrReader = cmDatabase.ExecuteReader()

            ' Because of TOP 1 this loop body runs at most once. The ordinals 0 to 17 follow the
            ' select list, so reordering or adding columns in the query requires matching index
            ' changes here.
            While sdrReader.Read()
                CarInfo.wag_id = sdrReader.Item(0)
                CarInfo.wag_omschrijving = sdrReader.Item(1)
                CarInfo.wag_taxis = sdrReader.Item(2)
                CarInfo.wag_kenteken = sdrReader.Item(3)
                CarInfo.wag_imei = sdrReader.Item(4)
                CarInfo.wag_apk = sdrReader.Item(5)
                CarInfo.wag_vergunning = sdrReader.Item(6)
                CarInfo.wag_model = sdrReader.Item(7)
                CarInfo.wag_merk = sdrReader.Item(8)
                CarInfo.wag_apk_datum = sdrReader.Item(9)
                CarInfo.wag_taxameter_keuring = sdrReader.Item(10)
                CarInfo.wag_bct_keuring = sdrReader.Item(11)
                CarInfo.wag_bct_activering = sdrReader.Item(12)
                CarInfo.wag_bct_identificatie = sdrReader.Item(13)
                CarInfo.wag_lopers = sdrReader.Item(14)
                CarInfo.wag_rollers = sdrReader.Item(15)
                CarInfo.wag_type = sdrReader.Item(16)
                CarInfo.wag_bdr_id = sdrReader.Item(17)
                ' Resultcode and ResultMessage on CarInfo are only set when a row was actually
                ' read.
                CarInfo.Resultcode = 0
                CarInfo.ResultMessage = "SUCCESS"
            End While
            sdrReader.Close()
        Finally
            cnDatabase.Close()
        End Try
        DriverInfo = CheckDriverInfo(DriverID)


        Dim CarSheetInfo As GarvolioDriverSheetInfo
        ' Only wag_id from the car read above reaches the response. If no active car matched,
        ' CarInfo keeps its initial values and the sheet is looked up with that id.
        CarSheetInfo = CheckDriverSheetInfoByCarNumber(CarInfo.wag_id)

        Return CarSheetInfo
    End Function


    ''' <summary>
    ''' Request active car types information
    ''' </summary>
    <WebMethod(Description:="Request active car types information")> _
   Public Function RequestGarvolioCarTypesInfo(Terminal As String, Logincode As String, Password As String) As GarvolioCarTypesInfo()
        ' The authentication outcome is passed to CheckCarTypesInfo as a flag, and both branches
        ' return that helper's array, so the unauthenticated shape is decided by the helper.
        If CheckUser(Terminal, Logincode, Password) = False Then
            Return CheckCarTypesInfo(False)
        End If

        Return CheckCarTypesInfo(True)
    End Function

    ''' <summary>
    ''' Request realtime GPS locations from cars in service
    ''' </summary>
    <WebMethod(Description:="Request realtime GPS locations from cars in service")> _
    Public Function RequestGarvolioCarLocations(Terminal As String, Logincode As String, Password As String, TotalRecords As Integer) As GarvolioCarLocations()
        ' TotalRecords is forwarded unchanged in both branches; CheckCarGPSInformations decides
        ' what a False flag returns.
        If CheckUser(Terminal, Logincode, Password) = False Then
            Return CheckCarGPSInformations(False, TotalRecords)
        End If

        Return CheckCarGPSInformations(True, TotalRecords)
    End Function


    ''' <summary>
    ''' Request cars on Taxis Garvolio network by Taxis number
    ''' </summary>
    <WebMethod(Description:="Request cars on Taxis Garvolio network by Taxis number")> _
    Public Function RequestGarvolioCarsByTaxisNumber(Terminal As String, Logincode As String, Password As String) As GarvolioActiveCarsMessage
        ' A failed login returns an empty car list with Resultcode -1 instead of throwing.
        If CheckUser(Terminal, Logincode, Password) = False Then
            Dim resultnousr As New GarvolioActiveCarsMessage
            resultnousr.CommaSeparatedCars = ""
            resultnousr.Resultcode = -1
            resultnousr.ResultMessage = "USER NOT FOUND"
            Return resultnousr
        End If

        Dim CarsArea As String
        Dim cnDatabase As New SqlConnection
        Dim cmDatabase As New SqlCommand
        Dim sdrReader As SqlDataReader
        Dim sql As String
        Dim resultMessage As New GarvolioActiveCarsMessage
        CarsArea = ""
        Try
            cnDatabase.ConnectionString = BuildServiceConnectionString()
            ' Only cars with wag_bdr_id 1 that are active are listed, in ascending wag_taxis
            ' order; a NULL number is returned as 0.
            sql = "select isnull(wag_taxis,0) From Wagens where wag_bdr_id=1 AND wag_actief=1 order by wag_taxis"
            cnDatabase.Open()
            cmDatabase = New SqlCommand(sql, cnDatabase)
            sdrReader = cmDatabase.ExecuteReader()
            While sdrReader.Read()
                ' Each value is followed by a space, so rows 12, 15 and 20 build "12 15 20 ".
                CarsArea = CarsArea & sdrReader(0) & " "
            End While
            sdrReader.Close()
            ' Trim removes the trailing space and Replace turns the separators into commas: "12 15
            ' 20 " becomes "12,15,20". With no rows the result is an empty string.
            resultMessage.CommaSeparatedCars = Trim(CarsArea).Replace(" ", ",")
            resultMessage.Resultcode = 0
            resultMessage.ResultMessage = "SUCCESS"
            Return resultMessage
        Catch ex As Exception
            resultMessage.CommaSeparatedCars = ""
            resultMessage.Resultcode = -1
            resultMessage.ResultMessage = "MESSAGE REQUEST FAILED"
            Return resultMessage
        Finally
            cnDatabase.Close()
        End Try

    End Function

    ''' <summary>
    ''' Request subcentrales from Taxis Garvolio server by GPS <A HREF='http://www.rideinfo.example/'>More info</A>
    ''' </summary>
    <WebMethod(Description:="Request subcentrales from Taxis Garvolio server by GPS <A HREF='http://www.rideinfo.example/'>More info</A>")> _
    Public Function RequestGarvolioCentrales(Terminal As String, Logincode As String, Password As String, CarIMEI As String, CarGPS As GarvolioGPS, Language As String) As DataSet
        ' A failed login returns an empty DataSet with no tables, the same shape as the Catch
        ' path, so callers receive no error detail either way.
        Dim resultMessage As New DataSet
        If CheckUser(Terminal, Logincode, Password) = False Then
            Return resultMessage
        End If
        ' The password is masked in the log text, while the terminal, login code and IMEI are
        ' written as received.
        Dim strMessage As String = "RequestGarvolioCentrales " & vbCrLf & "Terminal: " & Terminal & vbCrLf & "Logincode: " & Logincode & vbCrLf & "Password: ********" & vbCrLf & "IMEI: " & CarIMEI & vbCrLf
        Dim strSource As String = "Taxis Garvolio Soap Server"
        Dim strLog As String = "Taxis Garvolio Soap Server"

        ' These event log calls run outside the Try, so an exception from SourceExists,
        ' CreateEventSource or WriteEntry propagates to the caller.
        If Not EventLog.SourceExists(strSource) Then
            EventLog.CreateEventSource(strSource, strLog)
        End If

        EventLog.WriteEntry(strSource, strMessage, EventLogEntryType.Information, 234)

        Dim CentralesLocation As New GarvolioGPSLocation
        ' The caller's credentials are reused for the reverse geocode. Its LocalityName,
        ' PostalCodeNumber, AdministrativeAreaName and CountryNameCode drive both the log entry
        ' and the taxisnet filter below.
        CentralesLocation = RequestGarvolioAddressFromGPS(Terminal, Logincode, Password, CarGPS.Latitude, CarGPS.Longitude)


        strSource = "Taxis Garvolio Soap Server"
        strLog = "Taxis Garvolio Soap Server"
        strMessage = "RequestGarvolioAddressFromGPS " & vbCrLf & "LocalityName: " & CentralesLocation.LocalityName _
            & vbCrLf & "PostalCodeNumber: " & CentralesLocation.PostalCodeNumber _
            & vbCrLf & "StreetNumber: " & CentralesLocation.StreetNumber _
            & vbCrLf & "ThoroughfareName: " & CentralesLocation.ThoroughfareName _
            & vbCrLf & vbCrLf & "AdministrativeAreaName: " & CentralesLocation.AdministrativeAreaName


        If Not EventLog.SourceExists(strSource) Then
            EventLog.CreateEventSource(strSource, strLog)
        End If

        EventLog.WriteEntry(strSource, strMessage, EventLogEntryType.Information, 234)


        Dim GarvolioTerminalInfo As New GarvolioTerminal

        GarvolioTerminalInfo = CheckTerminalInfo(Terminal, Logincode, Password)

        Try
            ' The connection is not opened here because SqlDataAdapter.Fill opens a closed
            ' connection itself and closes it again afterwards.
            Dim cnDatabase As New SqlConnection
            cnDatabase.ConnectionString = BuildServiceConnectionString()
            Dim sqlSelect As String
            Dim daAdminAdapter As SqlDataAdapter
            Dim dsAdminData As DataSet
            Dim TaxisnetFields As String


            Dim WhereClause As String
            sqlSelect = ""
            TaxisnetFields = ""
            WhereClause = ""
            Dim locationPostalCode As Integer = 0
            ' Only the first four characters of the postal code are used. For example "1234AB"
            ' yields 1234, while "AB12" is not numeric and leaves the value at 0, which selects
            ' the locality-based clause.
            If IsNumeric(Left(CentralesLocation.PostalCodeNumber, 4)) = True Then
                locationPostalCode = Left(CentralesLocation.PostalCodeNumber, 4)
            Else
                locationPostalCode = 0
            End If

            TaxisnetFields = "tax_bedrijfsnaam, tax_stad, tax_tel_centrale, tax_email_centrale, tax_soap_adres, tax_subcentrale, tax_methode"
            ' With a postal code, rows whose first four postcode characters fall within 100 of it
            ' match; for 1234 that is 1134 through 1334 inclusive. Non-numeric tax_postcode values
            ' become 0 through try_cast and isnull. The integer is concatenated into the SQL text,
            ' while the string values go through parameters.
            If locationPostalCode > 0 Then
                ' The OR alternatives are wrapped in one outer parenthesis, so tax_actief = 1 and
                ' an expiry date not yet passed apply to every alternative. Province matches need
                ' tax_target 1, country matches need tax_target 2, and tax_target 3 rows always
                ' qualify.
                WhereClause = "(((isnull(try_cast(left(tax_postcode,4) as integer),0) " & " >= (" & locationPostalCode & " - 100)) AND (isnull(try_cast(left(tax_postcode,4) as integer),0) " & " <= (" & locationPostalCode & " + 100)))" & " or ((upper(tax_provincie) = upper(@AdministrativeAreaName)) AND (tax_target=1))" & " or ((upper(tax_land) = upper(@CountryNameCode)) AND (tax_target=2))" & " or (tax_target=3))" & " and (tax_actief = 1)" & " and (tax_vervaldatum >= GETDATE())"
            Else
                ' Without a usable postal code, an exact tax_stad match on LocalityName with
                ' tax_target 0 replaces the postcode range. AND binds tighter than OR, so each
                ' tax_target condition stays paired with its own comparison.
                WhereClause = "((tax_stad = @LocalityName) AND (tax_target=0)" & " or ((upper(tax_provincie) = upper(@AdministrativeAreaName)) AND (tax_target=1))" & " or ((upper(tax_land) = upper(@CountryNameCode)) AND (tax_target=2))" & " or (tax_target=3))" & " and (tax_actief = 1)" & " and (tax_vervaldatum >= GETDATE())"
            End If

            sqlSelect = "select " & TaxisnetFields & " from taxisnet where " & WhereClause & " order by tax_bedrijfsnaam"

            strSource = "Taxis Garvolio Soap Server"
            strLog = "Taxis Garvolio Soap Server"
            ' The logged SQL contains parameter names, not the values sent with them.
            strMessage = "SQL selector " & vbCrLf & sqlSelect

            If Not EventLog.SourceExists(strSource) Then
                EventLog.CreateEventSource(strSource, strLog)
            End If

            EventLog.WriteEntry(strSource, strMessage, EventLogEntryType.Information, 234)

            daAdminAdapter = New SqlDataAdapter(sqlSelect, cnDatabase)
            ' @LocalityName is added only when the locality clause is used, since only that clause
            ' references it. Null location fields are sent as empty strings.
            If locationPostalCode <= 0 Then
                daAdminAdapter.SelectCommand.Parameters.AddWithValue("@LocalityName", If(CentralesLocation.LocalityName, ""))
            End If
            daAdminAdapter.SelectCommand.Parameters.AddWithValue("@AdministrativeAreaName", If(CentralesLocation.AdministrativeAreaName, ""))
            daAdminAdapter.SelectCommand.Parameters.AddWithValue("@CountryNameCode", If(CentralesLocation.CountryNameCode, ""))
            dsAdminData = New DataSet
            ' The returned DataSet holds one table named "Taxisnet" with the seven TaxisnetFields
            ' columns, ordered by tax_bedrijfsnaam.
            daAdminAdapter.Fill(dsAdminData, "Taxisnet")
            Return dsAdminData
        Catch ex As Exception
            Dim dsEmptyData As New DataSet
            Return dsEmptyData
        End Try


    End Function


    ''' <summary>
    ''' Request not active cars on Taxis Garvolio network
    ''' </summary>
    <WebMethod(Description:="Request not active cars on Taxis Garvolio network")> _
    Public Function RequestGarvolioNotActiveCars(MAC As String) As GarvolioNotActiveCarsMessage
        ' This method authenticates by MAC value alone, with no terminal or login code.
        If CheckMAC(MAC) = False Then
            Dim resultmac As New GarvolioNotActiveCarsMessage
            resultmac.CommaSeparatedCars = ""
            resultmac.Resultcode = -1
            resultmac.ResultMessage = "MAC ADDRESS INVALID"
            Return resultmac
        End If

        Dim CarsArea As String
        Dim cnDatabase As New SqlConnection
        Dim cmDatabase As New SqlCommand
        Dim sdrReader As SqlDataReader
        Dim sql As String
        Dim resultMessage As New GarvolioNotActiveCarsMessage
        CarsArea = ""
        Try
            cnDatabase.ConnectionString = BuildServiceConnectionString()
            ' Lists active company-1 cars that appear in no ritstaten row with lsn_status 0 and
            ' whose wag_apk_datum is still in the future. The result is built into the same
            ' comma-separated string as RequestGarvolioCarsByTaxisNumber.
            sql = "select isnull(wag_taxis,0) as wag_taxis From Wagens where not wag_id in (select lsn_wag_id from ritstaten where lsn_status=0) AND (wag_apk_datum > GETDATE()) AND wag_bdr_id=1 AND wag_actief=1 order by wag_taxis"
            cnDatabase.Open()
            cmDatabase = New SqlCommand(sql, cnDatabase)
            sdrReader = cmDatabase.ExecuteReader()
            While sdrReader.Read()
                CarsArea = CarsArea & sdrReader(0) & " "
            End While
            sdrReader.Close()
            resultMessage.CommaSeparatedCars = Trim(CarsArea).Replace(" ", ",")
            resultMessage.Resultcode = 0
            resultMessage.ResultMessage = "SUCCESS"
            Return resultMessage
        Catch ex As Exception
            resultMessage.CommaSeparatedCars = ""
            resultMessage.Resultcode = -1
            resultMessage.ResultMessage = "MESSAGE REQUEST FAILED"
            Return resultMessage
        Finally
            cnDatabase.Close()
        End Try

    End Function

    ''' <summary>
    ''' Request active ESV messages from Taxis Garvolio network
    ''' </summary>
    <WebMethod(Description:="Request active ESV messages from Taxis Garvolio network")> _
    Public Function RequestGarvolioESVInformation(Pushcode As String, Logincode As String, Password As String) As GarvolioESVmessagesResult
        ' Even on a failed login, GarvolioESVMessages is filled by CheckESVInfo with False, so the
        ' list content for that case comes from the helper.
        Dim result As New GarvolioESVmessagesResult
        If CheckESV(Logincode, Password) = False Then
            result.GarvolioESVMessages = CheckESVInfo(False, Logincode, Password)
            result.Resultcode = -1
            result.ResultMessage = "USER NOT FOUND"
            Return result
        End If

        Dim cnDatabase As New SqlConnection
        Dim cmDatabase As New SqlCommand

        ' If CheckESVInfo(True, ...) throws, the Catch calls it again with False and returns the
        ' exception text as ResultMessage. An exception from that second call propagates to the
        ' caller.
        Try
            result.GarvolioESVMessages = CheckESVInfo(True, Logincode, Password)
            result.Resultcode = 0
            result.ResultMessage = "SUCCESS"
            Return result
        Catch ex As Exception
            result.GarvolioESVMessages = CheckESVInfo(False, Logincode, Password)
            result.Resultcode = -1
            result.ResultMessage = ex.Message
            Return result
        Finally
            cnDatabase.Close()
        End Try


    End Function

    ''' <summary>
    ''' Request ESV trips from Taxis Garvolio network
    ''' </summary>
    <WebMethod(Description:="Request ESV trips from Taxis Garvolio network")> _
    Public Function RequestGarvolioESVTrips(Pushcode As String, Logincode As String, Password As String, StartDate As DateTime, EndDate As DateTime) As GarvolioESVTripsResult
        ' Same pattern as RequestGarvolioESVInformation. StartDate and EndDate are passed to
        ' CheckESVTripInfo unchanged in all three calls, with no range check here.
        Dim result As New GarvolioESVTripsResult
        If CheckESV(Logincode, Password) = False Then
            result.GarvolioESVTrips = CheckESVTripInfo(False, Logincode, Password, StartDate, EndDate)
            result.Resultcode = -1
            result.ResultMessage = "USER NOT FOUND"
            Return result
        End If

        Dim cnDatabase As New SqlConnection
        Dim cmDatabase As New SqlCommand

        Try
            result.GarvolioESVTrips = CheckESVTripInfo(True, Logincode, Password, StartDate, EndDate)
            result.Resultcode = 0
            result.ResultMessage = "SUCCESS"
            Return result
        Catch ex As Exception
            result.GarvolioESVTrips = CheckESVTripInfo(False, Logincode, Password, StartDate, EndDate)
            result.Resultcode = -1
            result.ResultMessage = ex.Message
            Return result
        Finally
            cnDatabase.Close()
        End Try


    End Function

    ''' <summary>
    '''  Request ESV relations from Taxis Garvolio network
    ''' </summary>
    <WebMethod(Description:="Request ESV relations from Taxis Garvolio network")> _
    Public Function RequestGarvolioESVRelations(Logincode As String, Password As String, BirthDate As DateTime, Zip As String, BSN As String) As GarvolioESVRelationsResult
        ' Same pattern as the other ESV methods; BirthDate, Zip and BSN are forwarded to
        ' CheckESVRelationInfo unchanged on every path.
        Dim result As New GarvolioESVRelationsResult
        If CheckESV(Logincode, Password) = False Then
            result.GarvolioESVRelations = CheckESVRelationInfo(False, Logincode, Password, BirthDate, Zip, BSN)
            result.Resultcode = -1
            result.ResultMessage = "USER NOT FOUND"
            Return result
        End If

        Dim cnDatabase As New SqlConnection
        Dim cmDatabase As New SqlCommand

        Try
            result.GarvolioESVRelations = CheckESVRelationInfo(True, Logincode, Password, BirthDate, Zip, BSN)
            result.Resultcode = 0
            result.ResultMessage = "SUCCESS"
            Return result
        Catch ex As Exception
            result.GarvolioESVRelations = CheckESVRelationInfo(False, Logincode, Password, BirthDate, Zip, BSN)
            result.Resultcode = -1
            result.ResultMessage = ex.Message
            Return result
        Finally
            cnDatabase.Close()
        End Try


    End Function


    ''' <summary>
    ''' Request pending chat messages from Taxis Garvolio server
    ''' </summary>
    <WebMethod(Description:="Request pending chat messages from Taxis Garvolio server")> _
    Public Function RequestGarvolioChatbox(Terminal As String, Logincode As String, Password As String, TotalRecords As Integer) As GarvolioChatMessage
        Dim result As New GarvolioChatMessage
        If CheckUser(Terminal, Logincode, Password) = False Then
            result.Resultcode = -1
            result.ResultMessage = "USER NOT FOUND"
            Return result
        End If
        Dim GarvolioTerminalInfo As New GarvolioTerminal

        ' The Wagen value from the terminal record selects which car's message box is read below.
        GarvolioTerminalInfo = CheckTerminalInfo(Terminal, Logincode, Password)

        Dim GarvolioChatMessagesResult As New GarvolioChatMessage
        Dim cnDatabase As New SqlConnection
        Dim cmDatabase As New SqlCommand
        Try
            cnDatabase.ConnectionString = BuildServiceConnectionString()

            Dim sql As String
            Dim FieldNames As String
            Dim sdrReader As SqlDataReader
            FieldNames = ""
            FieldNames = "bbo_id, bbo_datum, bbo_pakket, bbo_actie"

            ' TotalRecords and Wagen are concatenated into the SQL text. With TotalRecords 5 and
            ' Wagen 42 the query reads "select top 5 … where bbo_wag_id =  42 …", returning
            ' unprocessed rows (bbo_verwerkt=0) with action 98 or 99, lowest bbo_id first.
            sql = "select top " & TotalRecords & " " & FieldNames & " from berichtenbox where bbo_wag_id = " & " " & GarvolioTerminalInfo.Wagen & " AND bbo_verwerkt=0 AND ((bbo_actie=98) OR (bbo_actie=99)) order by bbo_id"


            cnDatabase.Open()
            cmDatabase = New SqlCommand(sql, cnDatabase)
            sdrReader = cmDatabase.ExecuteReader()
            Dim [Continue] As Boolean
            [Continue] = sdrReader.HasRows
            ' These defaults are set before reading, so an empty result returns Resultcode -2 with
            ' "NO RECORDS", an empty package and zero ids.
            GarvolioChatMessagesResult.Resultcode = -2
            GarvolioChatMessagesResult.ResultMessage = "NO RECORDS"
            GarvolioChatMessagesResult.bbo_pakket = ""
            GarvolioChatMessagesResult.bbo_id = 0
            GarvolioChatMessagesResult.bbo_soort = 0
            If [Continue] = True Then
                ' Each row overwrites the same fields, so only the last row read is returned. For
                ' example, TotalRecords 3 with ids 7, 9 and 12 returns id 12. bbo_actie is stored
                ' in bbo_soort, and no row is marked as processed here.
                While sdrReader.Read()
                    GarvolioChatMessagesResult.bbo_id = sdrReader.Item(0)
                    GarvolioChatMessagesResult.bbo_datum = sdrReader.Item(1)
                    GarvolioChatMessagesResult.bbo_pakket = sdrReader.Item(2)
                    GarvolioChatMessagesResult.bbo_soort = sdrReader.Item(3)
                    GarvolioChatMessagesResult.Resultcode = 0
                    GarvolioChatMessagesResult.ResultMessage = "SUCCESS"
                End While
            End If
            sdrReader.Close()
            Return GarvolioChatMessagesResult
        Catch ex As Exception
            GarvolioChatMessagesResult.Resultcode = -1
            GarvolioChatMessagesResult.ResultMessage = "MESSAGE REQUEST FAILED"
            Return GarvolioChatMessagesResult
        Finally
            cnDatabase.Close()
        End Try
    End Function


End Class
