Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports Xunit
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary

''' <summary>
''' Fortnox 3 syncs as the program holds them (the built program's MelroroFortnox3), with a LocalServer standing in for
''' the Fortnox API that the connector library sends to.
''' </summary>
<Collection("The program's module state")>
Public Class Fortnox3Tests
    <Fact>
    Public Sub CustomerImport_ReadsEachListedCustomersDetailsIntoImportedCustomer()
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If sql Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim answers As New Dictionary(Of String, String) From {
            {"/3/customers", "{""Customers"":[{""CustomerNumber"":""1""},{""CustomerNumber"":""2""}],""MetaInformation"":{""@TotalResources"":2,""@TotalPages"":1,""@CurrentPage"":1}}"},
            {"/3/customers/1", "{""Customer"":{""CustomerNumber"":""1"",""Name"":""Bygg AB"",""City"":""Lund"",""Active"":true}}"},
            {"/3/customers/2", "{""Customer"":{""CustomerNumber"":""2"",""Name"":""Anna A"",""City"":""Umeå"",""Active"":false,""Type"":""PRIVATE""}}"}}
        Using fortnox As New LocalServer(Sub(c) LocalServer.Reply(c, If(answers.ContainsKey(c.Request.Url.AbsolutePath), 200, 404), If(answers.ContainsKey(c.Request.Url.AbsolutePath), answers(c.Request.Url.AbsolutePath), "")))
            ConnectionSettings.BaseUrl = fortnox.Url
            Using connection As New SqlConnection(sql)
                connection.Open()
                Dim program = Assembly.Load("Melroro.TorraNor")
                Dim common = program.GetType("TorraNor.MelroroCommon")
                common.GetField("dsn").SetValue(Nothing, sql)
                common.GetField("conn2").SetValue(Nothing, connection)
                Dim config = New ExternalSyncConfig With {.Id = 7, .ResourceType = 67, .Company = company, .Status = 1, .Parameter1 = "secret", .Parameter2 = "token"}
                common.GetField("__global__externalSyncConfig").SetValue(Nothing, config)
                program.GetType("TorraNor.MelroroFortnox3").GetMethod("syncHandlerFortnox3").Invoke(Nothing, {config})
                Dim rows As New List(Of String)
                Using reader = New SqlCommand($"select str_no, str_assigner, str_invoice_city, int_private_customer, int_inactive from imported_customer where int_company = {company} order by str_no", connection).ExecuteReader()
                    While reader.Read()
                        rows.Add($"{reader(0)} {reader(1)} {reader(2)} {reader(3)} {reader(4)}")
                    End While
                End Using
                Assert.Equal({"1 Bygg AB Lund 0 0", "2 Anna A Umeå 1 1"}, rows)
            End Using
        End Using
    End Sub
End Class
