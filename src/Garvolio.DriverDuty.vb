' Handles driver duty status reports sent from in-car devices to the SOAP service. The car is
' looked up by IMEI in Wagens and the driver through CheckDriverInfo. The status code is then
' checked against the open trip sheets for that car and driver, which are Ritstaten rows with
' lsn_status=0. A first pass of checks can only return failures, and a second pass performs the
' write for the same code: OD1 opens a sheet, PAU marks it paused and adds a Pauzes row, PST ends
' that pause and runs BIJWERKENLSN, and SD1 closes the sheet. Every query opens its connection and
' closes it in a Finally block, and no transaction spans the steps.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region "SOAP Interface Database Interaction"

    ''' <summary>
    ''' Handles one driver status report for the car whose device has this IMEI. An unknown car or
    ''' driver is refused first. OD1, SD1, PAU and PST are validated against open trip sheets (lsn_status=0) and then written. VIR only reports
    ''' success. Any other code returns "NO VALID STATUS" without writing anything.
    ''' </summary>
    Private Function Dienst(ByVal IMEI As String, ByVal DriverID As Integer, ByVal DriverStatus As String, ByVal Odometer As Double) As GarvolioConfirmation

        ' Sqlcn and Sqlcmd are reused by every check below. Each check sets the connection string
        ' again on the closed connection, opens it, replaces Sqlcmd and closes it in its Finally.
        Dim Sqlcn As New SqlConnection
        Dim Sqlcmd As New SqlCommand
        Dim result As New GarvolioConfirmation
        ' Result starts as a failure. The validation checks only ever overwrite it with another
        ' failure and return, so it stays FAILED until it is reset before the write stage.
        result.ResultCode = -1
        result.ResultMessage = "FAILED"
        Dim Sqldr As SqlDataReader

        ' Len returns 0 for both an empty string and Nothing, so a missing IMEI is refused before
        ' any database work.
        If Len(IMEI) = 0 Then
            result.ResultCode = -1
            result.ResultMessage = "INVALID IMEI"
            Return result
        End If

        ' If no active car has this IMEI, the reader yields no row and wagenInfo keeps its initial
        ' values; the wag_id = 0 test further down relies on that.
        Dim wagenInfo As New GarvolioCarInfo

        ' check if car is registered with garvolio
        Try
            ' build connectionstring
            Sqlcn.ConnectionString = BuildServiceConnectionString()
            ' TOP 1 limits the reader to one row, so the While loop below assigns the fields at
            ' most once. The isnull wrappers turn NULL in those columns into 0 before assignment;
            ' the other columns are read as stored.
            Dim sSQL As String = "select TOP 1 wag_id, wag_omschrijving, isnull(wag_taxis,0), wag_kenteken, wag_imei, " & _
                "isnull(wag_apk,0), isnull(wag_vergunning,0), wag_model, wag_merk, isnull(wag_apk_datum,0), " & _
                "isnull(wag_taxameter_keuring,0), isnull(wag_bct_keuring,0), isnull(wag_bct_activering,0), " & _
                "wag_bct_identificatie, isnull(wag_lopers,0), isnull(wag_rollers,0), wag_type, wag_bdr_id " & _
                "From Wagens where wag_actief=1 AND wag_imei = @imei"

            'open connectie
            Sqlcn.Open()

            'Sql command object
            Sqlcmd = New SqlCommand(sSQL, Sqlcn)
            Sqlcmd.Parameters.AddWithValue("@imei", IMEI)

            'data-reader object
            Sqldr = Sqlcmd.ExecuteReader

            'execute query
            While Sqldr.Read
                ' Columns are read by position, so this order must match the select list above:
                ' index 2 is the isnull of wag_taxis, index 17 is wag_bdr_id, and so on.
                wagenInfo.wag_id = Sqldr.Item(0)
                wagenInfo.wag_omschrijving = Sqldr.Item(1)
                wagenInfo.wag_taxis = Sqldr.Item(2)
                wagenInfo.wag_kenteken = Sqldr.Item(3)
                wagenInfo.wag_imei = Sqldr.Item(4)
                wagenInfo.wag_apk = Sqldr.Item(5)
                wagenInfo.wag_vergunning = Sqldr.Item(6)
                wagenInfo.wag_model = Sqldr.Item(7)
                wagenInfo.wag_merk = Sqldr.Item(8)
                wagenInfo.wag_apk_datum = Sqldr.Item(9)
                wagenInfo.wag_taxameter_keuring = Sqldr.Item(10)
                wagenInfo.wag_bct_keuring = Sqldr.Item(11)
                wagenInfo.wag_bct_activering = Sqldr.Item(12)
                wagenInfo.wag_bct_identificatie = Sqldr.Item(13)
                wagenInfo.wag_lopers = Sqldr.Item(14)
                wagenInfo.wag_rollers = Sqldr.Item(15)
                wagenInfo.wag_type = Sqldr.Item(16)
                wagenInfo.wag_bdr_id = Sqldr.Item(17)

                ' These are set only when a row was read, but the method decides on wag_id and
                ' never looks at this code.
                wagenInfo.Resultcode = 0
                wagenInfo.ResultMessage = "SUCCESS"

            End While
            Sqldr.Close()
        Finally
            Sqlcn.Close()
        End Try


        ' check if driver is registered with garvolio
        Dim chauf As GarvolioDriverInfo = New GarvolioDriverInfo
        ' The driver is looked up even when the car lookup found nothing. Because the car test
        ' comes first, a request with both an unknown IMEI and an unknown driver reports INVALID
        ' IMEI.
        chauf = CheckDriverInfo(DriverID)
        ' An unknown or inactive car or driver gets no sheet.
        If wagenInfo.wag_id = 0 Then
            result.ResultMessage = "INVALID IMEI"
            Return result
        End If
        ' A driver lookup that yields chf_id 0 is refused here, before any trip sheet query uses
        ' the id.
        If chauf.chf_id = 0 Then
            result.ResultMessage = "DRIVER NOT FOUND"
            Return result
        End If

        ' OD1 is refused while any open sheet exists for the pair, the car or the driver. The
        ' counts run from most to least specific so the message names the conflict. For example,
        ' an open sheet for this car under another driver gives 0 on the first count and 1 on the
        ' second, so the reply is CAR PENDING SERVICE.
        If DriverStatus = "OD1" Then
            ' Check of er al een Ritstaat voor deze bestuurder / wagen bestaat.
            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                ' build SQL string
                Dim sSQL As String = "select count(*) as Aantal From Ritstaten where lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id & " AND lsn_chf_id = " & chauf.chf_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQL, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) > 0 Then
                    ' Returning inside Try still runs the Finally, so the connection is closed
                    ' before the method exits; the same holds for every early return below.
                    result.ResultCode = -1
                    result.ResultMessage = "PENDING SERVICE"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try

            ' The car-only count comes before the driver-only count. A driver with an open sheet
            ' on another car, while this car is free, therefore gets DRIVER PENDING SERVICE.
            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                ' build SQL string
                Dim sSQLC As String = "select count(*) as Aantal From Ritstaten where lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQLC, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) > 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "CAR PENDING SERVICE"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try

            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                ' build SQL string
                Dim sSQLB As String = "select count(*) as Aantal From Ritstaten where lsn_status=0 AND lsn_chf_id = " & chauf.chf_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQLB, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) > 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "DRIVER PENDING SERVICE"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try

        End If

        ' SD1 needs an open sheet for this car and driver. The second count then requires that
        ' sheet's lsn_actie to be B or L. A sheet left at P by a pause, or at any other action,
        ' counts 0 and is refused with PENDING TRIP OCCURS.
        If DriverStatus = "SD1" Then
            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                ' build SQL string
                Dim sSQL As String = "select count(*) as Aantal From Ritstaten where lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id & " AND lsn_chf_id = " & chauf.chf_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQL, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) = 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "NO PENDING SERVICE"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try


            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                ' build SQL string
                Dim sSQL As String = "select count(*) as Aantal From Ritstaten where ((lsn_actie = 'B') OR (lsn_actie = 'L')) AND lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id & " AND lsn_chf_id = " & chauf.chf_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQL, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) = 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "PENDING TRIP OCCURS"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try
        End If

        ' PST needs an open sheet for the pair whose action is P. In this code, only the PAU write
        ' below sets P.
        If DriverStatus = "PST" Then

            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                'build SQL string
                Dim sSQL As String = "select count(*) as Aantal From Ritstaten where lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id & " AND lsn_chf_id = " & chauf.chf_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQL, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) = 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "NO PENDING SERVICE"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try

            ' This runs after the open-sheet test, so a pair with no open sheet at all gets NO
            ' PENDING SERVICE rather than NO PENDING PAUSE.
            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                ' build SQL string
                Dim sSQL As String = "select count(*) as Aantal From Ritstaten where lsn_actie = 'P' AND lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id & " AND lsn_chf_id = " & chauf.chf_id

                Dim eventLogName As String = "Taxis Garvolio Soap Server"
                Dim eventLogSource As String = "Taxis Garvolio Soap Server"

                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQL, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) = 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "NO PENDING PAUSE"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try
        End If

        ' PAU needs an open sheet that is not already at action P and whose action is B, L or M.
        ' The P test comes first, so a paused sheet reports PENDING PAUSE rather than PENDING TRIP
        ' OCCURS.
        If DriverStatus = "PAU" Then

            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                ' build SQL string
                Dim sSQL As String = "select count(*) as Aantal From Ritstaten where lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id & " AND lsn_chf_id = " & chauf.chf_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQL, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) = 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "NO PENDING SERVICE"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try


            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()
                ' build SQL string
                Dim sSQL As String = "select count(*) as Aantal From Ritstaten where lsn_actie = 'P' AND lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id & " AND lsn_chf_id = " & chauf.chf_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQL, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) > 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "PENDING PAUSE"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try

            ' M is accepted here but not by the SD1 check, so a sheet with action M can be paused
            ' but not closed.
            Try
                ' build connectionstring
                Sqlcn.ConnectionString = BuildServiceConnectionString()

                ' build SQL string
                Dim sSQL As String = "select count(*) as Aantal From Ritstaten where ((lsn_actie = 'B') OR (lsn_actie = 'L') OR (lsn_actie = 'M')) AND lsn_status=0 AND lsn_wag_id =" & wagenInfo.wag_id & " AND lsn_chf_id = " & chauf.chf_id
                'open connectie
                Sqlcn.Open()
                'Sql command object
                Sqlcmd = New SqlCommand(sSQL, Sqlcn)
                'execute query
                If CInt(Sqlcmd.ExecuteScalar) = 0 Then
                    result.ResultCode = -1
                    result.ResultMessage = "PENDING TRIP OCCURS"
                    Return result
                End If
            Finally
                Sqlcn.Close()
            End Try
        End If

        ' Reaching here means the checks for the given code passed, or the code was none of the
        ' four checked codes. An unrecognised code matches no write branch below and returns this
        ' message; each branch that succeeds overwrites it.
        result.ResultCode = -1
        result.ResultMessage = "NO VALID STATUS"

        ' The new sheet gets lsn_status 0, which makes it the open sheet that the SD1, PAU and PST
        ' checks look for and that a second OD1 is refused against.
        If DriverStatus = "OD1" Then
            ' start nieuwe Ritstaat.

            Dim myConnection As New SqlConnection
            ' The description is 'SOA-' plus the year and the two-digit month and day. For month 3
            ' and day 7, right('0' + '3', 2) gives '03' and right('0' + '7', 2) gives '07', so the
            ' text ends in '0307'.
            myConnection.ConnectionString = BuildServiceConnectionString()
            Dim SQL As String = ""

            ' lsn_einde is set provisionally to 9 hours after the start. ltrim strips the leading
            ' spaces STR pads with; month and day are padded to two digits.
            SQL = "insert into Ritstaten (lsn_kilometerstand_aanvang, lsn_bdr_id, lsn_aanvang, lsn_status, lsn_einde, lsn_omschrijving, " & _
                                        "lsn_wag_id, lsn_chf_id) VALUES (@odometer," & wagenInfo.wag_bdr_id & ", getdate(), 0, dateadd(hour,9,getdate())," & _
                                        "'SOA-' + ltrim(str(YEAR(getdate()))) + right('0' + ltrim(str(MONTH(getdate()))), 2)+ right('0' + ltrim(str(DAY(getdate()))), 2)," & _
                                        wagenInfo.wag_id & "," & chauf.chf_id & ")"

            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)
                ' The odometer reading is bound as a parameter and stored as the start reading;
                ' the company, car and driver ids come from the lookups above.
                myCommand.Parameters.AddWithValue("@odometer", Odometer)
                myCommand.ExecuteNonQuery()

                ' The transaction is registered only after the insert succeeded. If
                ' RegisterTransaction itself throws, the Catch reports its message with -1
                ' although the sheet row is already written.
                RegisterTransaction(999, 40, "", wagenInfo.wag_id, chauf.chf_id, 0, 0)
                result.ResultCode = 0
                result.ResultMessage = "SUCCESS"
            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
            Finally
                myConnection.Close()
            End Try

        End If

        ' VIR passes through no validation and no database write; it simply reports success.
        If DriverStatus = "VIR" Then
            ' start nieuwe Ritstaat voor virtueel taxameter.
            Try
                result.ResultCode = 0
                result.ResultMessage = "SUCCESS"
            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            End Try
        End If

        If DriverStatus = "SD1" Then

            Dim myConnection As New SqlConnection
            myConnection.ConnectionString = BuildServiceConnectionString()
            Dim SQL As String = ""

            ' The update targets every open sheet for the pair and sets end time, end odometer,
            ' action E and status 1. Afterwards the pair has no open sheet, so a following OD1
            ' passes its checks.
            SQL = "Update Ritstaten set lsn_einde=getdate(), lsn_kilometerstand_einde = @odometer, " & _
                "lsn_actie = 'E', lsn_status=1 WHERE lsn_status=0 AND lsn_wag_id=" & wagenInfo.wag_id & _
                " AND lsn_chf_id=" & chauf.chf_id

            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)
                myCommand.Parameters.AddWithValue("@odometer", Odometer)
                myCommand.ExecuteNonQuery()

                ' As with OD1, the registration happens only after the update succeeded.
                RegisterTransaction(999, 41, "", wagenInfo.wag_id, chauf.chf_id, 0, 0)

                result.ResultCode = 0
                result.ResultMessage = "SUCCESS"
            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            Finally
                myConnection.Close()
            End Try

        End If

        ' The pause is recorded in three separate statements on one connection object that is
        ' opened and closed for each step. A failure in a later step returns the error with
        ' earlier steps already applied, for example the sheet marked P but no Pauzes row.
        If DriverStatus = "PAU" Then
            ' start nieuwe pauze

            Dim pauzeInfo As GarvolioDriverSheetInfo

            ' vind laatste Ritstaat voor huidige wagen.
            pauzeInfo = CheckDriverSheetInfo(wagenInfo.wag_id, chauf.chf_id)

            Dim myConnection As New SqlConnection
            myConnection.ConnectionString = BuildServiceConnectionString()
            Dim SQL As String

            ' stap 0; zet actie in Ritstaat van pauze op.
            SQL = ""

            ' Marking the sheet P makes a repeated PAU fail with PENDING PAUSE and lets PST pass
            ' its NO PENDING PAUSE check. The row is chosen by the lsn_id from
            ' CheckDriverSheetInfo, not by the car and driver ids.
            SQL = "Update Ritstaten set lsn_actie = 'P' WHERE lsn_id=" & pauzeInfo.lsn_id

            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)

                myCommand.ExecuteNonQuery()

            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            Finally
                myConnection.Close()
            End Try

            ' stap 1; Registreer starttijd in Ritstaat van pauze.
            SQL = "INSERT INTO PAUZES (pau_lsn_id, pau_start) VALUES (" & pauzeInfo.lsn_id & ",getdate())"

            ' The Pauzes row links to the sheet through pau_lsn_id and takes the current server
            ' time as its start; pau_einde is filled later by the PST branch.
            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)

                myCommand.ExecuteNonQuery()

                ' The sheet id goes in the last argument, where the OD1 and SD1 registrations pass
                ' 0.
                RegisterTransaction(999, 42, "", wagenInfo.wag_id, chauf.chf_id, 0, pauzeInfo.lsn_id)

                result.ResultCode = 0
                result.ResultMessage = "SUCCESS"

            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            Finally
                myConnection.Close()
            End Try

            ' stap 2; bewaar laatste pauze-nummer op Ritstaat.
            SQL = "update ritstaten set lsn_pau_id = (select max(pau_id) as waarde from pauzes " & _
                "where pau_lsn_id= " & pauzeInfo.lsn_id & ") WHERE lsn_id=" & pauzeInfo.lsn_id

            ' This stores the highest pau_id belonging to this sheet in lsn_pau_id. PST reads that
            ' column to find which pause to end, so this step must follow the insert.
            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)

                myCommand.ExecuteNonQuery()

                result.ResultCode = 0
                result.ResultMessage = "SUCCESS"
            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message
                Return result
            Finally
                myConnection.Close()
            End Try

        End If

        ' PST ends a pause. The sheet goes back to action B, the pause row named by lsn_pau_id
        ' gets its end time, and BIJWERKENLSN runs for the sheet and the car's company. Progress
        ' and errors are written to the Windows event log under a single source.
        If DriverStatus = "PST" Then
            Dim pauzeInfo As GarvolioDriverSheetInfo
            ' vind laatste Ritstaat voor huidige wagen.
            pauzeInfo = CheckDriverSheetInfo(wagenInfo.wag_id, chauf.chf_id)

            Dim myConnection As New SqlConnection
            myConnection.ConnectionString = BuildServiceConnectionString()
            Dim SQL As String

            Dim eventLogName As String = "Taxis Garvolio Soap Server"
            Dim eventLogSource As String = "Taxis Garvolio Soap Server"
            Dim eventLogMessage As String

            eventLogMessage = "PST update  " & vbCrLf & "Ritstaat: " & pauzeInfo.lsn_id

            ' The source is registered in the named log when missing; the same pair of calls
            ' precedes every WriteEntry in this branch.
            If Not EventLog.SourceExists(eventLogSource) Then
                EventLog.CreateEventSource(eventLogSource, eventLogName)
            End If
            EventLog.WriteEntry(eventLogSource, eventLogMessage, EventLogEntryType.Information, 234)

            ' stap 0; zet actie in Ritstaat van pauze op.
            SQL = ""

            ' The lsn_status=0 condition leaves a closed sheet untouched. ExecuteNonQuery raises
            ' no error when no row matches, so the steps below still run.
            SQL = "Update Ritstaten set lsn_actie = 'B' WHERE lsn_status=0 AND lsn_id=" & pauzeInfo.lsn_id

            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)

                myCommand.ExecuteNonQuery()

            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message

                eventLogMessage = "PST update fout: " & vbCrLf & ex.Message
                If Not EventLog.SourceExists(eventLogSource) Then
                    EventLog.CreateEventSource(eventLogSource, eventLogName)
                End If
                EventLog.WriteEntry(eventLogSource, eventLogMessage, EventLogEntryType.Warning, 234)

                Return result
            Finally
                myConnection.Close()
            End Try

            ' zoek laatste pauze-record.
            SQL = "select top 1 lsn_pau_id as Aantal From Ritstaten where lsn_id =" & pauzeInfo.lsn_id

            ' This writes the lookup query text to the event log as a warning entry before the
            ' query runs.
            eventLogMessage = "PST update fout: " & vbCrLf & SQL
            If Not EventLog.SourceExists(eventLogSource) Then
                EventLog.CreateEventSource(eventLogSource, eventLogName)
            End If
            EventLog.WriteEntry(eventLogSource, eventLogMessage, EventLogEntryType.Warning, 234)


            ' Pauzenummer stays 0 if the reader returns no row, and the Pauzes update below then
            ' matches pau_id 0.
            Dim Pauzenummer As Integer

            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)
                Dim myReader As SqlDataReader = myCommand.ExecuteReader
                While myReader.Read
                    ' The query selects by lsn_id with TOP 1, so at most one value is read.
                    Pauzenummer = myReader.Item(0)
                End While
                myReader.Close()

            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message

                eventLogMessage = "PST update fout: " & vbCrLf & ex.Message
                If Not EventLog.SourceExists(eventLogSource) Then
                    EventLog.CreateEventSource(eventLogSource, eventLogName)
                End If
                EventLog.WriteEntry(eventLogSource, eventLogMessage, EventLogEntryType.Warning, 234)

                Return result
            Finally
                myConnection.Close()
            End Try

            ' stap 2; Registreer eindtijd in Pauzes.

            eventLogMessage = "PST update " & vbCrLf & "Pauzerecord: " & Pauzenummer & vbCrLf & "Ritstaat: " & pauzeInfo.lsn_id
            If Not EventLog.SourceExists(eventLogSource) Then
                EventLog.CreateEventSource(eventLogSource, eventLogName)
            End If
            EventLog.WriteEntry(eventLogSource, eventLogMessage, EventLogEntryType.Information, 234)

            ' Only the single pause row found above gets an end time, not every pause of the
            ' sheet.
            SQL = "UPDATE PAUZES SET pau_einde=getdate() where pau_id=" & Pauzenummer

            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)

                myCommand.ExecuteNonQuery()

                ' Pauzenummer is passed as the third argument, where the other registrations pass
                ' an empty string.
                RegisterTransaction(999, 44, Pauzenummer, wagenInfo.wag_id, chauf.chf_id, 0, 0)

                result.ResultCode = 0
                result.ResultMessage = "SUCCESS"

            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message

                eventLogMessage = "PST update fout: " & vbCrLf & ex.Message
                If Not EventLog.SourceExists(eventLogSource) Then
                    EventLog.CreateEventSource(eventLogSource, eventLogName)
                End If
                EventLog.WriteEntry(eventLogSource, eventLogMessage, EventLogEntryType.Warning, 234)

                Return result
            Finally
                myConnection.Close()
            End Try

            ' stap 3; werkt de actieve Ritstaat bij.
            SQL = "EXECUTE BIJWERKENLSN " & pauzeInfo.lsn_id & "," & wagenInfo.wag_bdr_id

            ' BIJWERKENLSN receives the sheet id and the car's company id, and runs only after the
            ' pause has been closed. A failure here is logged and returned, while the pause end
            ' time stays written.
            Try
                myConnection.Open()
                Dim myCommand As New SqlCommand(SQL, myConnection)

                myCommand.ExecuteNonQuery()

                result.ResultCode = 0
                result.ResultMessage = "SUCCESS"
            Catch ex As Exception
                result.ResultCode = -1
                result.ResultMessage = ex.Message

                eventLogMessage = "PST update fout: " & vbCrLf & ex.Message
                If Not EventLog.SourceExists(eventLogSource) Then
                    EventLog.CreateEventSource(eventLogSource, eventLogName)
                End If
                EventLog.WriteEntry(eventLogSource, eventLogMessage, EventLogEntryType.Warning, 234)

                Return result
            Finally
                myConnection.Close()
            End Try

        End If

        ' The result is whatever the last step set: SUCCESS from a completed branch, or NO VALID
        ' STATUS when no write branch matched.
        Return result

    End Function

#End Region


End Class
