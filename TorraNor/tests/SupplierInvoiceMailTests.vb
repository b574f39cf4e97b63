Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Serilog
Imports Xunit
Imports ZalsaLio.Core.Types.__ExternalSync

''' <summary>
''' Supplier-invoice types 25, 42 and 147 as the program holds them (the built program's MelroroSupplierinvoice), with a LocalServer
''' standing in for the central mail calls (api.asp at api_central).
''' </summary>
<Collection("The program's module state")>
Public Class SupplierInvoiceMailTests
    ''' <summary>
    ''' Base64 body of the first mail's attachment; the file that gets stored must equal its decoded
    ''' bytes.
    ''' </summary>
    Private Const Pdf As String = "JVBERi0xLjQKJSVFT0YK"

    <Fact>
    Public Sub Type42_StoresTheMailedPdfInTheSharedFolderAndRejectsAMailWithoutOne()
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If sql Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        ' A random company number names the temp folders and tags the rows, so separate runs never
        ' see each other's files or invoices.
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' Paths below are built by plain concatenation, so root has to end with a slash.
        Dim root = Path.Combine(Path.GetTempPath(), "si" & company) & "/"
        ' Mail 1 is multipart, with a text part and a base64 attachment. Mail 2 is plain text with
        ' no attachment and is the one expected to be rejected.
        Dim mails As New Dictionary(Of String, String) From {
            {"1", "From: a@supplier.example" & vbCrLf & "To: invoices@system.example" & vbCrLf & "Subject: Faktura" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
                  "Content-Type: multipart/mixed; boundary=""b""" & vbCrLf & vbCrLf & "--b" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Se bilaga." & vbCrLf &
                  "--b" & vbCrLf & "Content-Type: application/pdf; name=""f.pdf""" & vbCrLf & "Content-Disposition: attachment; filename=""f.pdf""" & vbCrLf &
                  "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & Pdf & vbCrLf & "--b--" & vbCrLf},
            {"2", "From: b@supplier.example" & vbCrLf & "To: invoices@system.example" & vbCrLf & "Subject: Hej" & vbCrLf & vbCrLf & "Ingen bilaga." & vbCrLf}}
        Dim requests As New List(Of String)
        ' Stands in for the central API. getmails answers with the id list "1,2", getmailblob
        ' answers with the raw mail for its id, and every other action gets "OK".
        Using central As New LocalServer(Sub(c)
                                              requests.Add(c.Request.HttpMethod & " " & c.Request.Url.PathAndQuery)
                                              Dim q = c.Request.QueryString
                                              LocalServer.Reply(c, 200, If(q("action") = "getmails", "1,2", If(q("action") = "getmailblob", mails(q("id")), "OK")))
                                          End Sub)
            Using connection As New SqlConnection(sql)
                connection.Open()
                ' Here the module fields are set by reflection on the loaded program assembly; the
                ' later tests assign the same fields directly.
                Dim program = Assembly.Load("Melroro.TorraNor")
                Dim common = program.GetType("TorraNor.MelroroCommon")
                common.GetField("dsn").SetValue(Nothing, sql)
                common.GetField("systemid").SetValue(Nothing, "1")
                common.GetField("api_central").SetValue(Nothing, central.Url)
                ' The open connection goes into conn3 and is closed when its Using block ends,
                ' after the handler has returned.
                common.GetField("conn3").SetValue(Nothing, connection)
                ' Type 42 setup: Parameter1 is the in folder, Parameter2 the shared folder where
                ' the stored PDF is checked, Parameter3 the mailbox address and Parameter6 the
                ' archive.
                common.GetField("__global__externalSyncConfig").SetValue(Nothing, New ExternalSyncConfig With {.Id = 7, .ResourceType = 42, .Company = company,
                    .Parameter1 = root & "in/", .Parameter2 = root & "shared/", .Parameter3 = "invoices@system.example", .Parameter6 = root & "archive/"})
                program.GetType("TorraNor.MelroroSupplierinvoice").GetMethod("syncHandlerSupplierinvoice").Invoke(Nothing, Nothing)
            End Using
            Assert.Equal({"getmails ", "getmailblob 1", "setprocessed 1", "getmailblob 2", "setprocessed 2", "setrejected 2"},
                         requests.Select(Function(r) New Uri("http://x" & r.Substring(4))).Select(Function(u) Web.HttpUtility.ParseQueryString(u.Query)).Select(Function(q) q("action") & " " & q("id")))
        End Using
        ' Only mail 1 has an attachment, so the shared folder must hold exactly one file.
        Dim stored = Assert.Single(Directory.GetFiles(root & "shared/"))
        ' The stored name begins with systemid, company and config id joined by dashes, here
        ' 1-company-7, followed by "mail".
        Assert.StartsWith($"1-{company}-7-mail", Path.GetFileName(stored))
        Assert.Equal(Convert.FromBase64String(Pdf), File.ReadAllBytes(stored))
    End Sub

    ''' <summary>Where the shared folder (Parameter6) holds work folders, a PDF goes into the one with the fewest files.</summary>
    <Fact>
    Public Sub Type42_MovesThePdfIntoTheWorkFolderWithTheFewestFiles()
        ' From here on the module fields are set directly; dsn also serves the connections the
        ' tests open to check results.
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim root = Path.Combine(Path.GetTempPath(), "si" & company) & "/"
        ' w1 already holds one file and w2 none, so w2 has the fewest and must receive the PDF
        ' waiting in the shared folder.
        Directory.CreateDirectory(root & "archive/w1") : Directory.CreateDirectory(root & "archive/w2") : Directory.CreateDirectory(root & "shared")
        File.WriteAllText(root & "archive/w1/busy.pdf", "%PDF") : File.WriteAllText(root & "shared/f.pdf", "%PDF f")
        systemid = "1"
        ' The handler is given an already open conn3.
        conn3 = New SqlConnection(dsn) : conn3.Open()
        __global__externalSyncConfig = New ExternalSyncConfig With {.Id = 7, .ResourceType = 42, .Company = company,
            .Parameter1 = root & "in/", .Parameter2 = root & "shared/", .Parameter6 = root & "archive/"}
        MelroroSupplierinvoice.syncHandlerSupplierinvoice()
        ' The moved file keeps its original name behind the 1-company-7- prefix, and the
        ' supplierinvoice row must record that same name.
        Assert.Equal({$"1-{company}-7-f.pdf"}, Directory.GetFiles(root & "archive/w2").Select(Function(f) Path.GetFileName(f)))
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand($"select str_filename from supplierinvoice where int_company = {company}", connection)
            connection.Open()
            Assert.Equal($"1-{company}-7-f.pdf", cmd.ExecuteScalar())
        End Using
    End Sub

    ''' <summary>With pdf2txt on (Parameter9), a stored PDF is marked exported and stays in training.</summary>
    <Fact>
    Public Sub Type42_WithPdf2TxtStoresTheInvoiceAsExported()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim root = Path.Combine(Path.GetTempPath(), "si" & company) & "/"
        Directory.CreateDirectory(root & "archive") : Directory.CreateDirectory(root & "shared")
        File.WriteAllText(root & "shared/f.pdf", "%PDF f")
        systemid = "1"
        conn3 = New SqlConnection(dsn) : conn3.Open()
        ' There are no work folders under archive here; the Parameter9 flag is what sets this run
        ' apart from the previous test.
        __global__externalSyncConfig = New ExternalSyncConfig With {.Id = 7, .ResourceType = 42, .Company = company,
            .Parameter1 = root & "in/", .Parameter2 = root & "shared/", .Parameter6 = root & "archive/", .Parameter9 = "1"}
        MelroroSupplierinvoice.syncHandlerSupplierinvoice()
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand($"select int_exported, int_exclude_for_training from supplierinvoice where int_company = {company}", connection)
            connection.Open()
            ' A single row is read, and its two flags are compared together as one array.
            Dim row = cmd.ExecuteReader() : row.Read()
            Assert.Equal({1, 0}, {CInt(row(0)), CInt(row(1))})
        End Using
    End Sub

    ''' <summary>Type 65 stores a contract PDF with its own size, byte for byte.</summary>
    <Fact>
    Public Sub Type65_StoresTheContractWithTheFilesOwnSize()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim root = Path.Combine(Path.GetTempPath(), "si" & company) & "/"
        Directory.CreateDirectory(root & "in")
        ' The in folder holds a PDF and a text file with the same prefixed base name. "%PDF c" is
        ' six characters, and WriteAllText's default UTF-8 without a byte order mark writes them
        ' as six bytes.
        File.WriteAllText(root & $"in/1-{company}-7-c.pdf", "%PDF c") : File.WriteAllText(root & $"in/1-{company}-7-c.txt", "Avtal")
        systemid = "1"
        conn3 = New SqlConnection(dsn) : conn3.Open()
        __global__externalSyncConfig = New ExternalSyncConfig With {.Id = 7, .ResourceType = 65, .Company = company,
            .Parameter1 = root & "in/", .Parameter2 = root & "shared/", .Parameter6 = root & "archive/"}
        MelroroSupplierinvoice.syncHandlerSupplierinvoice()
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand($"select int_filesize from contract where int_company = {company}", connection)
            connection.Open()
            ' 6 is the PDF's own length, not the five bytes of the text file.
            Assert.Equal(6, CInt(cmd.ExecuteScalar()))
        End Using
    End Sub

    ''' <summary>Type 25 stores each PDF of its pdf folder with the OCR text of its own file in the txt folder.</summary>
    <Fact>
    Public Sub Type25_StoresEachPdfWithItsOwnTextWhereOneNameExtendsAnother()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim root = Path.Combine(Path.GetTempPath(), "si" & company) & "/"
        Directory.CreateDirectory(root & "pdf") : Directory.CreateDirectory(root & "txt")
        ' ab.pdf begins with a.pdf's base name "a", so pairing texts by name prefix would hand one
        ' text to both PDFs; each PDF must get the text of its own name.
        File.WriteAllText(root & "pdf/a.pdf", "%PDF a") : File.WriteAllText(root & "pdf/ab.pdf", "%PDF ab")
        File.WriteAllText(root & "txt/a.txt", "Faktura A") : File.WriteAllText(root & "txt/ab.txt", "Faktura AB")
        conn2 = New SqlConnection(dsn) : conn2.Open()
        conn3 = New SqlConnection(dsn) : conn3.Open()
        ' Type 25 is set up with only Parameter1, the root that holds the pdf and txt subfolders;
        ' conn2 is opened here as well as conn3.
        __global__externalSyncConfig = New ExternalSyncConfig With {.Id = 7, .ResourceType = 25, .Company = company, .Parameter1 = root}
        MelroroSupplierinvoice.syncHandlerSupplierinvoice()
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand($"select str_filename, str_ocrdata from supplierinvoice where int_company = {company} order by str_filename", connection)
            connection.Open()
            Dim rows As New List(Of String), reader = cmd.ExecuteReader()
            While reader.Read() : rows.Add(reader(0) & "=" & reader(1)) : End While
            ' Rows are ordered by file name, so a.pdf comes before ab.pdf.
            Assert.Equal({"a.pdf=Faktura A", "ab.pdf=Faktura AB"}, rows)
        End Using
    End Sub

    ''' <summary>A type 147 data file (fields 6-8: net, VAT, total) names its PDF last; the invoice keeps the total.</summary>
    <Fact>
    Public Sub Type147_StoresTheInvoiceTotalIncludingVat()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        Dim root = Path.Combine(Path.GetTempPath(), "si" & company) & "/"
        Directory.CreateDirectory(root)
        File.WriteAllText(root & "f.pdf", "%PDF f")
        ' Fields are counted from 0. Fields 6-8 are 100, 25 and 125 (100 + 25 = 125), and field 10
        ' is 1234567. The 19 extra semicolons put the PDF name in field 29, the last of 30 fields.
        File.WriteAllText(root & "f.txt", "S1;R1;20240105;125;20240205;;100;25;125;;1234567" & New String(";"c, 19) & "f.pdf")
        conn3 = New SqlConnection(dsn) : conn3.Open()
        ' Parameter2 equals the data file's first field, S1.
        __global__externalSyncConfig = New ExternalSyncConfig With {.Id = 7, .ResourceType = 147, .Company = company, .Parameter1 = root, .Parameter2 = "S1"}
        MelroroSupplierinvoice.syncHandlerSupplierinvoice()
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand($"select dec_total from supplierinvoice where int_company = {company}", connection)
            connection.Open()
            ' The stored total must be 125, net plus VAT, not the net 100.
            Assert.Equal(125D, CDec(cmd.ExecuteScalar()))
        End Using
    End Sub

    ''' <summary>The read of a stored invoice, for a supplier whose model is stored but whose training texts weren't
    ''' loaded in this run.</summary>
    <Fact>
    Public Sub ParseDetails_ReadsAnInvoiceOfASupplierWithAStoredModelWithoutError()
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        Dim company = New Random().Next(100000, Integer.MaxValue)
        ' One batch inserts an active supplier numbered S plus the company, a model row for that
        ' number, and an invoice with status 0 whose OCR text names the supplier.
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("insert into imported_supplier (int_company, str_number, str_name, int_inactive) values (@c, @n, 'El AB', 0); " &
                "insert into supplierinvoice_model (str_supplier_id) values (@n); insert into supplierinvoice (int_company, int_status, str_ocrdata) values (@c, 0, 'Faktura El AB')", connection)
            connection.Open()
            cmd.Parameters.AddWithValue("@c", company)
            cmd.Parameters.AddWithValue("@n", $"S{company}")
            cmd.ExecuteNonQuery()
        End Using
        Dim logFile = Path.Combine(Path.GetTempPath(), $"parse{company}.log")
        ' The global logger writes to a file of its own, so this run's log can be searched
        ' afterwards.
        Log.Logger = New LoggerConfiguration().WriteTo.File(logFile).CreateLogger()
        conn2 = New SqlConnection(dsn) : conn2.Open()
        MelroroSupplierinvoice.parseDetails(New SqlConnection(dsn), company, False, False)
        ' CloseAndFlush writes out and releases the log file before it is read back.
        Log.CloseAndFlush()
        ' The log must show the invoice being processed and contain no error entry.
        Assert.Contains("Processar faktura", File.ReadAllText(logFile))
        Assert.DoesNotContain("Supplier Invoice FEL", File.ReadAllText(logFile))
    End Sub
End Class
