Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports ZalsaLio.Core.Types.__ExternalSync

''' <summary>
''' Both tests run against a real SQL Server named by MELRORO_TEST_SQL, and they set the shared
''' globals dsn, conn2, conn3 and __global__externalSyncConfig before calling
''' MelroroVisma.syncHandlerVisma.
''' </summary>
Public Class VismaImportTests
    <Fact>
    Public Sub SyncHandlerVisma_ImportsTheCompanysCustomersOnceAndSkipsATypeWithoutRegister()
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If sql Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        ' A random company number keeps each run's rows apart, since no rows are deleted
        ' afterwards and every assertion filters by int_company.
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim folder = Path.Combine(Path.GetTempPath(), "visma-" & Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        ' The asserts expect key "1" to land in str_assigner and key "7" in str_invoice_city; the
        ' second customer has no "7".
        File.WriteAllText(Path.Combine(folder, "0.json"), "[{""0"":""1001"",""1"":""Bygg AB"",""7"":""Umeå""},{""0"":""1002"",""1"":""Rör & Co""}]")
        dsn = sql
        conn3 = New SqlConnection(sql)
        conn3.Open()
        Dim run = Function(text As String) New SqlCommand(text, conn3).ExecuteScalar()
        Dim id = CInt(run($"insert into external_sync_config (int_company, int_resourcetype) values ({company}, 2); select scope_identity()"))
        ' Type 2 runs twice, so the count of 2 below proves the second pass adds no duplicate
        ' rows; type 15 then reads the same folder and must leave imported_supplier empty.
        For Each type In {2, 2, 15}
            __global__externalSyncConfig = New ExternalSyncConfig With {.Id = id, .Company = company, .ResourceType = type, .Status = 1, .Sync = #2000-01-01#, .Parameter2 = folder}
            MelroroVisma.syncHandlerVisma()
        Next
        Assert.Equal(2, CInt(run($"select count(*) from imported_customer where int_company = {company}")))
        Assert.Equal("Umeå", run($"select str_invoice_city from imported_customer where int_company = {company} and str_no = '1001'"))
        Assert.Equal("Rör & Co", run($"select str_assigner from imported_customer where int_company = {company} and str_no = '1002'"))
        Assert.Equal(0, CInt(run($"select count(*) from imported_supplier where int_company = {company}")))
        conn3.Close()
    End Sub

    <Fact>
    Public Sub ExportVisma_RecordsTheErrorOfAnAccrualWhoseInvoiceHasNoNumberAndCompletesTheNext()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        conn2 = New SqlConnection(dsn) : conn2.Open()
        conn3 = New SqlConnection(dsn) : conn3.Open()
        Dim run = Function(text As String) New SqlCommand(text, conn3).ExecuteScalar()
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' Each pair of inserts links an external_sync row to its supplier invoice through
        ' scope_identity() and yields the external_sync id. ToArray runs the lazy Select once;
        ' without it each ids(i) below would insert again.
        Dim ids = {"null", "7"}.Select(Function(no) CInt(run($"insert into supplierinvoice (int_company, int_documentno) values ({company}, {no}); " &
            $"insert into external_sync (int_company, int_objecttype, int_task, int_writebackid, time_created, str_data) values ({company}, 6, 0, scope_identity(), getdate(), " &
            "'<int_accrual_months>12</int_accrual_months><str_accrual_counter_account>1790</str_accrual_counter_account><int_rownumber>0</int_rownumber>'); select scope_identity()"))).ToArray()
        Threading.Thread.Sleep(2100)
        __global__externalSyncConfig = New ExternalSyncConfig With {.Company = company, .ResourceType = 8, .Status = 1, .Parameter2 = Path.Combine(Path.GetTempPath(), "visma-" & Guid.NewGuid().ToString())}
        MelroroVisma.syncHandlerVisma()
        ' The invoice with a null document number keeps time_completed null but gets str_error,
        ' and the run still completes the invoice numbered 7.
        Assert.Equal(1, CInt(run($"select count(*) from external_sync where id = {ids(0)} and time_completed is null and str_error is not null")))
        Assert.Equal(1, CInt(run($"select count(*) from external_sync where id = {ids(1)} and time_completed is not null")))
        conn3.Close()
    End Sub
End Class
