' Runs one report job from start to finish. CreateReport expands date macros in the job's query
' and name, streams the query result into a tab-separated text file and records the outcome in the
' report table. For a scheduled run, it also starts mail dispatch once no other report of that run
' is pending. Two connection strings are kept: the plain one for status writes and holiday
' lookups, and a read-only intent variant for the query, which OpenQueryConnection replaces with
' the plain one if it fails to open. Chat jobs get tighter row, size and time limits, and
' ReportFailureCode sorts each failure into error, timeout or toolarge. Every run, however it
' ends, writes one audit log line and then invokes the completion callback.
Imports System.Data.SqlClient
Imports System.IO
Imports Serilog

''' <summary>
''' An instance holds only read-only settings fixed in the constructor, and CreateReport keeps all
''' per-run state in local variables.
''' </summary>
Public Class ReportHandler

    ''' <summary>
    ''' Plain connection string, used for the status connection, for holiday lookups in isHoliday
    ''' and as the fallback route for the report query.
    ''' </summary>
    Private ReadOnly _dsn As String
    Private ReadOnly _queryDsn As String   ' _dsn with ApplicationIntent=ReadOnly, used for report queries
    ''' <summary>
    ''' When True, a timeout or toolarge failure is stored as a code in int_failure and its result
    ''' file is deleted. When False, those failures are recorded like any other error, with the
    ''' exception text appended to the file.
    ''' </summary>
    Private ReadOnly _queueColumns As Boolean
    Private ReadOnly _onComplete As Action

    ' onComplete = run when the report ends, success and failure alike.
    Public Sub New(dsn As String, queueColumns As Boolean, onComplete As Action)
        _dsn = dsn
        ' The builder parses dsn, so a malformed connection string throws here at construction
        ' instead of at the first report.
        Dim queryConStringBuilder As New SqlConnectionStringBuilder(dsn)
        queryConStringBuilder.ApplicationIntent = ApplicationIntent.ReadOnly
        _queryDsn = queryConStringBuilder.ConnectionString
        _queueColumns = queueColumns
        _onComplete = onComplete
    End Sub
    ''' <summary>
    ''' Two nested blocks. The inner one runs the report and writes the status row on success or
    ''' failure. The outer one catches whatever escapes, including exceptions thrown from the inner
    ''' Catch itself, logs them and never rethrows. Its Finally writes the audit line and invokes
    ''' the callback.
    ''' </summary>
    Public Sub CreateReport(job As ReportJob)
        ' Covers the whole call, including macro expansion and any mail dispatch retries, and
        ' fills the DurationMs slot of the audit line.
        Dim totalRunWatch = Stopwatch.StartNew()
        ' Per-source limits: chat reports get their own timeout (seconds) and a cap of
        ' 100000 rows / 1073741824 characters. A cap lands in toolarge, a timeout lands in
        ' timeout. Anything else is an error.
        Dim queryTimeoutSeconds = If(job.IsChat, report_query_timeout_chat, report_query_timeout)
        Dim maxRows As Long = If(job.IsChat, 100000, Long.MaxValue)
        ' For non-chat jobs the row limit is Long.MaxValue, which the Integer row counter cannot
        ' exceed. The character limit of Integer.MaxValue is still enforced, so a web result also
        ' stops with toolarge once its counted text passes that.
        Dim maxChars As Long = If(job.IsChat, 1073741824, Integer.MaxValue)
        ' numRows counts data rows only, while numChars also includes the header line and two
        ' characters per line for the line terminator.
        Dim numRows As Integer = 0
        Dim numChars As Long = 0
        ' the report outcome ends up in the audit line, success and failure alike
        Dim outcome As String = "Failed"
        ' Both start out describing a failure, so an exception anywhere before the success
        ' assignments, even in the outer block, leaves the audit line at Failed with error.
        Dim failure As String = "error"
        ' true while the result reader is delivering rows
        Dim streaming As Boolean = False
        Try
            Dim workerReportId As Integer = job.Id
            Dim workerReportScheduleHistoryId As Integer = job.ScheduleHistoryId
            ' ReplaceMacros can query the holiday table. It runs before the inner Try, so a
            ' failure here skips the failure status update and the result file, and shows up only
            ' as an outside error in the log.
            Dim workerReportQuery As Object = ReplaceMacros(job.Query)
            ' connection for report metadata and status updates (query goes through _queryDsn, see below)
            Dim statusConnection As New SqlConnection(_dsn)

            Dim affectedRows As Integer

            ' Created unopened. OpenQueryConnection may swap it for a fallback instance, and the
            ' inner Finally closes whichever instance this variable holds at that point.
            Dim workerQueryConnection As New SqlConnection(_queryDsn)
            Dim workerQueryCommand As SqlCommand = Nothing
            Dim workerQueryReader As SqlDataReader = Nothing
            Dim numFields As Integer
            Dim reportFileStream As StreamWriter = Nothing
            ' File.CreateText overwrites an existing file, so a rerun of the same report id
            ' replaces the previous result.
            Dim reportFileName As String = report_result_path & workerReportId & ".result"
            Try
                Serilog.Log.Information("Worker started for report id " & workerReportId)
                ' Volatile.Read makes the log see the latest value of the shared worker counter
                ' written by other threads.
                Serilog.Log.Information("Currently " & Threading.Volatile.Read(activeWorkers) & " active worker(s) out of " & report_max_workers)
                If statusConnection.State <> ConnectionState.Open Then statusConnection.Open()
                ' The name goes through the same macro expansion as the query, so a report name
                ' can carry resolved dates. From here on, any failure lands in the inner Catch
                ' with streaming still False and is classed as error.
                Dim queryStringReportName As String = "update report set str_name = '" & toSQLstr(ReplaceMacros(job.NameOrigin)) & "' where id = " & workerReportId
                Dim cmdReportName As New SqlCommand(queryStringReportName, statusConnection)
                affectedRows = cmdReportName.ExecuteNonQuery
                ' Reassigned because the returned connection may be a new fallback instance
                ' instead of the one passed in.
                workerQueryConnection = OpenQueryConnection(workerQueryConnection, workerReportId)
                workerQueryCommand = New SqlCommand(workerReportQuery, workerQueryConnection)
                ' When this timeout expires, ADO.NET raises the SqlException that
                ' ReportFailureCode maps to timeout.
                workerQueryCommand.CommandTimeout = queryTimeoutSeconds
                Dim commandStopWatch As Stopwatch = Stopwatch.StartNew()

                ' Our report result is a local file
                streaming = True
                ' streaming is already True, so a command timeout raised while the query starts
                ' still counts as timeout. The file is created only after the reader opens, so a
                ' query that fails immediately leaves no file from this step.
                workerQueryReader = workerQueryCommand.ExecuteReader
                reportFileStream = File.CreateText(reportFileName)
                Dim workerReportString As String = ""

                ' Need to do header early to not get exception before fields
                numFields = workerQueryReader.FieldCount
                ' Names are joined with a tab between them and none before the first; for example,
                ' columns a, b, c give a, tab, b, tab, c.
                For i As Integer = 0 To workerQueryReader.FieldCount - 1
                    If i > 0 Then
                        workerReportString = workerReportString & Chr(9)
                    End If
                    workerReportString = workerReportString & workerQueryReader.GetName(i)
                Next i

                reportFileStream.WriteLine(workerReportString)
                ' Two is added for the terminator WriteLine appends; for example, a header a-tab-b
                ' counts 3 + 2 = 5.
                numChars = numChars + Len(workerReportString) + 2
                Do While workerQueryReader.Read
                    workerReportString = ""
                    For i As Integer = 0 To workerQueryReader.FieldCount - 1
                        If i > 0 Then
                            workerReportString = workerReportString & Chr(9)
                        End If
                        ' A value that fails to read or encode becomes the literal [FEL] in its
                        ' cell, and the row goes on, so one bad value does not fail the report.
                        Try
                            workerReportString = workerReportString & encode(workerQueryReader.Item(i))
                        Catch ex As Exception
                            workerReportString = workerReportString & "[FEL]"
                        End Try
                    Next i

                    ' The row is counted and measured before the limit check, so the row that
                    ' crosses a limit is never written. With the chat cap, reading row 100001
                    ' makes numRows 100001 and throws.
                    numRows = numRows + 1
                    numChars = numChars + Len(workerReportString) + 2

                    ' cap the size
                    If numRows > maxRows OrElse numChars > maxChars Then
                        ' Cancel before throwing asks the server to stop sending rows, so the
                        ' later Close in the Catch does not have to read the rest of the result.
                        workerQueryCommand.Cancel()
                        Throw New ReportTooLargeException("The result of report " & workerReportId & " is larger than the cap: " & numRows & " rows, " & numChars & " characters (source " & job.Source & ").")
                    End If

                    ' Chat tier watchdog on the read time
                    If job.IsChat _
                        AndAlso commandStopWatch.Elapsed.TotalSeconds > queryTimeoutSeconds Then
                        ' This check runs only after a row arrives, and its clock started before
                        ' ExecuteReader, so query start-up time counts too. A query that stalls
                        ' before its first row is bounded only by CommandTimeout.
                        workerQueryCommand.Cancel()
                        Throw New ReportTimeLimitException("Report " & workerReportId & " took longer than " & queryTimeoutSeconds & " s after " & numRows & " rows (source " & job.Source & ").")
                    End If

                    ' Reached only after both the cap and the watchdog checks pass.
                    reportFileStream.WriteLine(workerReportString)
                Loop
                ' The reader is closed before streaming is cleared, so a failure during the close
                ' is still classed by ReportFailureCode.
                workerQueryReader.Close()
                ' the result is complete, later failures count as errors
                streaming = False

                ' close the file
                reportFileStream.Close()
                ' Status 2 goes into one update together with the row, column and character
                ' counts. Because streaming is now False, any exception from here on is an error.
                If statusConnection.State <> ConnectionState.Open Then statusConnection.Open()
                Dim cmdUpdateSuccess As New SqlCommand("update report set time_completed = getdate(), int_status = " & 2 & ", int_rows = " & numRows & ", int_cols = " & numFields & ", int_size = " & numChars & " where id = " & workerReportId, statusConnection)
                Dim numReportsUpdated = cmdUpdateSuccess.ExecuteNonQuery
                ' Set only after the update succeeds, so a failed update is audited as Failed with
                ' error even though the file is complete.
                outcome = "Success"
                failure = "none"
                Serilog.Log.Information("Worker completed report id " & workerReportId)

                ' if report is for a scheduled report
                If workerReportScheduleHistoryId <> 0 Then
                    ' Mail dispatch belongs to the last incomplete report of the schedule run.
                    Dim cmdGetCompletedScheduleStats As New SqlCommand("select count(id) as numincomplete from report where int_schedule_history = " & workerReportScheduleHistoryId & " and int_deleted = 0 and time_requested is not null and time_completed is null", statusConnection)
                    Dim readerScheduleStats As SqlDataReader = cmdGetCompletedScheduleStats.ExecuteReader
                    If (readerScheduleStats.Read) Then
                        If readerScheduleStats.Item("numincomplete") = 0 Then
                            ' SendMail blocks this worker through all its attempts and waits, so
                            ' the audit line and the callback come only after dispatch succeeds or
                            ' gives up.
                            SendMail(workerReportScheduleHistoryId)
                        Else
                            Serilog.Log.Information(readerScheduleStats.Item("numincomplete") & " report(s) remaining before dispatch of int_schedule_history " & workerReportScheduleHistoryId)
                        End If
                    End If
                    readerScheduleStats.Close()
                End If
            Catch ex As Exception
                outcome = "Failed"
                ' The code is computed only while streaming. For example, a SqlException -2 during
                ' ExecuteReader gives 1 and failure timeout, but the same exception from the
                ' status update after the read gives 0, error.
                Dim failureCode As Integer = If(streaming, ReportFailureCode(ex), 0)
                ' Choose is 1-based, hence the +1: code 0 picks error, 1 picks timeout and 2 picks
                ' toolarge.
                failure = Choose(failureCode + 1, "error", "timeout", "toolarge")
                ' the cap and the watchdog are expected tier limits, not worker faults
                If failureCode = 0 Then
                    Serilog.Log.Error(ex, "reportWorker error processing id " & workerReportId & ": " & ex.ToString)
                Else
                    Serilog.Log.Warning(ex, "Report {ReportId} stopped by the {Failure} limit of source {Source}", workerReportId, failure, If(job.IsChat, "chat", "web"))
                End If

                ' close the result
                If workerQueryReader IsNot Nothing AndAlso Not workerQueryReader.IsClosed Then
                    Try
                        If workerQueryCommand IsNot Nothing Then workerQueryCommand.Cancel()
                        workerQueryReader.Close()
                    Catch closeEx As Exception
                        Serilog.Log.Warning(closeEx, "Report {ReportId}: the close of the result failed", workerReportId)
                    End Try
                End If

                ' if report writer is active it needs to be closed
                If reportFileStream IsNot Nothing Then
                    ' Closes the partial file so it can be deleted or reopened for append below;
                    ' after the success path it may already be closed.
                    reportFileStream.Close()
                End If
                ' Opened if needed because the failure may have come before the first open. An
                ' exception from this update escapes to the outer Catch and skips the file
                ' handling below.
                If statusConnection.State <> ConnectionState.Open Then statusConnection.Open()
                ' Status 3 is written; int_failure is added only for a timeout or toolarge code,
                ' and only when _queueColumns is set.
                Dim cmdUpdateFailure As New SqlCommand("update report set time_completed = getdate(), int_status = " & 3 & If(failureCode > 0 AndAlso _queueColumns, ", int_failure = " & failureCode, "") & " where id = " & workerReportId, statusConnection)
                Dim numReportsUpdated = cmdUpdateFailure.ExecuteNonQuery
                ' toolarge and timeout are expected row values, the error value keeps the details on disk
                If failureCode > 0 AndAlso _queueColumns Then
                    ' With queue columns, a limit failure leaves no result file, partial rows
                    ' included. Otherwise the exception text is appended to whatever the file
                    ' holds, creating it if the query failed before the file existed. The file can
                    ' therefore hold a header and some rows followed by the stack trace.
                    If File.Exists(reportFileName) Then File.Delete(reportFileName)
                Else
                    reportFileStream = File.AppendText(reportFileName)
                    reportFileStream.WriteLine(ex.ToString)
                    reportFileStream.Close()
                End If

            Finally
                ' The query connection is closed whether or not the read finished, whichever route
                ' OpenQueryConnection chose.
                If workerQueryConnection.State <> ConnectionState.Closed Then
                    workerQueryConnection.Close()
                End If
                If statusConnection.State = ConnectionState.Open Then statusConnection.Close()
            End Try
        Catch ex As Exception
            ' Reached by macro expansion failures and by exceptions thrown inside the inner Catch
            ' or Finally. The report row then keeps whatever status it last had.
            Serilog.Log.Error(ex, "reportWorker error outside: " & ex.ToString)
        Finally
            ' audit line for every run
            Try
                ' The local durationMs is the gap from Requested to Executed, 0 if either is
                ' missing, and it fills the QueueWaitMs slot, while totalRunWatch fills
                ' DurationMs. Serilog binds arguments to placeholders by position, so reordering
                ' either list moves values between properties.
                Dim durationMs = If(job.Requested.HasValue AndAlso job.Executed.HasValue, CLng((job.Executed.Value - job.Requested.Value).TotalMilliseconds), CLng(0))
                Serilog.Log.Information("Report run {ReportId} ended with {Status} ({Failure}): system {SystemId}, user {SalesmanId}, {Folder}/{Script}, source {Source}, {DurationMs} ms after {QueueWaitMs} ms in the queue, {Rows} rows, size {Size}, time limit {TimeoutSeconds} s", job.Id, outcome, failure, systemid, job.SalesmanId, job.Folder, job.Script, If(job.IsChat, "chat", "web"), totalRunWatch.ElapsedMilliseconds, durationMs, numRows, numChars, queryTimeoutSeconds)
            Catch
            End Try
            ' Runs after the audit line on every path, since any exception from the audit is
            ' swallowed.
            _onComplete.Invoke()
        End Try
    End Sub

    ''' <summary>
    ''' Returns an open connection: the given read-only intent one if it opens, otherwise a new one
    ''' on the plain dsn. The failed instance is disposed. If the fallback also fails to open, its
    ''' exception reaches CreateReport's inner Catch with streaming still False, so it counts as
    ''' error.
    ''' </summary>
    Private Function OpenQueryConnection(readOnlyConnection As SqlConnection, reportId As Integer) As SqlConnection
        ' the read-only intent route is preferred, a failed read-only route must not fail the run
        Try
            readOnlyConnection.Open()
            Return readOnlyConnection
        Catch ex As Exception
            Serilog.Log.Warning(ex, "Report {ReportId}: the read-only intent connection failed, so the query uses the normal connection", reportId)
            readOnlyConnection.Dispose()
            Dim fallbackConnection As New SqlConnection(_dsn)
            fallbackConnection.Open()
            Return fallbackConnection
        End Try
    End Function

    ' 1 = timeout, 2 = toolarge, 0 = no queued failure.
    ' A command timeout surfaces from ADO.NET as SqlException -2; the caps are our own classes.
    Private Shared Function ReportFailureCode(ex As Exception) As Integer
        ' TypeOf also matches subclasses of the two cap exceptions. Any other exception, including
        ' a SqlException with another number, gives 0.
        If TypeOf ex Is ReportTooLargeException Then Return 2
        If TypeOf ex Is ReportTimeLimitException Then Return 1
        Dim sqlEx = TryCast(ex, SqlException)
        If sqlEx IsNot Nothing AndAlso sqlEx.Number = -2 Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Calls report_mail.asp on the system base URL with the system hash and the schedule history
    ''' id, up to maxAttempts times. Any response GetResponse returns without throwing counts as
    ''' success, and its body is only logged. Failures are never rethrown: after the last attempt,
    ''' only the final exception is logged as an error.
    ''' </summary>
    Private Sub SendMail(workerReportScheduleHistoryId As Integer, Optional maxAttempts As Integer = 5)
        Dim attempt = 1
        Dim lastException As Exception = Nothing
        Do While attempt <= maxAttempts
            Log.Information($"Dispatching int_schedule_history {workerReportScheduleHistoryId}")
            Try
                Dim sResponse As String = ""
                Dim oHttpRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create($"{system_base_full_url}report_mail.asp?hash={system_hash}&int_schedule_history={workerReportScheduleHistoryId}")
                ' HttpWebRequest.Timeout is in milliseconds, so each attempt may wait up to 300
                ' seconds for a response.
                oHttpRequest.Timeout = 300000
                Using oHttpResponse As System.Net.WebResponse = oHttpRequest.GetResponse()
                    Using sr As IO.StreamReader = New IO.StreamReader(oHttpResponse.GetResponseStream())
                        sResponse = sr.ReadToEnd()
                    End Using
                End Using
                Log.Information($"Reply: {sResponse}")
                Return ' success, do not sleep
            Catch ex As Exception
                lastException = ex
            End Try

            ' The wait grows as (attempt + 1) cubed: 8, 27, 64, 125 and 216 seconds after attempts
            ' 1 to 5. Thread.Sleep blocks the worker thread for the whole wait.
            Dim waitDurationSeconds = TimeSpan.FromSeconds((attempt + 1) ^ 3)
            Log.Information($"Failed to dispatching int_schedule_history {workerReportScheduleHistoryId}. Attempt {attempt}. Retry in {waitDurationSeconds.TotalSeconds} seconds. Error Message {lastException.Message}")
            attempt += 1
            Threading.Thread.Sleep(waitDurationSeconds)
        Loop
        ' lastException is Nothing only when maxAttempts is below 1; then no request is made and
        ' nothing is logged.
        If lastException IsNot Nothing Then
            Log.Error(lastException, lastException.Message)
        End If
    End Sub

    ''' <summary>
    ''' Declared without As, so it returns Object. It builds the whole token table on every call,
    ''' each value computed from Date.Today, and replaces every occurrence of each token in table
    ''' order. The two business-day searches run first and may query the holiday table several times
    ''' even when the input holds no token.
    ''' </summary>
    Private Function ReplaceMacros(input As String)
        ' Consider holidays when calculating relative days
        Dim prevBusinessDay = DateAdd("d", -1, Date.Today)
        ' Steps back one day at a time while isHoliday is True. On a Monday with no holiday rows,
        ' Sunday and Saturday are weekend days and need no query, so Friday is returned after one
        ' table lookup.
        Do While isHoliday(prevBusinessDay)
            prevBusinessDay = DateAdd("d", -1, prevBusinessDay)
        Loop
        Dim nextBusinessDay = DateAdd("d", 1, Date.Today)
        ' Same walk forward. On a Friday, Saturday and Sunday are skipped and Monday is returned
        ' if the table has no row for it.
        Do While isHoliday(nextBusinessDay)
            nextBusinessDay = DateAdd("d", 1, nextBusinessDay)
        Loop

        ' Weekday with vbSunday gives 1 for Sunday up to 7 for Saturday. Previous-weekday rows go
        ' back ((w + c) Mod 7) + 1 days, always 1 to 7, so today never counts: on a Tuesday (w =
        ' 3) the Monday row gives 7 Mod 7 + 1 = 1, and on a Monday it gives 7. Next-weekday rows
        ' subtract 7 inside the negation, giving 0 to 6 days ahead, so today counts. Week rows use
        ' (0 - (w + 5)) Mod 7, which keeps the dividend's sign: Monday gives 0 and Sunday gives
        ' -6, so weeks run Monday to Sunday.
        Dim datemacros(,) As Object = {
            {"<i förrgår>", DateAdd("d", -2, Date.Today)},
            {"<igår>", DateAdd("d", -1, Date.Today)},
            {"<idag>", Date.Today},
            {"<imorgon>", DateAdd("d", 1, Date.Today)},
            {"<i övermorgon>", DateAdd("d", 2, Date.Today)},
            {"<föregående arbetsdag>", prevBusinessDay},
            {"<nästa arbetsdag>", nextBusinessDay},
            {"<föregående måndag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 4) Mod 7 + 1), Date.Today)},
            {"<föregående tisdag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 3) Mod 7 + 1), Date.Today)},
            {"<föregående onsdag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 2) Mod 7 + 1), Date.Today)},
            {"<föregående torsdag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 1) Mod 7 + 1), Date.Today)},
            {"<föregående fredag>", DateAdd("d", -(Weekday(Date.Today, vbSunday) Mod 7 + 1), Date.Today)},
            {"<föregående lördag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 6) Mod 7 + 1), Date.Today)},
            {"<föregående söndag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 5) Mod 7 + 1), Date.Today)},
            {"<föregående föregående fredag>", DateAdd("d", -(Weekday(Date.Today, vbSunday) Mod 7 + 1 + 7), Date.Today)},
            {"<nästa måndag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 4) Mod 7 + 1 - 7), Date.Today)},
            {"<nästa tisdag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 3) Mod 7 + 1 - 7), Date.Today)},
            {"<nästa onsdag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 2) Mod 7 + 1 - 7), Date.Today)},
            {"<nästa torsdag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 1) Mod 7 + 1 - 7), Date.Today)},
            {"<nästa fredag>", DateAdd("d", -(Weekday(Date.Today, vbSunday) Mod 7 + 1 - 7), Date.Today)},
            {"<nästa lördag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 6) Mod 7 + 1 - 7), Date.Today)},
            {"<nästa söndag>", DateAdd("d", -((Weekday(Date.Today, vbSunday) + 5) Mod 7 + 1 - 7), Date.Today)},
            {"<måndag förrförra veckan>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) - 14, Date.Today)},
            {"<tisdag förrförra veckan>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 1 - 14, Date.Today)},
            {"<onsdag förrförra veckan>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 2 - 14, Date.Today)},
            {"<torsdag förrförra veckan>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 3 - 14, Date.Today)},
            {"<fredag förrförra veckan>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 4 - 14, Date.Today)},
            {"<lördag förrförra veckan>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 5 - 14, Date.Today)},
            {"<söndag förrförra veckan>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 6 - 14, Date.Today)},
            {"<måndag föregående vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) - 7, Date.Today)},
            {"<tisdag föregående vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 1 - 7, Date.Today)},
            {"<onsdag föregående vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 2 - 7, Date.Today)},
            {"<torsdag föregående vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 3 - 7, Date.Today)},
            {"<fredag föregående vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 4 - 7, Date.Today)},
            {"<lördag föregående vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 5 - 7, Date.Today)},
            {"<söndag föregående vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 6 - 7, Date.Today)},
            {"<måndag denna vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7), Date.Today)},
            {"<tisdag denna vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 1, Date.Today)},
            {"<onsdag denna vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 2, Date.Today)},
            {"<torsdag denna vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 3, Date.Today)},
            {"<fredag denna vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 4, Date.Today)},
            {"<lördag denna vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 5, Date.Today)},
            {"<söndag denna vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 6, Date.Today)},
            {"<måndag nästa vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 7, Date.Today)},
            {"<tisdag nästa vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 1 + 7, Date.Today)},
            {"<onsdag nästa vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 2 + 7, Date.Today)},
            {"<torsdag nästa vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 3 + 7, Date.Today)},
            {"<fredag nästa vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 4 + 7, Date.Today)},
            {"<lördag nästa vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 5 + 7, Date.Today)},
            {"<söndag nästa vecka>", DateAdd("d", ((0 - (Weekday(Date.Today, vbSunday) + 5)) Mod 7) + 6 + 7, Date.Today)},
            {"<första dagen förrförrförra månaden>", DateAdd("m", -3, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<sista dagen förrförrförra månaden>", DateAdd("d", -1, DateAdd("m", -2, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<första dagen förrförra månaden>", DateAdd("m", -2, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<sista dagen förrförra månaden>", DateAdd("d", -1, DateAdd("m", -1, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<första dagen förra månaden>", DateAdd("m", -1, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<7:e förra månaden>", DateAdd("m", -1, DateAdd("d", 7 - Day(Date.Today), Date.Today))},
            {"<8:e förra månaden>", DateAdd("m", -1, DateAdd("d", 8 - Day(Date.Today), Date.Today))},
            {"<14:e förra månaden>", DateAdd("m", -1, DateAdd("d", 14 - Day(Date.Today), Date.Today))},
            {"<15:e förra månaden>", DateAdd("m", -1, DateAdd("d", 15 - Day(Date.Today), Date.Today))},
            {"<16:e förra månaden>", DateAdd("m", -1, DateAdd("d", 16 - Day(Date.Today), Date.Today))},
            {"<21:a förra månaden>", DateAdd("m", -1, DateAdd("d", 21 - Day(Date.Today), Date.Today))},
            {"<22:e förra månaden>", DateAdd("m", -1, DateAdd("d", 22 - Day(Date.Today), Date.Today))},
            {"<28:e förra månaden>", DateAdd("m", -1, DateAdd("d", 28 - Day(Date.Today), Date.Today))},
            {"<29:e förra månaden>", DateAdd("m", -1, DateAdd("d", 29 - Day(Date.Today), Date.Today))},
            {"<sista dagen förra månaden>", DateAdd("d", 0 - Day(Date.Today), Date.Today)},
            {"<första dagen denna månad>", DateAdd("d", 1 - Day(Date.Today), Date.Today)},
            {"<7:e denna månad>", DateAdd("d", 7 - Day(Date.Today), Date.Today)},
            {"<8:e denna månad>", DateAdd("d", 8 - Day(Date.Today), Date.Today)},
            {"<14:e denna månad>", DateAdd("d", 14 - Day(Date.Today), Date.Today)},
            {"<15:e denna månad>", DateAdd("d", 15 - Day(Date.Today), Date.Today)},
            {"<16:e denna månad>", DateAdd("d", 16 - Day(Date.Today), Date.Today)},
            {"<21:a denna månad>", DateAdd("d", 21 - Day(Date.Today), Date.Today)},
            {"<22:e denna månad>", DateAdd("d", 22 - Day(Date.Today), Date.Today)},
            {"<28:e denna månad>", DateAdd("d", 28 - Day(Date.Today), Date.Today)},
            {"<29:e denna månad>", DateAdd("d", 29 - Day(Date.Today), Date.Today)},
            {"<sista dagen denna månad>", DateAdd("d", -1, DateAdd("m", 1, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<första dagen nästa månad>", DateAdd("m", 1, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<sista dagen nästa månad>", DateAdd("d", -1, DateAdd("m", 2, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<första dagen förra året>", Year(Date.Today) - 1 & "-" & "01-01"},
            {"<sista dagen förra året>", Year(Date.Today) - 1 & "-" & "12-31"},
            {"<första dagen detta år>", Year(Date.Today) & "-" & "01-01"},
            {"<sista dagen detta år>", Year(Date.Today) & "-" & "12-31"},
            {"<första dagen nästa år>", Year(Date.Today) + 1 & "-" & "01-01"},
            {"<sista dagen nästa år>", Year(Date.Today) + 1 & "-" & "12-31"},
            {"<första dagen i månaden för 4 mån sedan>", DateAdd("m", -4, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 5 mån sedan>", DateAdd("m", -5, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 6 mån sedan>", DateAdd("m", -6, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 7 mån sedan>", DateAdd("m", -7, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 8 mån sedan>", DateAdd("m", -8, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 9 mån sedan>", DateAdd("m", -9, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 10 mån sedan>", DateAdd("m", -10, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 11 mån sedan>", DateAdd("m", -11, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 12 mån sedan>", DateAdd("m", -12, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 13 mån sedan>", DateAdd("m", -13, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 23 mån sedan>", DateAdd("m", -23, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 24 mån sedan>", DateAdd("m", -24, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 25 mån sedan>", DateAdd("m", -25, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 35 mån sedan>", DateAdd("m", -35, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 36 mån sedan>", DateAdd("m", -36, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i månaden för 37 mån sedan>", DateAdd("m", -37, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<sista dagen i månaden för 4 mån sedan>", DateAdd("d", -1, DateAdd("m", -3, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 5 mån sedan>", DateAdd("d", -1, DateAdd("m", -4, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 6 mån sedan>", DateAdd("d", -1, DateAdd("m", -5, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 7 mån sedan>", DateAdd("d", -1, DateAdd("m", -6, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 8 mån sedan>", DateAdd("d", -1, DateAdd("m", -7, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 9 mån sedan>", DateAdd("d", -1, DateAdd("m", -8, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 10 mån sedan>", DateAdd("d", -1, DateAdd("m", -9, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 11 mån sedan>", DateAdd("d", -1, DateAdd("m", -10, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 12 mån sedan>", DateAdd("d", -1, DateAdd("m", -11, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 13 mån sedan>", DateAdd("d", -1, DateAdd("m", -12, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 23 mån sedan>", DateAdd("d", -1, DateAdd("m", -22, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 24 mån sedan>", DateAdd("d", -1, DateAdd("m", -23, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 25 mån sedan>", DateAdd("d", -1, DateAdd("m", -24, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 35 mån sedan>", DateAdd("d", -1, DateAdd("m", -34, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 36 mån sedan>", DateAdd("d", -1, DateAdd("m", -35, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i månaden för 37 mån sedan>", DateAdd("d", -1, DateAdd("m", -36, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<första dagen i Q1>", Year(Date.Today) & "-01-01"},
            {"<första dagen i Q2>", Year(Date.Today) & "-04-01"},
            {"<första dagen i Q3>", Year(Date.Today) & "-07-01"},
            {"<första dagen i Q4>", Year(Date.Today) & "-10-01"},
            {"<sista dagen i Q1>", Year(Date.Today) & "-03-31"},
            {"<sista dagen i Q2>", Year(Date.Today) & "-06-30"},
            {"<sista dagen i Q3>", Year(Date.Today) & "-09-30"},
            {"<sista dagen i Q4>", Year(Date.Today) & "-12-31"},
            {"<första dagen i nuvarande kvartal>", DateAdd("m", 0 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i föregående kvartalet>", DateAdd("m", -3 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i förrförra kvartalet>", DateAdd("m", -6 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i förrförrförra kvartalet>", DateAdd("m", -9 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<första dagen i förrförrförrförra kvartalet>", DateAdd("m", -12 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today))},
            {"<sista dagen i nuvarande kvartal>", DateAdd("d", -1, DateAdd("m", 3 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i föregående kvartal>", DateAdd("d", -1, DateAdd("m", 0 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i förrförra kvartalet>", DateAdd("d", -1, DateAdd("m", -3 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i förrförrförra kvartalet>", DateAdd("d", -1, DateAdd("m", -6 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<sista dagen i förrförrförrförra kvartalet>", DateAdd("d", -1, DateAdd("m", -9 - (Month(Date.Today) - 1) Mod 3, DateAdd("d", 1 - Day(Date.Today), Date.Today)))},
            {"<5 dagar sedan>", DateAdd("d", -5, Date.Today)},
            {"<7 dagar sedan>", DateAdd("d", -7, Date.Today)},
            {"<10 dagar sedan>", DateAdd("d", -10, Date.Today)},
            {"<14 dagar sedan>", DateAdd("d", -14, Date.Today)},
            {"<20 dagar sedan>", DateAdd("d", -20, Date.Today)},
            {"<30 dagar sedan>", DateAdd("d", -30, Date.Today)},
            {"<60 dagar sedan>", DateAdd("d", -60, Date.Today)},
            {"<90 dagar sedan>", DateAdd("d", -90, Date.Today)},
            {"<120 dagar sedan>", DateAdd("d", -120, Date.Today)},
            {"<180 dagar sedan>", DateAdd("d", -180, Date.Today)},
            {"<5 dagar framåt>", DateAdd("d", 5, Date.Today)},
            {"<7 dagar framåt>", DateAdd("d", 7, Date.Today)},
            {"<10 dagar framåt>", DateAdd("d", 10, Date.Today)},
            {"<14 dagar framåt>", DateAdd("d", 14, Date.Today)},
            {"<20 dagar framåt>", DateAdd("d", 20, Date.Today)},
            {"<30 dagar framåt>", DateAdd("d", 30, Date.Today)},
            {"<60 dagar framåt>", DateAdd("d", 60, Date.Today)},
            {"<90 dagar framåt>", DateAdd("d", 90, Date.Today)},
            {"<120 dagar framåt>", DateAdd("d", 120, Date.Today)},
            {"<180 dagar framåt>", DateAdd("d", 180, Date.Today)}
        }

        ' UBound on the two-dimensional table returns the last row index. Month rows first go to
        ' the first of this month with 1 - Day(today), so 15 March gives -14 and 1 March, then
        ' shift whole months. DateAdd clamps to the last valid day, so the 29th-of-last-month row
        ' on 31 March lands on the last day of February. Quarter rows subtract (Month - 1) Mod 3
        ' months, where Mod binds before the minus; May gives 1, back to 1 April.
        For i = 0 To UBound(datemacros)
            input = Replace(input, datemacros(i, 0), datemacros(i, 1))
        Next
        ' Date values were turned into text by Visual Basic's implicit conversion, which follows
        ' the current culture. The year and fixed-quarter rows are already yyyy-MM-dd text, so the
        ' two kinds can look different in the same query.
        Return input
    End Function

    ''' <summary>
    ''' Returns True for any value that is not a date, for Saturdays and Sundays, and for a weekday
    ''' with at least one row in the holiday table, so weekends never reach the database. The result
    ''' is a Boolean boxed in Object. Any failure is logged and rethrown, which in CreateReport
    ''' aborts the macro expansion.
    ''' </summary>
    Function isHoliday(checkDate) As Object
        Try
            isHoliday = Not IsDate(checkDate)
            If Not isHoliday Then
                ' semi-relevant since checkDate at this point is practically guaranteed to be a date
                isHoliday = Weekday(checkDate, vbSunday) = vbSaturday Or Weekday(checkDate, vbSunday) = vbSunday

                If (Not isHoliday) Then
                    ' Check if the date is present in the holiday table
                    ' Use a separate connection here since we don't want to disturb any ongoing productive transaction
                    Using conn As New SqlConnection(_dsn)
                    Dim reader As SqlDataReader
                    conn.Open()
                    ' Whether Read finds a first row is the whole test; no column of that row is
                    ' ever read.
                    reader = New SqlCommand("select * from holiday with(nolock) where time_holidaydate = '" & toSQLstr(checkDate) & "'", conn).ExecuteReader
                    isHoliday = reader.Read
                    reader.Close()
                    conn.Close()
                    End Using
                End If
            End If
        Catch ex As Exception
            Log.Error(ex, ex.Message)
            Throw
        End Try
    End Function
End Class
