' Polls the report table for due jobs, claims at most one per pass with an atomic SQL update, and
' runs each claimed job on its own background thread through ReportHandler.CreateReport. The claim
' SQL from ReportClaimSql takes its shape from HasReportQueueColumns, and reportmainloop builds
' that command and the handler only once. The shared activeWorkers counter limits concurrency: the
' loop increments it before a thread starts, and OnCreateReportComplete, handed to the handler as
' a callback, decrements it. ReportJob maps the claimed row into a typed object.
Imports System.Data.SqlClient
Imports System.Threading
Imports Serilog

Module MelroroReport
    ''' <summary>
    ''' Source value that marks a chat job; ReportJob.IsChat compares against it.
    ''' </summary>
    Public Const ReportSourceChat As Integer = 1
    Public Const ReportFailureTimeLimit As Integer = 1
    Public Const ReportFailureTooLarge As Integer = 2

    Public Const ReportChatMaxRows As Long = 100000
    Public Const ReportChatMaxSize As Long = 1073741824

    ''' <summary>
    ''' With queueColumns False, the update leaves int_failure alone and the select returns a
    ''' literal 0 as int_source. A row is due if it is Requested, or if its rerun interval has
    ''' passed since time_completed: interval 3600 and completed 3660 seconds ago gives 3660 &gt;
    ''' 3600, so it is claimed. A null time_completed makes datediff null, so the rerun branch never
    ''' matches it, and the update nulls time_completed on claim. The lowest due id wins, and the
    ''' batch returns one row or none.
    ''' </summary>
    Public Function ReportClaimSql(queueColumns As Boolean) As String
        'First come, first served. The service instance whose SELECT gets there first locks
        'the row (UPDLOCK, READPAST) and claims it with a single atomic UPDATE, so that concurrent
        'service instances select different rows and duplicate report deliveries are avoided.
        Return "set nocount on; " &
            "declare @claimed table (id int); " &
            "update report set int_status = " & ReportJobStatus.Active & ", time_executed = getdate(), time_completed = null" &
            If(queueColumns, ", int_failure = null", "") & " " &
            "output inserted.id into @claimed " &
            "where id = (select top 1 id from report with(readpast, updlock, rowlock) " &
            "where int_deleted = 0 and time_requested <= getdate() " &
            "and (int_status = " & ReportJobStatus.Requested & " " &
            "or (int_rerun_interval > 0 and datediff(second, time_completed, getdate()) > int_rerun_interval)) " &
            "and id in (" &
            "select id from report with(nolock) where int_status = " & ReportJobStatus.Requested & " " &
            "and int_deleted = 0 and time_requested <= getdate() " &
            "union all " &
            "select id from report with(nolock) where int_rerun_interval > 0 " &
            "and int_deleted = 0 and time_requested <= getdate() " &
            "and datediff(second, time_completed, getdate()) > int_rerun_interval) " &
            "order by id); " &
            "select report.id, report.int_schedule_history, report.str_query, report.str_name_origin, " &
            If(queueColumns, "report.int_source", "0 as int_source") & ", report.int_salesman, " &
            "report.str_folder, report.str_script, report.time_requested, report.time_executed from report " &
            "join @claimed claimed on claimed.id = report.id"
    End Function

    ''' <summary>
    ''' col_length is null for a missing column, so this is True only when both int_source and
    ''' int_failure exist.
    ''' </summary>
    Public Function HasReportQueueColumns(conn As SqlConnection) As Boolean
        Return CInt(New SqlCommand("select case when col_length('report', 'int_source') is null or " &
            "col_length('report', 'int_failure') is null then 0 else 1 end", conn).ExecuteScalar()) = 1
    End Function

    Sub reportmainloop()
        Try
            Dim conn As New SqlConnection(dsn)
            Dim cmd As SqlCommand = Nothing
            Dim reporthandler As ReportHandler = Nothing

            Log.Information("Starting report loop")

            While True
                Try
                    ' Checked before claiming, so no row is marked Active while every worker slot
                    ' is taken. This branch waits 4 seconds and skips the usual 2-second pause.
                    If Volatile.Read(activeWorkers) >= report_max_workers Then
                        Thread.Sleep(4000)
                        Continue While
                    End If
                    If conn.State <> ConnectionState.Open Then
                        Log.Information("Opening DB connection.")
                        conn.Open()
                    End If
                    ' Built only on the first successful pass and never rebuilt, so the column
                    ' check is not repeated. That is why the warning asks for a restart.
                    If cmd Is Nothing Then
                        Dim queueColumns As Boolean = HasReportQueueColumns(conn)
                        If Not queueColumns Then
                            Log.Warning("The report table has no int_source or int_failure (migration MELRORO-7140). " &
                                "The report queue runs without the chat limits. Restart the service after the migration.")
                        End If
                        cmd = New SqlCommand(ReportClaimSql(queueColumns), conn)
                        reporthandler = New ReportHandler(dsn, queueColumns, Sub() OnCreateReportComplete())
                    End If
                    'Claiming a pending report is a single atomic UPDATE, so
                    'call 'CreateReport' as background thread to avoid blocking the loop.
                    Dim reportjob As ReportJob = Nothing
                    ' The claim batch yields at most one row, and none when no job is due.
                    Using r As SqlDataReader = cmd.ExecuteReader()
                        If r.Read() Then
                            reportjob = ReportJob.FromRecord(r)
                        End If
                    End Using
                    If Not reportjob Is Nothing Then
                        ' Incremented before the thread starts so the next pass already counts
                        ' this job. It is balanced either by OnCreateReportComplete or by the
                        ' catch below.
                        Interlocked.Increment(activeWorkers)
                        Try
                            Dim t As New Thread(Sub(thread) reporthandler.CreateReport(reportjob))
                            t.Priority = ThreadPriority.Lowest
                            t.IsBackground = True
                            t.Start()
                        Catch ex As Exception
                            'Release the job so other instances can claim it.
                            Interlocked.Decrement(activeWorkers)
                            ' Puts the row back to Requested so a later claim can pick it up
                            ' again.
                            Call New SqlCommand("update report set int_status = " & ReportJobStatus.Requested &
                                " where id = " & reportjob.Id, conn).ExecuteNonQuery()
                            ' The rethrow reaches the outer handler, which logs it and waits 60
                            ' seconds.
                            Throw
                        End Try
                    End If
                Catch ex As Exception
                    Log.[Error](ex, "Error: " & ex.ToString())
                    ' The same connection object is kept, and the next pass reopens it if it is no
                    ' longer open.
                    Thread.Sleep(60000)
                End Try
                Thread.Sleep(2000)
            End While
        Catch ex As Exception
            ' Reached only by errors outside the inner Try, such as building the connection. It
            ' ends the loop for good.
            Log.[Error](ex, "Error: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Callback given to ReportHandler; it releases the worker slot taken in reportmainloop.
    ''' </summary>
    Sub OnCreateReportComplete()
        Interlocked.Decrement(activeWorkers)
    End Sub
