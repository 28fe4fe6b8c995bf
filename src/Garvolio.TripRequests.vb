Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports System.Web
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Math
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region " Methods "

    ''' <summary>
    ''' Returns up to TotalRecords rows of a fixed column subset from planning for one driver sheet,
    ''' limited to the car linked to the calling terminal. A failed login and any exception both
    ''' yield an empty DataSet, so callers cannot tell a rejection or a failure from a sheet with no
    ''' rows.
    ''' </summary>
    <WebMethod(Description:="Request mobile trips by driversheet from Taxis Garvolio server (limited dataset)")> Public Function RequestGarvolioMobileTripsByDriverSheet(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TotalRecords As Integer, ByVal DriverSheetID As Integer) As DataSet
        If Not CheckUser(Terminal, Logincode, Password) Then Return New DataSet
        Dim ThisTerminal As New GarvolioTerminal
        ' The terminal record supplies Wagen, which the query below uses to restrict rows to this
        ' terminal's car.
        ThisTerminal = CheckTerminalInfo(Terminal, Logincode, Password)
        Try
            Dim cn As New SqlConnection()
            cn.ConnectionString = BuildServiceConnectionString()
            If Len(TotalRecords.ToString) = 0 Then TotalRecords = 0
            ' Zero means "use the default", so a caller passing 0 gets at most 50 rows. Any other
            ' value is placed directly after TOP.
            If TotalRecords = 0 Then TotalRecords = 50
            Dim FieldSelect As String
            Dim sDa As SqlDataAdapter
            ' This narrower column list is the only difference from
            ' RequestGarvolioTripsByDriversheet, which selects every column with the same filter
            ' and ordering.
            FieldSelect = "pla_id, pla_datum, pla_tijdstip, pla_ophstraat, pla_ophnummer, pla_ophnummertoe, pla_ophpostcode, pla_ophstad, pla_besstraat, pla_bestnummer, pla_bestnummertoe, pla_bestpostcode, pla_beststad, pla_opmerking, pla_rolstoel, pla_lopers, pla_rollers, pla_soortvervoer, pla_bedrag, pla_naam_reiziger, pla_status, pla_voorin, pla_begeleiding, pla_tekst, pla_rc, pla_vlucht, pla_soap_status, pla_extern_statuscode, pla_vip, pla_telefoon, pla_bellen, pla_oph_latitude, pla_oph_longitude, pla_best_latitude, pla_best_longitude"
            ' Rows must match both the terminal's car and the given driver sheet number. Sorting
            ' by pla_datum descending means TOP keeps the most recent trips.
            sDa = New SqlDataAdapter("select top " & TotalRecords & " " & FieldSelect & " from planning where pla_wagen =  " & ThisTerminal.Wagen & " AND (pla_lsn=" & DriverSheetID & ") order by pla_datum desc", cn)
            Dim sDs As New DataSet()
            ' Fill names the result table Planning inside the returned DataSet.
            sDa.Fill(sDs, "Planning")
            Return sDs
        Catch ex As Exception
            ' A new empty DataSet is returned, not whatever was partly filled before the
            ' exception.
            Dim sDs As New DataSet
            Return sDs
        End Try
    End Function

    <WebMethod(Description:="Request mobile booking hours and status")> Public Function RequestGarvolioHours() As GarvolioHours
        ' Pass-through with no credential check: any caller receives the CheckHours result.
        Return CheckHours()
    End Function

    <WebMethod(Description:="Request latest news and information")> Public Function RequestGarvolioNewsInfo() As GarvolioNewsInfo
        Return CheckNewsInfo()
    End Function

    <WebMethod(Description:="Request latest news and information by TOS")> Public Function RequestGarvolioNewsInfoByTOS(ByVal TOS As String) As GarvolioNewsInfo
        ' TOS is handed unchanged to CheckNewsInfoByTOS. As with the plain news call, no login is
        ' required.
        Return CheckNewsInfoByTOS(TOS)
    End Function

    ''' <summary>
    ''' Unlike most methods here, this one checks no credentials. It writes the request details to
    ''' the Windows event log and then asks RegisterSubAccount for the new account.
    ''' </summary>
    <WebMethod(Description:="Request subcentral account information from Taxis Garvolio network")> Public Function RequestGarvolioSubcentralAccount(ByVal Creator As String, ByVal Company As String, ByVal Email As String, ByVal Phone As String, ByVal TOSID As String) As GarvolioSubAccount
        Dim SourceDesc As String = "Taxis Garvolio Soap Server"
        Dim SourceLog As String = "Taxis Garvolio Soap Server"
        Dim LogMessage As String = "RequestGarvolioSubcentralAccount " & vbNewLine & "Company: " & Company & vbNewLine & "Email: " & Email & vbNewLine & "Phone: " & Phone & vbNewLine & "Creator: " & Creator & vbNewLine & "TOSID: " & TOSID & vbNewLine
        ' The event source is created on first use, and the source and its log share the same
        ' name.
        If Not System.Diagnostics.EventLog.SourceExists(SourceDesc) Then
            System.Diagnostics.EventLog.CreateEventSource(SourceDesc, SourceLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(SourceDesc, LogMessage, EventLogEntryType.Information, 234)
        Try
            Dim NewSubAccount As New GarvolioSubAccount
            NewSubAccount = RegisterSubAccount(Creator, Company, Email, Phone, TOSID)
            Return NewSubAccount
        Catch ex As Exception
            Dim NewSubAccount As New GarvolioSubAccount
            NewSubAccount.ResultCode = -1
            NewSubAccount.ResultMessage = ex.Message
            Return NewSubAccount
        End Try
    End Function

    <WebMethod(Description:="Request active tariff information")> Public Function RequestGarvolioTariffInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As GarvolioTariffInfo()
        If Not CheckUser(Terminal, Logincode, Password) Then
            ' A failed login still receives tariff data. The Boolean tells CheckTariffInfo whether
            ' the user was authenticated, and CheckTariffInfo decides what that changes.
            Return CheckTariffInfo(False)
        End If
        Return CheckTariffInfo(True)
    End Function

    <WebMethod(Description:="Request terminal information")> Public Function RequestGarvolioTerminalInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As GarvolioTerminal
        ' This passes straight through; any credential handling happens inside CheckTerminalInfo.
        Return CheckTerminalInfo(Terminal, Logincode, Password)
    End Function

    <WebMethod(Description:="Request ticket information")> Public Function RequestGarvolioTicketInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TripID As Integer) As GarvolioTicketResponse
        Dim ThisGarvolioTicketResponse As New GarvolioTicketResponse
        If Not CheckUser(Terminal, Logincode, Password) Then
            ' A rejected login gets a filled response object rather than an exception, and the
            ' ticket lookup is skipped.
            ThisGarvolioTicketResponse.Resultcode = -1
            ThisGarvolioTicketResponse.ResultMessage = "USER NOT FOUND"
            Return ThisGarvolioTicketResponse
        End If
        ' The credentials are passed on again, so CheckGarvolioTicketInfo receives the same login
        ' already checked above.
        Return CheckGarvolioTicketInfo(Terminal, Logincode, Password, TripID)
    End Function

    <WebMethod(Description:="Request trip status information by internal id")> Public Function RequestGarvolioTripInternalInfo(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal InternalTripID As Integer) As GarvolioTripStatusInfoResponse
        Dim ThisGarvolioInternalResponse As New GarvolioTripStatusInfoResponse
        If Not CheckUser(Terminal, Logincode, Password) Then
            ' This follows the same pattern as the ticket call: -1 and USER NOT FOUND, with no
            ' lookup.
            ThisGarvolioInternalResponse.Resultcode = -1
            ThisGarvolioInternalResponse.ResultMessage = "USER NOT FOUND"
            Return ThisGarvolioInternalResponse
        End If
        Return CheckGarvolioInternalInfo(Terminal, Logincode, Password, InternalTripID)
    End Function

    ''' <summary>
    ''' Returns all planning columns for the terminal's car, limited to rows with pla_mut=1. The
    ''' rows can also be narrowed to one passenger and are filtered by a status chosen through
    ''' TripStatus.
    ''' </summary>
    <WebMethod(Description:="Request trips from Taxis Garvolio server")> Public Function RequestGarvolioTrips(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TotalRecords As Integer, ByVal PassengerID As Integer, ByVal ConfirmationStatus As Integer, ByVal TripStatus As String) As DataSet
        If Not CheckUser(Terminal, Logincode, Password) Then Return New DataSet
        Dim ThisTerminal As New GarvolioTerminal
        ThisTerminal = CheckTerminalInfo(Terminal, Logincode, Password)
        Try
            Dim cn As New SqlConnection()
            cn.ConnectionString = BuildServiceConnectionString()
            Dim sQuery As String
            Dim FieldSelect As String
            sQuery = ""
            ' An empty TripStatus defaults to "W". For example, TotalRecords 0, PassengerID 0 and
            ' TripStatus "" return the first 50 W rows for the car across all passengers.
            If Len(TripStatus) = 0 Then TripStatus = "W"
            If Len(TotalRecords.ToString) = 0 Then TotalRecords = 0
            If TotalRecords = 0 Then TotalRecords = 50
            If Len(ConfirmationStatus.ToString) = 0 Then ConfirmationStatus = 0
            If Len(PassengerID.ToString) = 0 Then PassengerID = 0
            Dim sDa As SqlDataAdapter
            FieldSelect = "*"
            ' The special value "A" widens the filter to statuses T, K and R together instead of a
            ' single status.
            If TripStatus = "A" Then
                ' Only a positive PassengerID filters on pla_reiziger. Zero or a negative value
                ' lists every passenger.
                If PassengerID > 0 Then
                    ' In this ORDER BY only pla_datumtijd is descending; pla_route, pla_van and
                    ' pla_naar sort ascending.
                    sQuery = "select top " & TotalRecords & " " & FieldSelect & " from planning where (pla_mut=1) and pla_wagen =  " & ThisTerminal.Wagen & " AND ((pla_status='T') OR (pla_status='K') OR (pla_status='R')) AND pla_reiziger= " & PassengerID & " order by pla_route, pla_van, pla_naar, pla_datumtijd desc"
                Else
                    sQuery = "select top " & TotalRecords & " " & FieldSelect & " from planning where (pla_mut=1) and pla_wagen =  " & ThisTerminal.Wagen & " AND ((pla_status='T') OR (pla_status='K') OR (pla_status='R')) order by pla_route, pla_van, pla_naar, pla_datumtijd desc"
                End If
            Else
                If PassengerID > 0 Then
                    ' In the non-"A" branches the status is bound as the @TripStatus parameter
                    ' rather than spliced into the text.
                    sQuery = "select top " & TotalRecords & " " & FieldSelect & " from planning where (pla_mut=1) and pla_wagen =  " & ThisTerminal.Wagen & " AND (pla_status=@TripStatus) AND pla_reiziger= " & PassengerID & " order by pla_route, pla_van, pla_naar, pla_datumtijd desc"
                Else
                    sQuery = "select top " & TotalRecords & " " & FieldSelect & " from planning where (pla_mut=1) and pla_wagen =  " & ThisTerminal.Wagen & " AND (pla_status=@TripStatus) order by pla_route, pla_van, pla_naar, pla_datumtijd desc"
                End If
            End If
            sDa = New SqlDataAdapter(sQuery, cn)
            ' The parameter is added even for "A", whose query text never names it, and SQL Server
            ' ignores the extra value.
            sDa.SelectCommand.Parameters.AddWithValue("@TripStatus", TripStatus)
            Dim sds As New DataSet
            ' VB names are case-insensitive, so sds and sDs are the same variable.
            sDa.Fill(sDs, "Planning")
            Return sDs
        Catch ex As Exception
            Dim sDs As New DataSet
            Return sDs
        End Try
    End Function

    ''' <summary>
    ''' Lists forecast rows for this terminal. The status is fixed at W and the columns at *
    ''' regardless of the caller; only TotalRecords can be adjusted.
    ''' </summary>
    <WebMethod(Description:="Request expected or forecasted trips from Taxis Garvolio server")> Public Function RequestGarvolioExpectedTrips(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TotalRecords As Integer) As DataSet
        If Not CheckUser(Terminal, Logincode, Password) Then Return New DataSet
        Dim ThisTerminal As New GarvolioTerminal
        Dim TripStatus As String = "W" 'hart geblokkeerd
        Dim FieldSelect As String = "*" 'hart geblokkeerd
        ThisTerminal = CheckTerminalInfo(Terminal, Logincode, Password)
        Try
            Dim cn As New SqlConnection()
            cn.ConnectionString = BuildServiceConnectionString()
            Dim sQuery As String
            sQuery = ""
            If Len(TotalRecords.ToString) = 0 Then TotalRecords = 0
            If TotalRecords = 0 Then TotalRecords = 50
            ' This query compares ThisTerminal.Wagen with pla_planning rather than pla_wagen, and
            ' orders by pla_datumtijd ascending so the earliest rows come first.
            sQuery = "select top " & TotalRecords & " " & FieldSelect & " from planning where (pla_mut=1) and pla_planning =  " & ThisTerminal.Wagen & " AND (pla_status='" & TripStatus & "') order by pla_datumtijd"
            Dim sDa As SqlDataAdapter
            sDa = New SqlDataAdapter(sQuery, cn)
            Dim sds As New DataSet
            sDa.Fill(sDs, "Planning")
            Return sDs
        Catch ex As Exception
            Dim sDs As New DataSet
            Return sDs
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filter and ordering as RequestGarvolioMobileTripsByDriverSheet but returns
    ''' every column of planning.
    ''' </summary>
    <WebMethod(Description:="Request trips by driversheet from Taxis Garvolio server")> Public Function RequestGarvolioTripsByDriversheet(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal TotalRecords As Integer, ByVal DriverSheetID As Integer) As DataSet
        If Not CheckUser(Terminal, Logincode, Password) Then Return New DataSet
        Dim ThisTerminal As New GarvolioTerminal
        ThisTerminal = CheckTerminalInfo(Terminal, Logincode, Password)
        Try
            Dim cn As New SqlConnection()
            cn.ConnectionString = BuildServiceConnectionString()
            If Len(TotalRecords.ToString) = 0 Then TotalRecords = 0
            If TotalRecords = 0 Then TotalRecords = 50
            Dim FieldSelect As String
            Dim sDa As SqlDataAdapter
            FieldSelect = "*"
            ' DriverSheetID is placed unquoted in the text, so it is compared numerically with
            ' pla_lsn.
            sDa = New SqlDataAdapter("select top " & TotalRecords & " " & FieldSelect & " from planning where pla_wagen =  " & ThisTerminal.Wagen & " AND pla_lsn=" & DriverSheetID & " order by pla_datum desc", cn)
            Dim sDs As New DataSet()
            sDa.Fill(sDs, "Planning")
            Return sDs
        Catch ex As Exception
            Dim sDs As New DataSet
            Return sDs
        End Try
    End Function

    ''' <summary>
    ''' Wraps CheckZoneInfo in a coded result: 0 and SUCCESS on success, or -1 with a message on a
    ''' failed login or an exception. In the failure cases the zone list is still filled from
    ''' CheckZoneInfo(False).
    ''' </summary>
    <WebMethod(Description:="Request active cars in zone on Taxis Garvolio network")> Public Function RequestGarvolioZoneInformation(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String) As GarvolioZoneMessageResult
        Dim ThisGarvolioZoneMsgResult As GarvolioZoneMessageResult
        If Not CheckUser(Terminal, Logincode, Password) Then
            ThisGarvolioZoneMsgResult.GarvolioZoneMessages = CheckZoneInfo(False)
            ThisGarvolioZoneMsgResult.Resultcode = -1
            ThisGarvolioZoneMsgResult.ResultMessage = "USER NOT FOUND"
            Return ThisGarvolioZoneMsgResult
        End If
        Dim sCn As New SqlConnection()
        Try
            ThisGarvolioZoneMsgResult.GarvolioZoneMessages = CheckZoneInfo(True)
            ThisGarvolioZoneMsgResult.Resultcode = 0
            ThisGarvolioZoneMsgResult.ResultMessage = "SUCCESS"
        Catch ex As Exception
            ' If CheckZoneInfo(True) throws, CheckZoneInfo(False) is called here. If that call
            ' throws as well, the exception leaves the method.
            ThisGarvolioZoneMsgResult.GarvolioZoneMessages = CheckZoneInfo(False)
            ThisGarvolioZoneMsgResult.Resultcode = -1
            ThisGarvolioZoneMsgResult.ResultMessage = ex.Message
            Return ThisGarvolioZoneMsgResult
        Finally
            sCn.Close()
        End Try
        Return ThisGarvolioZoneMsgResult
    End Function

    ''' <summary>
    ''' Records a status reported by a car. It checks the login, logs the report, updates the soap
    ''' user, and registers a transaction only if the IMEI resolves to a car ID above zero.
    ''' </summary>
    <WebMethod(Description:="Send action status to the Taxis Garvolio network")> Public Function SendGarvolioActionStatus(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Status As Integer, ByVal CarIMEI As String, ByVal CarGPS As GarvolioGPS, ByVal TripID As Integer, ByVal Remark As String) As GarvolioConfirmation
        If Not CheckUser(Terminal, Logincode, Password) Then
            Dim NewConfirmation As New GarvolioConfirmation
            With NewConfirmation
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return NewConfirmation
        End If
        Dim SourceDesc As String = "Taxis Garvolio Soap Server"
        Dim SourceLog As String = "Taxis Garvolio Soap Server"
        Dim LogMessage As String = "SendGarvolioActionStatus " & vbNewLine & "Terminal: " & Terminal & vbNewLine & "Logincode: " & Logincode & vbNewLine & "CarIMEI: " & CarIMEI & vbNewLine & "GPS Latitude: " & CarGPS.Latitude & vbNewLine & "GPS Longitude: " & CarGPS.Longitude & vbNewLine & "GPS Speed: " & CarGPS.Speed & vbNewLine & "Trip ID: " & TripID & vbNewLine & "Status: " & Status & vbNewLine
        If Not System.Diagnostics.EventLog.SourceExists(SourceDesc) Then
            System.Diagnostics.EventLog.CreateEventSource(SourceDesc, SourceLog)
        End If
        System.Diagnostics.EventLog.WriteEntry(SourceDesc, LogMessage, EventLogEntryType.Information, 234)
        ' The soap-user update runs after the login check but before the IMEI is checked, so it
        ' also happens for an unknown IMEI.
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)
        Try
            Dim ThisImei As New GarvolioWagen
            Dim ThisConfirmation As New GarvolioConfirmation
            ThisImei = CheckImei(CarIMEI)
            ' An ID above zero counts as a recognised car. Zero or a negative ID is refused with
            ' NO AUTORISATION and nothing is registered.
            If ThisImei.ID > 0 Then
                ' The transaction carries the reported Status, the Remark, the car ID from the
                ' IMEI and the trip ID, with 999 as the first argument as in the trip-time
                ' methods.
                RegisterTransaction(999, Status, Remark, ThisImei.ID, 0, TripID, 0)
                ' ResultCode is not set on success, so it keeps the value of a new
                ' GarvolioConfirmation. Only the failure paths set -1 explicitly.
                ThisConfirmation.ResultMessage = "SUCCESS"
                Return ThisConfirmation
            Else
                ThisConfirmation.ResultCode = -1
                ThisConfirmation.ResultMessage = "NO AUTORISATION"
                Return ThisConfirmation
            End If
        Catch ex As Exception
            Dim ThisConfirmation As New GarvolioConfirmation
            ThisConfirmation.ResultCode = -1
            ThisConfirmation.ResultMessage = ex.Message
            Return ThisConfirmation
        End Try
    End Function

#End Region

End Class
