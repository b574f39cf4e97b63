Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Extensions.DependencyInjection
Imports Xunit
Imports ZalsaLio.Container
Imports ZalsaLio.Core.Services.ExternalSyncConfig
Imports ZalsaLio.Core.SharedKernel.ExternalSync
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.Core.Types.Encryption
Imports ZalsaLio.InvokeSync

''' <summary>The program's FTP and POP3 jobs against the test command's stand-ins: user melroro on
''' MELRORO_TEST_FILE_HOST, its FTP folder under MELRORO_TEST_FILES, its maildrop under MELRORO_TEST_MAIL.</summary>
Public Class FileServerJobTests
    Private Shared ReadOnly Host As String = Environment.GetEnvironmentVariable("MELRORO_TEST_FILE_HOST")
    Private Shared ReadOnly Remote As String = Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_FILES"), "melroro")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own company number in
    ''' [100000, Integer.MaxValue). Its database rows and the server file names built from it stay
    ''' apart from other tests' data.
    ''' </summary>
    Private ReadOnly Company As Integer = New Random().Next(100000, Integer.MaxValue)
    ''' <summary>
    ''' A fresh temporary folder for each test instance, so local files one test leaves behind are
    ''' never seen by another.
    ''' </summary>
    Private ReadOnly Local As String = Path.Combine(Path.GetTempPath(), "torranor-" & Guid.NewGuid().ToString())

    ''' <summary>
    ''' Runs before every test. It sets the shared dsn that Run reads, then opens three program
    ''' connections on that database.
    ''' </summary>
    Public Sub New()
        ' Run is Shared but reads dsn. It can only be called once a constructor has set dsn from
        ' MELRORO_TEST_SQL.
        dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        conn2 = New SqlConnection(dsn) : conn2.Open()
        conn3 = New SqlConnection(dsn) : conn3.Open()
        conn4 = New SqlConnection(dsn) : conn4.Open()
        ' CreateDirectory does nothing when the folder exists, so repeated construction across
        ' tests is harmless.
        For Each folder In {Local, TEMP_FOLDER, Remote}
            Directory.CreateDirectory(folder)
        Next
    End Sub

    ''' <summary>
    ''' Opens a new connection for each call and returns the first column of the first row. The
    ''' result is Nothing when no row comes back, and DBNull when the value is NULL. The Using block
    ''' disposes the connection even though Return leaves from inside it.
    ''' </summary>
    Private Shared Function Run(sql As String) As Object
        Using connection As New SqlConnection(dsn)
            connection.Open()
            Return New SqlCommand(sql, connection).ExecuteScalar()
        End Using
    End Function

    ' Stores the config as a row of the test's company and makes it the program's current config.
    Private Function Use(config As ExternalSyncConfig) As ExternalSyncConfig
        ' The insert below reads the Company field directly. The Company and Status set here only
        ' go onto the in-memory config the program will read.
        config.Company = Company
        config.Status = 1
        ' The insert returns no result set, so ExecuteScalar yields the select's scope_identity(),
        ' a Decimal that CInt turns into the new row's id.
        config.Id = CInt(Run($"insert into external_sync_config (int_company, int_resourcetype) values ({Company}, {config.ResourceType}); select scope_identity()"))
        ' Assigning the program's current config is what the job handlers invoked next pick up, so
        ' Use must run before each handler call.
        externalSyncConfig = config
        Return config
    End Function

    <Fact>
    Public Sub Pyramid_ImportsTheAccountFileOfWorkAndMovesItToProc()
        Dim work = Path.Combine(Remote, "pyr", "work"), name = $"impaccountrekyl_{Company}.txt"
        Directory.CreateDirectory(work) : Directory.CreateDirectory(Path.Combine(Remote, "pyr", "proc"))
        ' Three rows; the third has 0 in its last field. The test expects only the two rows with 1
        ' to be imported.
        File.WriteAllText(Path.Combine(work, name), "3010|Sales|1" & vbCrLf & "4010|Purchases|1" & vbCrLf & "9999|Dropped|0" & vbCrLf)
        Use(New ExternalSyncConfig With {.ResourceType = 21, .Parameter1 = Host, .Parameter2 = "melroro", .Parameter3 = "melroro", .Parameter6 = "pyr"})
        ' Reads its host, user, password and folder from the config Use just set.
        RekylPyramid.syncHandlerPyramid()
        Assert.Equal(2, CInt(Run($"select count(*) from imported_account where int_company = {Company}")))
        Assert.Equal("Purchases", Run($"select str_text from imported_account where int_company = {Company} and str_number = '4010'"))
        ' The file counts as handled only when it has moved from work to proc: present in proc,
        ' gone from work.
        Assert.True(File.Exists(Path.Combine(Remote, "pyr", "proc", name)))
        Assert.False(File.Exists(Path.Combine(work, name)))
    End Sub

    <Fact>
    Public Sub Symbrio_ImportsTheInvoiceOfAKnownSupplierAndDeletesItOnTheServer_AnUnknownSuppliersStays()
        ' The where-not-exists guard keeps this statement idempotent, so repeated runs on one
        ' database add the property only once.
        Run("insert into object_property (str_name) select 'article_supplier' where not exists (select id from object_property where str_name = 'article_supplier')")
        Run($"insert into object_value (int_property, int_no, str_name, str_parameter) values ((select id from object_property where str_name = 'article_supplier'), 7, 'Elgross', 'symbrioSupplierIdentification={Company}')")
        Dim xml = Path.Combine(Remote, "Outgoing", "Invoices_XML"), pdf = Path.Combine(Remote, "Outgoing", "Invoices_PDF")
        Directory.CreateDirectory(xml) : Directory.CreateDirectory(pdf)
        ' Two invoices, one from the known supplier and one whose identification has an X in front
        ' and matches no object_value row.
        For Each supplier In {CStr(Company), "X" & Company}
            File.WriteAllText(Path.Combine(xml, supplier & ".xml"), "<SymbrioExtInvoice xmlns=""http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151""><InvoiceHead>" &
                $"<InvoiceDate>2026-12-01</InvoiceDate><PurchaserCompanyCode>C100</PurchaserCompanyCode><SupplierIdentification>{supplier}</SupplierIdentification>" &
                "<WorkOrderNo>AO</WorkOrderNo><InvoiceLine><ArticleNo>A1</ArticleNo><ArticleName>Cable</ArticleName><Quantity>3</Quantity><NetPrice>5</NetPrice></InvoiceLine>" &
                "</InvoiceHead></SymbrioExtInvoice>")
            ' Each invoice XML gets a PDF with the same base name in the sibling folder.
            File.WriteAllText(Path.Combine(pdf, supplier & ".pdf"), "%PDF")
        Next
        Use(New ExternalSyncConfig With {.ResourceType = 168, .Parameter1 = "ftp://" & Host, .Parameter2 = "melroro", .Parameter3 = "melroro", .Parameter4 = "c1"})
        SymbrioIntegration.SyncHandlerSymbrio()
        Dim note = Run($"select id from edinote where int_company = {Company} and int_supplier = 7")
        Assert.Equal("Cable", Run($"select str_name from edinote_line where int_edinote = {note}"))
        Assert.False(File.Exists(Path.Combine(xml, Company & ".xml")))
        Assert.True(File.Exists(Path.Combine(xml, "X" & Company & ".xml")))
    End Sub

    <Fact>
    Public Sub RekylFtp_ExportsTheMatchingFilesAndImportsThemBackMovingThemOnTheServer()
        ' A per-company remote folder with a done subfolder; the type 173 run below moves files
        ' there.
        Dim folder = "ftp" & Company
        Directory.CreateDirectory(Path.Combine(Remote, folder, "done"))
        ' Only a.csv matches the *.csv mask in Parameter6, so b.txt is the control file that must
        ' stay put.
        File.WriteAllText(Path.Combine(Local, "a.csv"), "A;1") : File.WriteAllText(Path.Combine(Local, "b.txt"), "B")
        RekylFtp.syncHandlerFtp(Use(New ExternalSyncConfig With {.ResourceType = 174, .Parameter1 = Local, .Parameter2 = folder, .Parameter3 = "ftp://" & Host, .Parameter4 = "melroro", .Parameter5 = "melroro", .Parameter6 = "*.csv"}))
        Assert.Equal("A;1", File.ReadAllText(Path.Combine(Remote, folder, "a.csv")))
        ' GetFiles returns full paths. Equality with the single b.txt path proves a.csv was
        ' removed locally after the upload and nothing else was touched.
        Assert.Equal({Path.Combine(Local, "b.txt")}, Directory.GetFiles(Local))
        RekylFtp.syncHandlerFtp(Use(New ExternalSyncConfig With {.ResourceType = 173, .Parameter1 = folder, .Parameter2 = Path.Combine(Local, "in"), .Parameter3 = "ftp://" & Host,
                                                                 .Parameter4 = "melroro", .Parameter5 = "melroro", .Parameter6 = "*.csv", .Parameter9 = "1", .Parameter10 = folder & "/done"}))
        Assert.Equal("A;1", File.ReadAllText(Path.Combine(Local, "in", "a.csv")))
        Assert.True(File.Exists(Path.Combine(Remote, folder, "done", "a.csv")))
    End Sub

    <Fact>
    Public Sub SupplierInvoice61_UploadsThePdfsOfItsFolderThenReturns()
        Dim folder = "si" & Company
        Directory.CreateDirectory(Path.Combine(Remote, folder))
        ' Two PDFs and one text file; only the PDFs are expected to leave the folder.
        File.WriteAllText(Path.Combine(Local, "a.pdf"), "%PDF a") : File.WriteAllText(Path.Combine(Local, "b.pdf"), "%PDF b") : File.WriteAllText(Path.Combine(Local, "c.txt"), "c")
        Use(New ExternalSyncConfig With {.ResourceType = 61, .Parameter1 = Local, .Parameter2 = $"ftp://{Host}/{folder}", .Parameter3 = "melroro", .Parameter4 = "melroro"})
        MelroroSupplierinvoice.syncHandlerSupplierinvoice()
        Assert.Equal("%PDF b", File.ReadAllText(Path.Combine(Remote, folder, "b.pdf")))
        ' Both PDFs are gone locally and c.txt remains, so the job uploaded every .pdf and skipped
        ' other extensions.
        Assert.Equal({Path.Combine(Local, "c.txt")}, Directory.GetFiles(Local))
    End Sub

    ''' <summary>Type 13 runs inline in the sync loop, so the loop runs (on the program's services) until the rows are in.</summary>
    <Fact>
    Public Sub SyncLoop_Type13_MakesAMatterOfEachCaseInTheAttachmentsOfMailsToItsAddress_OtherMailsStay()
        Dim drop = Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_MAIL"), "melroro")
        Directory.CreateDirectory(drop)
        ' Two cases, with ids T1 and T2 suffixed by Company, joined into one string. Both go into
        ' the same attachment, so one mail must yield two matters.
        Dim cases = String.Concat({"T1", "T2"}.Select(Function(id) $"<telepasscase><huvud><telepasscaseid>{id}{Company}</telepasscaseid><skapad>2026-12-01 08:00</skapad></huvud>" &
            $"<rader><rad><ledtext>Adress</ledtext><data>Street {id}</data></rad><rad><ledtext>Utlagt till</ledtext><data>123 Team</data></rad></rader></telepasscase>"))
        For Each address In {"rapid" & Company & "@example.com", "other@example.com"}
            Dim mail As New MimeKit.MimeMessage()
            mail.From.Add(New MimeKit.MailboxAddress("", "cases@example.com")) : mail.To.Add(New MimeKit.MailboxAddress("", address))
            Dim body As New MimeKit.BodyBuilder With {.TextBody = "cases"}
            body.Attachments.Add("cases.xml", Encoding.UTF8.GetBytes($"<cases>{cases}</cases>"))
            mail.Body = body.ToMessageBody()
            ' The file name carries Company and the address. The wait loop below watches this name
            ' to tell when the addressed mail was taken.
            mail.WriteTo(Path.Combine(drop, $"{Company}-{address}.eml"))
        Next
        ' Set to the same value as the int_group column of the row inserted next.
        int_group = Company
        Run($"insert into external_sync_config (int_company, int_group, int_resourcetype, int_status, int_interval, time_startafter, time_startbefore, str_parameter1, str_parameter2, str_parameter3, str_parameter4) " &
            $"values ({Company}, {Company}, 13, 1, 3600, '', '', '{Host}', 'melroro', 'melroro', 'rapid{Company}@example.com')")
        ' Written before Startup.Create, which follows. The content is the encrypted connection
        ' string and "1" on separate lines.
        File.WriteAllText(PROGRAM_FOLDER & "melroro.ini", New IniFileEncryption().Encrypt(dsn & Environment.NewLine & "1"), Encoding.Default)
        Dim services = Startup.Create("test").Services, configs = services.GetService(Of IExternalSyncConfigService)()
        ' Type 13 is no remote sync, so the invoker never needs its API client.
        Dim loop13 As New Thread(Sub() syncHandler(services.GetService(Of IExternalSyncStrategy)(), configs, New HttpInvokeSync(Nothing, Nothing, configs))) With {.IsBackground = True}
        ' A background thread, so the endless sync loop cannot keep the test process alive if
        ' Abort fails to stop it.
        loop13.Start()
        Dim until = Now.AddSeconds(60)
        ' Polls every 200 ms until the addressed mail file disappears or 60 seconds pass. And
        ' evaluates both sides, which is harmless here.
        While Now < until And File.Exists(Path.Combine(drop, $"{Company}-rapid{Company}@example.com.eml"))
            Thread.Sleep(200)
        End While
        loop13.Abort()
        ' One matter for each case in the attachment: T1 and T2 give 2.
        Assert.Equal(2, CInt(Run($"select count(*) from matter where int_company = {Company}")))
        Assert.Equal("Street T2", Run($"select str_workingsite from matter where str_reference = 'T2{Company}'"))
        ' The mail to the other address was not consumed.
        Assert.True(File.Exists(Path.Combine(drop, $"{Company}-other@example.com.eml")))
    End Sub

    ''' <summary>A config set to resync (int_status 2) runs in the loop once and is active again.</summary>
    <Fact>
    Public Sub SyncLoop_AResyncRunsOnceAndLeavesTheConfigActive()
        Run($"insert into imported_customer (int_company, str_no, str_assigner) values ({Company}, 'K1', 'Ett AB'), ({Company}, 'K2', 'Två AB')")
        int_group = Company
        ' int_status 2 marks the row for resync. The loop is expected to run it and set the status
        ' back.
        Dim id = CInt(Run($"insert into external_sync_config (int_company, int_group, int_resourcetype, int_status, int_interval, time_startafter, time_startbefore) values ({Company}, {Company}, 190, 2, 3600, '', ''); select scope_identity()"))
        File.WriteAllText(PROGRAM_FOLDER & "melroro.ini", New IniFileEncryption().Encrypt(dsn & Environment.NewLine & "1"), Encoding.Default)
        Dim services = Startup.Create("test").Services, configs = services.GetService(Of IExternalSyncConfigService)()
        Dim loop190 As New Thread(Sub() syncHandler(services.GetService(Of IExternalSyncStrategy)(), configs, New HttpInvokeSync(Nothing, Nothing, configs))) With {.IsBackground = True}
        loop190.Start()
        Dim until = Now.AddSeconds(30)
        ' If the row vanished, Run returns Nothing and CInt gives 0, which also ends the wait.
        While Now < until And CInt(Run($"select int_status from external_sync_config where id = {id}")) = 2
            Thread.Sleep(200)
        End While
        loop190.Abort()
        ' The row only matches once time_lastresync is set. Otherwise Run returns Nothing, CInt
        ' gives 0, and the assertion fails.
        Assert.Equal(1, CInt(Run($"select int_status from external_sync_config where id = {id} and time_lastresync is not null")))
        Assert.Equal(2, CInt(Run($"select count(*) from crm where int_company = {Company}")))
    End Sub

    ''' <summary>A job's database error (the other installation's server refuses the connection) is kept on its config.</summary>
    <Fact>
    Public Sub SyncLoop_ADatabaseErrorOfAJobIsRecordedOnItsConfig()
        int_group = Company
        ' Parameter1 is a connection string to port 1 on the local host with a 2-second timeout.
        ' The job's connection is refused quickly instead of hanging.
        Dim id = CInt(Run($"insert into external_sync_config (int_company, int_group, int_resourcetype, int_status, int_interval, time_startafter, time_startbefore, str_parameter1) " &
                          $"values ({Company}, {Company}, 289, 1, 3600, '', '', 'Data Source=127.0.0.1,1;Connect Timeout=2'); select scope_identity()"))
        File.WriteAllText(PROGRAM_FOLDER & "melroro.ini", New IniFileEncryption().Encrypt(dsn & Environment.NewLine & "1"), Encoding.Default)
        Dim services = Startup.Create("test").Services, configs = services.GetService(Of IExternalSyncConfigService)()
        Dim loop289 As New Thread(Sub() syncHandler(services.GetService(Of IExternalSyncStrategy)(), configs, New HttpInvokeSync(Nothing, Nothing, configs))) With {.IsBackground = True}
        loop289.Start()
        Dim until = Now.AddSeconds(30)
        ' Waits until the loop stamps time_lastruncompleted, which shows the job ran through its
        ' error handling.
        While Now < until And IsDBNull(Run($"select time_lastruncompleted from external_sync_config where id = {id}"))
            Thread.Sleep(200)
        End While
        loop289.Abort()
        ' isnull maps a missing error to an empty string, so any stored error text passes.
        Assert.NotEqual("", Run($"select isnull(str_syncerror, '') from external_sync_config where id = {id}"))
    End Sub

    ''' <summary>A document that a resync's walk published is retracted, once the history deletes it, under the name it was published with.</summary>
    <Fact>
    Public Sub Ocabskador_ADocumentPublishedByAResyncIsRetractedUnderItsPublishedName()
        Dim project = "P" & Company
        Run($"insert into project (int_company, str_project, int_status) values ({Company}, '{project}', 1)")
        Directory.CreateDirectory(Path.Combine(Local, "project", project)) : Directory.CreateDirectory(Path.Combine(Local, "workorder"))
        File.WriteAllText(Path.Combine(Local, "project", project, "Report.pdf"), "%PDF")
        ' The program's file root. The history paths below are relative to it and use backslashes.
        filemanagerbasepath = Local & "/"
        Run($"insert into filemanager_history (str_filepath, str_project, int_deleted) values ('project\{project}\Report.pdf', '{project}', 0)")
        ' Parameter5 S shows up in the remote file names dormelor_dok_S_ matched later.
        Dim config = Use(New ExternalSyncConfig With {.ResourceType = 11, .Parameter1 = Host, .Parameter2 = "melroro", .Parameter3 = "melroro", .Parameter5 = "S"})
        ' Status 2 makes this run a resync that walks the project folder and publishes Report.pdf.
        MelroroSyncHandler.int_status = 2
        MelroroOcabskador.syncHandlerOcabskador()
        ' A later history row marks the same file deleted, for the normal run to pick up.
        Run($"insert into filemanager_history (str_filepath, str_project, int_deleted) values ('project\{project}\Report.pdf', '{project}', 1)")
        MelroroSyncHandler.int_status = 1
        ' Reloads the sync key the first run stored on the row, so the second run continues from
        ' there.
        config.SyncKey = Run($"select str_synckey from external_sync_config where id = {config.Id}")
        MelroroOcabskador.syncHandlerOcabskador()
        ' Single fails unless exactly one exported XML for the project has a status starting with
        ' B.
        Dim retraction = Directory.GetFiles(Remote, $"dormelor_dok_S_{project}_*.xml").Select(Function(f) File.ReadAllText(f)).Single(Function(x) x.Contains("<Status>B"))
        Dim name = Text.RegularExpressions.Regex.Match(retraction, "<Filnamn>(.*)</Filnamn>").Groups(1).Value
        ' The name in the retraction must be that of the PDF actually published on the server, not
        ' some other name.
        Assert.Equal("%PDF", File.ReadAllText(Path.Combine(Remote, name)))
    End Sub

    ''' <summary>A resync whose walk fails (no workorder folder) leaves the program's connection free, so the next run exports.</summary>
    <Fact>
    Public Sub Ocabskador_AResyncWithoutAWorkorderFolderFailsAndTheNextRunStillExports()
        Dim project = "P" & Company
        Run($"insert into project (int_company, str_project, int_status) values ({Company}, '{project}', 1)")
        Directory.CreateDirectory(Path.Combine(Local, "project", project))
        File.WriteAllText(Path.Combine(Local, "project", project, "Report.pdf"), "%PDF")
        filemanagerbasepath = Local & "/"
        Run($"insert into filemanager_history (str_filepath, str_project, int_deleted) values ('project\{project}\Report.pdf', '{project}', 0)")
        ' SyncKey 0 and no workorder folder under Local. The resync walk then throws
        ' DirectoryNotFoundException.
        Use(New ExternalSyncConfig With {.ResourceType = 11, .Parameter1 = Host, .Parameter2 = "melroro", .Parameter3 = "melroro", .Parameter5 = "S", .SyncKey = "0"})
        MelroroSyncHandler.int_status = 2
        Assert.Throws(Of DirectoryNotFoundException)(Sub() MelroroOcabskador.syncHandlerOcabskador())
        MelroroSyncHandler.int_status = 1
        ' The normal run after the failed resync must still reach the server and export the
        ' project's PDF.
        MelroroOcabskador.syncHandlerOcabskador()
        Assert.NotEmpty(Directory.GetFiles(Remote, $"dormelor_dok_S_{project}_*.pdf"))
    End Sub

    <Fact>
    Public Sub Pyramid_AFolderInWorkStaysThereAndTheFilesBesideItAreImported()
        Dim folder = "pyr" & Company, work = Path.Combine(Remote, folder, "work")
        ' A subfolder inside work next to an importable file.
        Directory.CreateDirectory(Path.Combine(work, "archive")) : Directory.CreateDirectory(Path.Combine(Remote, folder, "proc"))
        File.WriteAllText(Path.Combine(work, $"impaccountrekyl_{Company}.txt"), "3010|Sales|1" & vbCrLf)
        Use(New ExternalSyncConfig With {.ResourceType = 21, .Parameter1 = Host, .Parameter2 = "melroro", .Parameter3 = "melroro", .Parameter6 = folder})
        RekylPyramid.syncHandlerPyramid()
        Assert.Equal("Sales", Run($"select str_text from imported_account where int_company = {Company} and str_number = '3010'"))
        ' The import must skip folders: archive is neither moved nor removed.
        Assert.True(Directory.Exists(Path.Combine(work, "archive")))
    End Sub

    ''' <summary>A supplier file ending in a blank line fails, and the next import still has the shared connection.</summary>
    <Fact>
    Public Sub Pyramid_ASupplierFileWithABlankLineFailsAndTheNextImportRuns()
        Dim folder = "pyr" & Company, work = Path.Combine(Remote, folder, "work"), supplier = $"impsupplier_{Company}.txt"
        Directory.CreateDirectory(work) : Directory.CreateDirectory(Path.Combine(Remote, folder, "proc"))
        ' The trailing empty line is what makes the type 20 import throw IndexOutOfRangeException.
        File.WriteAllText(Path.Combine(work, supplier), "S1|Supplier One|x|08-1|x|08-2|123-4|567-8" & vbCrLf & vbCrLf)
        File.WriteAllText(Path.Combine(work, $"impaccountrekyl_{Company}.txt"), "3010|Sales|1" & vbCrLf)
        Use(New ExternalSyncConfig With {.ResourceType = 20, .Parameter1 = Host, .Parameter2 = "melroro", .Parameter3 = "melroro", .Parameter6 = folder})
        Assert.Throws(Of IndexOutOfRangeException)(Sub() RekylPyramid.syncHandlerPyramid())
        ' Removes the copy the failed run left in DOWNLOAD_FOLDER, so the following import does
        ' not meet it again.
        File.Delete(DOWNLOAD_FOLDER & "pyramid\" & supplier)
        Use(New ExternalSyncConfig With {.ResourceType = 21, .Parameter1 = Host, .Parameter2 = "melroro", .Parameter3 = "melroro", .Parameter6 = folder})
        ' Same folder, type 21: the account file still imports after the failure.
        RekylPyramid.syncHandlerPyramid()
        Assert.Equal("Sales", Run($"select str_text from imported_account where int_company = {Company} and str_number = '3010'"))
    End Sub

    ''' <summary>folder_in has no work/ folder, so the rename after the upload fails.</summary>
    <Fact>
    Public Sub Pyramid_AnUploadWhoseRenameFailsReturnsAndKeepsTheFile()
        Dim folder = "pyrin" & Company, name = $"impinvoicepyr_{Company}.txt"
        ' The remote folder has build but no work, so the upload can succeed while the rename
        ' after it fails.
        Directory.CreateDirectory(Path.Combine(Remote, folder, "build")) : Directory.CreateDirectory(UPLOAD_FOLDER & "pyramid\processed\")
        File.WriteAllText(UPLOAD_FOLDER & "pyramid\" & name, "01")
        ' Runs on its own thread because a hanging upload would block the test forever.
        Dim upload As New Thread(Sub() RekylPyramid.PyramidFTPUpload(0, Host, "melroro", "melroro", folder)) With {.IsBackground = True}
        upload.Start()
        ' Join returns False if the upload has not returned within 20 seconds.
        Dim returned = upload.Join(20000)
        upload.Abort()
        Assert.True(File.Exists(UPLOAD_FOLDER & "pyramid\" & name))
        ' Removed before asserting returned, so a timed-out upload leaves no file behind for later
        ' tests.
        File.Delete(UPLOAD_FOLDER & "pyramid\" & name)
        Assert.True(returned)
    End Sub

    ''' <summary>Symbrio 167 reads the tab-separated article files of Outgoing/Articles (60 fields a line) and leaves them on the server.</summary>
    <Fact>
    Public Sub Symbrio_ImportsAnArticleOnceAsGiven_AlsoWithAQuoteInItsNumberAndName()
        ' A line of 60 empty tab-separated fields. Only the positions the import reads are filled
        ' in below.
        Dim fields = Enumerable.Repeat("", 60).ToArray()
        ' The article number and name each carry a single quote, and field 20 names the unit
        ' registered just below.
        fields(1) = "S" & Company : fields(3) = "A'" & Company : fields(6) = "Pipe 1/2'" : fields(8) = "5" : fields(10) = "4" : fields(20) = "u" & Company
        ' The unit stands numbered beforehand: the job numbers a new unit max(int_no) + 1, NULL on a database without units.
        Run($"insert into object_value (int_property, int_no, str_name) select id, (select isnull(max(int_no), 0) + 1 from object_value where int_property = object_property.id), 'u{Company}' from object_property where str_name = 'article_unit'")
        Directory.CreateDirectory(Path.Combine(Remote, "Outgoing", "Articles"))
        ' One article line, tab-joined, ending with CRLF.
        File.WriteAllText(Path.Combine(Remote, "Outgoing", "Articles", Company & ".txt"), String.Join(vbTab, fields) & vbCrLf)
        Use(New ExternalSyncConfig With {.ResourceType = 167, .Parameter1 = "ftp://" & Host, .Parameter2 = "melroro", .Parameter3 = "melroro"})
        SymbrioIntegration.SyncHandlerSymbrio()
        ' A second run over the same file, which stays on the server, must not add a second
        ' article.
        SymbrioIntegration.SyncHandlerSymbrio()
        ' The quote is doubled in the SQL literal to match the stored number A'Company.
        Assert.Equal("Pipe 1/2'", Run($"select str_name from article where str_no = 'A''{Company}'"))
        ' The count of 1 shows the repeated run neither duplicated the article nor stored its
        ' number in another form.
        Assert.Equal(1, CInt(Run($"select count(*) from article where str_no like 'A%{Company}'")))
    End Sub
End Class