End Module

Public Class ReportJob
    Public Property Id As Integer
    Public Property ScheduleHistoryId As Integer
    Public Property Query As String
    Public Property NameOrigin As String
    Public Property Source As Integer
    Public Property SalesmanId As Integer
    Public Property Folder As String
    Public Property Script As String
    Public Property Requested As DateTime?
    Public Property Executed As DateTime?

    Public ReadOnly Property IsChat As Boolean
        Get
            Return Source = ReportSourceChat
        End Get
    End Property

    ''' <summary>
    ''' Null columns become an empty string, 0 or Nothing. When the queue columns are missing, the
    ''' select supplies int_source as 0, so IsChat is False for every job.
    ''' </summary>
    Public Shared Function FromRecord(rs As SqlDataReader) As ReportJob
        Dim rj As New ReportJob With {
            .Id = rs("id"),
            .ScheduleHistoryId = toSQLint(rs("int_schedule_history"))
        }
        rj.Query = If(IsDBNull(rs("str_query")), "", rs("str_query"))
        rj.NameOrigin = toSQLstr(rs("str_name_origin"))
        rj.Source = If(IsDBNull(rs("int_source")), 0, rs("int_source"))
        rj.SalesmanId = If(IsDBNull(rs("int_salesman")), 0, rs("int_salesman"))
        rj.Folder = If(IsDBNull(rs("str_folder")), "", rs("str_folder"))
        rj.Script = If(IsDBNull(rs("str_script")), "", rs("str_script"))
        rj.Requested = If(Not IsDBNull(rs("time_requested")), CDate(rs("time_requested")), New DateTime?())
        rj.Executed = If(Not IsDBNull(rs("time_executed")), CDate(rs("time_executed")), New DateTime?())
        Return rj
    End Function
End Class

''' <summary>
''' Carries only a message; it adds no fields of its own.
''' </summary>
Public Class ReportTooLargeException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ReportTimeLimitException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
