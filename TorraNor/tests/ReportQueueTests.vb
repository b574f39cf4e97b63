Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

''' <summary>
''' The report queue's worker as the program holds it (ReportHandler, its settings in the built program's MelroroCommon),
''' with a LocalServer standing in for the product's web pages at system_base_full_url.
''' </summary>
<Collection("The program's module state")>
Public Class ReportQueueTests
    ''' <summary>
    ''' Two reports queued under one random schedule-history id must each leave a result file, while
    ''' the mail page is called exactly once for that id.
    ''' </summary>
    <Fact>
    Public Sub CreateReport_WritesEachResultAndCallsTheMailPageOnceTheScheduleRunsLastReportIsDone()
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If sql Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        ' A random history id of 100000 or more keeps this run's report rows and result folder
        ' apart from rows left by earlier runs.
        Dim history = New Random().Next(100000, Integer.MaxValue)
        Dim folder = Path.Combine(Path.GetTempPath(), "reports" & history) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Dim requests As New List(Of String)
        ' The server records each request as method, a space, then path and query, which is the
        ' form the first assertion compares against.
        Using web As New LocalServer(Sub(c) requests.Add(c.Request.HttpMethod & " " & c.Request.Url.PathAndQuery))
            ' The settings are module fields reached by reflection on the handler's assembly; the
            ' expected request path is /web/report_mail.asp, so the page name has to follow
            ' straight after this base URL.
            Dim common = GetType(ReportHandler).Assembly.GetType("TorraNor.MelroroCommon")
            common.GetField("system_base_full_url").SetValue(Nothing, web.Url & "web/")
            common.GetField("system_hash").SetValue(Nothing, "h")
            ' The folder ends with a separator because each result is checked as the folder, then
            ' the id, then ".result".
            common.GetField("report_result_path").SetValue(Nothing, folder)
            Dim handler As New ReportHandler(sql, True, Sub()
                                                        End Sub)
            Dim ids As New List(Of Integer)
            Using connection As New SqlConnection(sql)
                connection.Open()
                For Each name In {"a", "b"}
                    ' Both rows get status 1, int_deleted 0 and the same history id; output
                    ' inserted.id returns each new identity so the jobs below can point at their
                    ' rows.
                    Dim insert As New SqlCommand("insert into report (str_name_origin, str_query, int_schedule_history, int_status, int_deleted, time_requested) output inserted.id values (@name, 'select 1 as one', @history, 1, 0, getdate())", connection)
                    insert.Parameters.AddWithValue("@name", name)
                    insert.Parameters.AddWithValue("@history", history)
                    ids.Add(CInt(insert.ExecuteScalar()))
                Next
            End Using
            ' The jobs run one after another on the same handler, and the single expected request
            ' covers both of them.
            For Each id In ids
                handler.CreateReport(New ReportJob With {.Id = id, .ScheduleHistoryId = history, .Query = "select 1 as one", .NameOrigin = "r" & id})
            Next
            Assert.Equal({$"GET /web/report_mail.asp?hash=h&int_schedule_history={history}"}, requests)
            Assert.All(ids, Sub(id) Assert.True(File.Exists(folder & id & ".result")))
        End Using
    End Sub

    <Fact>
    Public Sub CreateReport_WithoutScheduleNamesTheReportByItsDatePlaceholdersAndCallsNoMailPage()
        ' This job has no schedule history, so the server must see no request at all.
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim requests As New List(Of String)
        Using web As New LocalServer(Sub(c) requests.Add(c.Request.Url.PathAndQuery))
            Dim common = GetType(ReportHandler).Assembly.GetType("TorraNor.MelroroCommon")
            common.GetField("system_base_full_url").SetValue(Nothing, web.Url & "web/")
            common.GetField("report_result_path").SetValue(Nothing, Path.GetTempPath())
            Using connection As New SqlConnection(sql)
                connection.Open()
                ' The row is inserted without int_schedule_history, and the handler is expected to
                ' write the resolved name into its str_name.
                Dim id = CInt(New SqlCommand("insert into report (str_name_origin, str_query, int_status, int_deleted, time_requested) output inserted.id values ('n', 'select 1 as one', 1, 0, getdate())", connection).ExecuteScalar())
                Call New ReportHandler(sql, True, Sub()
                                                  End Sub).CreateReport(New ReportJob With {.Id = id, .Query = "select 1 as one", .NameOrigin = "<nästa fredag> <sista dagen nästa månad> <sista dagen i månaden för 4 mån sedan>"})
                ' first is the first day of the current month: on the 15th, AddDays(1 - 15) steps
                ' back 14 days.
                Dim first = Date.Today.AddDays(1 - Date.Today.Day)
                ' Next Friday is today plus (Friday - today + 7) mod 7 days. A Wednesday (3) gives
                ' (5 - 3 + 7) mod 7 = 2, and a Friday gives 0, today itself. The last day of next
                ' month is first plus two months less a day. The last day of the month four months
                ' back is first less three months less a day.
                Dim expected = {Date.Today.AddDays((DayOfWeek.Friday - Date.Today.DayOfWeek + 7) Mod 7), first.AddMonths(2).AddDays(-1), first.AddMonths(-3).AddDays(-1)}
                ' CStr of a midnight Date gives only the date in the current culture, so the
                ' stored name must use that format with one space between the three dates.
                Assert.Equal(String.Join(" ", expected.Select(Function(d) CStr(d))), New SqlCommand($"select str_name from report where id = {id}", connection).ExecuteScalar())
            End Using
            Assert.Empty(requests)
        End Using
    End Sub
End Class
