Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports AdkNetWrapper
Imports ZalsaLio.Core.Infrastructure.ExternalSync
Imports ZalsaLio.Core.Services.ExternalSyncConfig
Imports ZalsaLio.Core.SharedKernel.Configuration
Imports ZalsaLio.Core.SharedKernel.ExternalSync
Imports ZalsaLio.Core.SharedKernel.Exceptions
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync
Imports ZalsaLio.Infrastructure.ExternalSync
Imports ZalsaLio.InvokeSync
Imports Serilog
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

''' <summary>
''' Runs the background polling loop that repeatedly reads the due external sync configurations for
''' the current group and tries to hand each one to an HTTP invoker. When that fails, the config is
''' run locally, either through a strategy-created sync object or through a fixed sequence of
''' integration handlers and two built-in imports: POP3 mail attachments into matter rows, and
''' imported customers into crm rows. Status changes go through the config service in a set order:
''' optional resync status, SyncStarted, the handler work, an optional error, SyncCompleted and, for
''' resyncs, ResyncCompleted. Three shared SQL connections are recreated on each restart and
''' reopened at the start of every pass. The shared int_status carries the resync marker from the
''' status step to the completion step, while a cached lookup and small repository wrappers serve
''' other callers.
''' </summary>
Module MelroroSyncHandler

    ''' <summary>
    ''' When set, every repository created by CreateExternalSyncConfigRepository is this instance
    ''' instead of a new one, so the wrappers at the end of the module can be pointed at a
    ''' substitute repository.
    ''' </summary>
    Public Property ExternalSyncConfigRepositoryOverride As IExternalSyncConfigRepository = Nothing

    ''' <summary>
    ''' A new ExternalSyncConfigRepository is built from the given options on each call unless the
    ''' override is set, so each wrapper call gets its own repository.
    ''' </summary>
    Private Function CreateExternalSyncConfigRepository(options As ISystemOptions)
        If ExternalSyncConfigRepositoryOverride Is Nothing Then
            Return New ExternalSyncConfigRepository(options)
        End If

        Return ExternalSyncConfigRepositoryOverride
    End Function

    ''' <summary>
    ''' Filled by AdkGetErrorText after the main loop exits and read for its lRc code to decide
    ''' whether to wait before restarting.
    ''' </summary>
    Public adkError As AdkNetWrapper.Api.ADKERROR
    ''' <summary>
    ''' Shared across the whole module and overwritten for every config: it holds the config's
    ''' status, and is set to 2 when an auto-resync status is applied so that ResyncCompleted is
    ''' called later.
    ''' </summary>
    Public int_status = 0
    ''' <summary>
    ''' Distinct company ids that currently have pending external_sync rows; rebuilt by
    ''' externalSyncToProcessExists at most once every two seconds.
    ''' </summary>
    Private externalSyncToProcessCompanies As List(Of Integer)
    ''' <summary>
    ''' Starts as Nothing, which is Date.MinValue, so the first call always sees a huge age and
    ''' loads the list.
    ''' </summary>
    Private externalSyncToProcessCacheTimestamp As Date = Nothing

    ''' <summary>
    ''' Answers from the cached company list, reloading it first if it is at least two seconds old,
    ''' so frequent calls cost at most one query per two seconds; it runs on the shared conn2, query
    ''' and rs2, which must already be open and free.
    ''' </summary>
    Public Function externalSyncToProcessExists(int_company As Integer) As Boolean
#Region " Ladda externalsync i minnet "
        ' Age check in whole seconds between the last load and now; a call one second after a load
        ' reuses the list, while a call two or more seconds later queries again.
        If DateDiff(DateInterval.Second, externalSyncToProcessCacheTimestamp, Now) >= 2 Then
            externalSyncToProcessCompanies = New List(Of Integer)

            ' A row counts as pending only if it is not completed and its retry delay has passed:
            ' attempts 0 is always due, attempts 1 after 600 s (10 minutes), 2 after 7200 s (2
            ' hours), and 3 after 72000 s (20 hours). For example, attempts 1 executed 700 s ago
            ' is due and 500 s ago is not. Attempts 4 or more never match. Once attempted, a row
            ' with int_noretry set is excluded.
            Dim sqlString As String = "select distinct int_company " &
                                            "from external_sync with (nolock) " &
                                            "where " &
                                                "time_completed is null and " &
                                                "( " &
                                                    "(isnull(int_attempts, 0) = 0) or " &
                                                    "(isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) or " &
                                                    "(isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) or " &
                                                    "(isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000) " &
                                                ") " &
                                                "and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0)"
            query = New SqlClient.SqlCommand(sqlString, conn2)
            rs2 = query.ExecuteReader()

            While rs2.Read
                ' Each distinct company id is parsed from the column and appended; if no rows
                ' match, the list stays empty and every lookup returns False.
                externalSyncToProcessCompanies.Add(Integer.Parse(rs2("int_company")))
            End While

            ' The shared reader must be closed before conn2 can run another command.
            rs2.Close()

            ' Stamped after the load, so a query failure leaves the old timestamp and a fresh
            ' list, and the next call retries the load.
            externalSyncToProcessCacheTimestamp = DateTime.Now
        End If
#End Region

        ' Linear search of the cached list; True when the company appears in it.
        Return externalSyncToProcessCompanies.IndexOf(int_company) > -1
    End Function

    ''' <summary>
    ''' Endless service loop that runs until a thread abort or a CriticalApplicationException; any
    ''' other failure is logged and leads to a retry, either within the loop or after recreating the
    ''' connections.
    ''' </summary>
    Public Sub syncHandler(externalSyncStrategy As IExternalSyncStrategy, externalSyncConfigRepository As IExternalSyncConfigService, httpInvokeSync As HttpInvokeSync)
        ' Declared above the restart label, so the per-config last-fire times survive GoTo
        ' restarts for the whole life of this call.
        Dim lastImportRapidImportTime As New Dictionary(Of Integer, DateTime)
        Dim externalSyncConfig As ExternalSyncConfig
        Dim resyncedExternalSyncConfig As ExternalSyncConfig

' Target of the restart after an unexpected failure: the three shared connections are disposed and
' rebuilt from dsn.
LabelStartAgain:
        Try
            Log.Information("syncHandler started")
            If conn2 IsNot Nothing Then conn2.Dispose()
            If conn3 IsNot Nothing Then conn3.Dispose()
            If conn4 IsNot Nothing Then conn4.Dispose()
            conn2 = New SqlClient.SqlConnection(dsn)
            conn3 = New SqlClient.SqlConnection(dsn)
            conn4 = New SqlClient.SqlConnection(dsn)

            ' Outer loop: each time the inner pass loop ends through an exception or abort, the
            ' Visma check below runs and then a new pass loop starts on the same connections.
            While True
                Log.Information("Main loop started")

                Log.Information("Entering syncHandler try-catch")

                Try
                    While True

                        ' Connections may have been closed by a failure, so each pass reopens any
                        ' that are not open before touching the database.
                        If conn2.State <> ConnectionState.Open Then
                            conn2.Open()
                        End If

                        If conn3.State <> ConnectionState.Open Then
                            conn3.Open()
                        End If

                        If conn4.State <> ConnectionState.Open Then
                            conn4.Open()
                        End If

                        ' The list of due configs is fetched fresh on every pass for the current
                        ' group.
                        Dim externalSyncsToExecute As IEnumerable(Of ExternalSyncConfig) = externalSyncConfigRepository.GetSyncsToExecute(int_group)
                        ' Marks that at least one config in this pass fell back to local handling;
                        ' it decides below whether an open Visma company is closed.
                        Dim resyncErrorHappened As Boolean = False

                        For Each externalSyncConfig In externalSyncsToExecute
                            ' Works on a separate reference, because SetStatus may return a
                            ' replacement config that the rest of the iteration must use.
                            resyncedExternalSyncConfig = externalSyncConfig

#Region " Vad som än kommer hit, skall inte vara status synced "
                            int_status = externalSyncConfig.Status

                            ' Configs with status zero or below are skipped without any status
                            ' change.
                            If int_status <= 0 Then
                                Continue For
                            End If
#End Region

                            ' Throttle per config Id: a config fires only when at least two
                            ' seconds have passed since its last firing. For example, if config 5
                            ' fired at 10:00:00, it is skipped at 10:00:01 and fires again at
                            ' 10:00:02 or later. A config seen for the first time always fires.
                            Dim fireExternalSync As Boolean = True
                            If lastImportRapidImportTime.ContainsKey(resyncedExternalSyncConfig.Id) Then
                                fireExternalSync = DateDiff(DateInterval.Second, lastImportRapidImportTime(resyncedExternalSyncConfig.Id), Now) >= 2
                            End If

                            If fireExternalSync = False Then
                                Continue For
                            End If
                            ' The fire time is recorded before the sync runs, so a failing sync is
                            ' still throttled for the next two seconds.
                            If lastImportRapidImportTime.ContainsKey(resyncedExternalSyncConfig.Id) Then
                                lastImportRapidImportTime(resyncedExternalSyncConfig.Id) = Now
                            Else
                                lastImportRapidImportTime.Add(resyncedExternalSyncConfig.Id, Now)
                            End If

#Region " Invoke sync (httpsync) "
                            ' Local handling runs only when the HTTP invoker returns False; when
                            ' it returns True, nothing more is done for this config in this pass.
                            If httpInvokeSync.TryInvoke(resyncedExternalSyncConfig) = False Then
                                resyncErrorHappened = True
                                ' For auto-resync configs the status is switched to Resync and
                                ' int_status set to 2, which later makes ResyncCompleted run after
                                ' SyncCompleted.
                                If resyncedExternalSyncConfig.AutoResync Then
                                    resyncedExternalSyncConfig = externalSyncConfigRepository.SetStatus(resyncedExternalSyncConfig, Enums.ExternalSyncStatus.Resync)
                                    int_status = 2
                                End If
                                ' Stores the current config in the shared
                                ' __global__externalSyncConfig before the handlers below run,
                                ' several of which take no config argument.
                                __global__externalSyncConfig = resyncedExternalSyncConfig

#Region " Sync started "
                                ' Marks the start before any handler work; it is paired with
                                ' SyncCompleted either in the strategy branch or after this Try
                                ' block.
                                externalSyncConfigRepository.SyncStarted(resyncedExternalSyncConfig)
#End Region
#Region " Synkningar "
                                Try
                                    ' When the strategy can build a sync object for this config,
                                    ' that object alone handles it and the legacy handlers below
                                    ' are skipped.
                                    Dim externalSync = externalSyncStrategy.Create(resyncedExternalSyncConfig)
                                    Dim dbResyncedExternalSyncConfig As ZalsaLio.EntityFramework.ExternalSyncConfig

                                    If externalSync IsNot Nothing Then
                                        Dim syncResult = externalSync.Run()

                                        ' The stored sync time is updated only when the run
                                        ' reports changes; SyncTimeFromRunStart chooses which of
                                        ' the two update calls is used.
                                        If syncResult.Changes Then
                                            If syncResult.SyncTimeFromRunStart Then
                                                externalSyncConfigRepository.UpdateSyncTimeToRunStart(resyncedExternalSyncConfig)
                                            Else
                                                externalSyncConfigRepository.UpdateSyncTime(resyncedExternalSyncConfig)
                                            End If
                                        End If

                                        If syncResult.SyncKey IsNot Nothing Then
                                            externalSyncConfigRepository.UpdateSyncKey(resyncedExternalSyncConfig, syncResult.SyncKey)
                                        End If

                                        ' A reported error is saved on the config, but the sync is
                                        ' still marked completed below.
                                        If syncResult.ReportError IsNot Nothing Then
                                            externalSyncConfigRepository.SetError(resyncedExternalSyncConfig, syncResult.ReportError)
                                        End If

                                        externalSyncConfigRepository.SyncCompleted(resyncedExternalSyncConfig)
                                        If int_status = 2 Then
                                            externalSyncConfigRepository.ResyncCompleted(resyncedExternalSyncConfig)
                                        End If
                                        ' Skips to the next config, so the completion block after
                                        ' this Try is not run a second time for strategy-handled
                                        ' configs.
                                        Continue For
                                    End If

#Region " Invoicefiles "
                                    ' Without a strategy, every legacy handler below is called in
                                    ' this fixed order for each such config, whatever its resource
                                    ' type.
                                    InvoiceFileIntegration.SyncHandlerInvoiceFile()
#End Region
#Region " Ftp upload "
                                    RekylFtp.syncHandlerFtp(resyncedExternalSyncConfig)
#End Region
#Region " Symbrio "
                                    SymbrioIntegration.SyncHandlerSymbrio(False)
#End Region
#Region " Nav "
                                    NavIntegration.SyncHandlerNav(Nothing)
#End Region
#Region " DeDu "
                                    DeDuIntegration.SyncHandlerDeDu(resyncedExternalSyncConfig)
#End Region
#Region " Visma "
                                    MelroroVisma.syncHandlerVisma()
#End Region
#Region " Fortnox 3 "
                                    MelroroFortnox3.syncHandlerFortnox3(resyncedExternalSyncConfig)
#End Region
#Region " Pyramid "
                                    RekylPyramid.syncHandlerPyramid()
#End Region
#Region " Ocabskador "
                                    MelroroOcabskador.syncHandlerOcabskador()
#End Region
#Region " BL "
                                    MelroroBL.syncHandlerBL()
#End Region
#Region " Briljant "
                                    MelroroBriljant.syncHandlerBriljant()
#End Region
#Region " Briljant ASP "
                                    MelroroBriljantASP.syncHandlerBriljantASP()
#End Region
#Region " Supplierinvoice "
                                    MelroroSupplierinvoice.syncHandlerSupplierinvoice()
#End Region
#Region " AKCS "
                                    MelroroAKCS.syncHandlerAkcs()
#End Region
#Region " Jalnevex "
                                    RekylJalnevex.syncHandlerJalnevex()
#End Region
#Region " Price import "
                                    RekylPriceImport.syncHandlerPriceImport()
#End Region
#Region " Import export general "
                                    MelroroImportExportGeneral.syncHandlerImportExportGeneral()
#End Region

                                    ' A short-lived Entity Framework context loads the database
                                    ' row for this config by Id. If no row has that Id, the
                                    ' handlers below receive Nothing.
                                    Using entities = ZalsaLio.EntityFramework.Entities.ConnectToSqlServer(dsn)
                                        Dim resyncedExternalSyncConfigId = resyncedExternalSyncConfig.Id
                                        dbResyncedExternalSyncConfig = entities.ExternalSyncConfigs.FirstOrDefault(Function(o) o.id = resyncedExternalSyncConfigId)
                                    End Using

#Region " Upsales "
                                    Upsales.SyncHandler.Run(dsn, dbResyncedExternalSyncConfig)
#End Region
#Region " Agresso "
                                    Agresso.SyncHandler.Run(dsn, dbResyncedExternalSyncConfig)
#End Region
#Region " Database export "
                                    DatabaseExport.SyncHandler.Run(dsn, dbResyncedExternalSyncConfig)
#End Region
#Region " Also "
                                    Also.SyncHandler.Run(dsn, dbResyncedExternalSyncConfig)
#End Region
#Region " Email sender "
                                    EmailSender.SyncHandler.Run(dsn, dbResyncedExternalSyncConfig)
#End Region

                                    ' Only these two resource types get extra built-in processing
                                    ' after the shared handlers; other types do nothing more here.
                                    Select Case resyncedExternalSyncConfig.ResourceType
                                        Case ExternalSyncType.ImportRapid
#Region " Import rapid "
                                            Try
                                                ' Parameters 1 to 4 hold the POP3 host, user,
                                                ' password and the recipient address that marks a
                                                ' message as belonging to this config.
                                                Dim host = resyncedExternalSyncConfig.Parameter1
                                                Dim userName = resyncedExternalSyncConfig.Parameter2
                                                Dim password = resyncedExternalSyncConfig.Parameter3
                                                Dim affix = resyncedExternalSyncConfig.Parameter4
                                                ' The host pop.gmail.com uses port 995 with SSL; any
                                                ' other host uses port 110 without SSL.
                                                Dim portInt = CInt(IIf(host = "pop.gmail.com", 995, 110))
                                                Dim useSSL = host = "pop.gmail.com"

                                                Using client As New MailKit.Net.Pop3.Pop3Client
                                                    client.Connect(host, portInt, useSSL)
                                                    client.Authenticate(userName, password)
                                                    ' Messages are read by index from 0 to Count - 1;
                                                    ' matched messages are marked for deletion but keep
                                                    ' their index until Disconnect(True) commits the
                                                    ' deletions at the end.
                                                    For i As Integer = 0 To client.Count - 1
                                                        Dim notfound As Boolean = True
                                                        Dim message As MimeKit.MimeMessage = client.GetMessage(i)

                                                        ' A message matches when any To address equals the
                                                        ' affix, ignoring case; unmatched messages are left
                                                        ' on the server untouched.
                                                        For Each address As MimeKit.MailboxAddress In message.To
                                                            If address.Address.ToLower = affix.ToLower Then
                                                                notfound = False
                                                                Exit For
                                                            End If
                                                        Next

                                                        If notfound = False Then
                                                            For Each attachment As MimeKit.MimePart In message.Attachments
                                                                ' Directory parts are stripped from the attachment
                                                                ' name, so only the bare file name is joined onto
                                                                ' the rapid folder under LOG_FOLDER.
                                                                Dim fileName As String = Path.GetFileName(attachment.FileName)
                                                                If Not Directory.Exists(LOG_FOLDER & "/rapid/") Then
                                                                    Directory.CreateDirectory(LOG_FOLDER & "/rapid/")
                                                                End If
                                                                Dim rapidFolder = Path.GetFullPath(LOG_FOLDER & "/rapid/")
                                                                Dim filePath = LOG_FOLDER & "/rapid/" & fileName
                                                                ' Attachments whose resolved path does not start
                                                                ' with the full rapid folder path are skipped
                                                                ' without being written.
                                                                If Not Path.GetFullPath(filePath).StartsWith(rapidFolder, StringComparison.OrdinalIgnoreCase) Then
                                                                    Continue For
                                                                End If
                                                                ' FileMode.Create overwrites an earlier attachment
                                                                ' with the same name, so only the latest copy stays
                                                                ' on disk.
                                                                Using fileStream = New FileStream(filePath, FileMode.Create)
                                                                    attachment.Content.DecodeTo(fileStream)
                                                                End Using

                                                                Dim documentContents As String = File.ReadAllText(filePath, System.Text.Encoding.Default)
                                                                Dim lngId As Integer = 0
                                                                ' The file is split on the telepasscase tag; each
                                                                ' segment yields one matter row only when both its
                                                                ' huvud and rader content are non-empty, so text
                                                                ' before the first tag normally adds nothing.
                                                                For Each segment As String In Split(documentContents, "<telepasscase>", -1, CompareMethod.Binary)
                                                                    Dim huvud = nodeContent(segment, "huvud", "")
                                                                    Dim rader = nodeContent(segment, "rader", "")
                                                                    If huvud <> "" And rader <> "" Then
                                                                        Dim htChecklist As New Hashtable
                                                                        ' Each row entry maps its ledtext label to its data
                                                                        ' value; when a label repeats, the first value is
                                                                        ' kept and later ones are ignored.
                                                                        For Each radSegment As String In Split(rader, "<rad", -1, CompareMethod.Binary)
                                                                            Dim ledtext = nodeContent(radSegment, "ledtext", "")
                                                                            Dim data = nodeContent(radSegment, "data", "")
                                                                            If ledtext <> "" AndAlso Not htChecklist.ContainsKey(ledtext) Then htChecklist.Add(ledtext, data)
                                                                        Next
                                                                        If conn3.State <> ConnectionState.Open Then conn3.Open()

                                                                        ' Builds one matter row from the collected labels:
                                                                        ' the category is the first three characters of the
                                                                        ' Utlagt till value, and label pairs with
                                                                        ' alternative spellings are concatenated so that
                                                                        ' whichever is present fills the field. The company
                                                                        ' comes from the config, and status and deleted are
                                                                        ' 0.
                                                                        query = New SqlClient.SqlCommand("insert into matter (int_category, str_reference, time_matter, str_description, str_invoice_name, str_contactperson, " & _
                                                                                "str_workingsite, str_contactphone, str_apartment, str_comment, str_city, int_company, int_status, int_deleted) " & _
                                                                                "values ('" & toSQLstr(Left(htChecklist.Item("Utlagt till"), 3)) & "', " & _
                                                                                "'" & toSQLstr(nodeContent(huvud, "telepasscaseid", "")) & "', " & _
                                                                                "'" & toSQLstr(nodeContent(huvud, "skapad", "")) & "', " & _
                                                                                "'" & toSQLstr(htChecklist.Item("Felets art i korthet")) & vbNewLine & _
                                                                                "AO/Märkning: " & toSQLstr(htChecklist.Item("AO/Märkning:")) & toSQLstr(htChecklist.Item("AO/Objnr/Märkning:")) & toSQLstr(htChecklist.Item("AO/Märke/Persnr:")) & vbNewLine & _
                                                                                "Beställare: " & toSQLstr(htChecklist.Item("Beställare")) & vbNewLine & _
                                                                                "Tel. till beställare: " & toSQLstr(htChecklist.Item("Tel. till beställare:")) & toSQLstr(htChecklist.Item("Tel beställare:")) & "', " & _
                                                                                "'" & toSQLstr(htChecklist.Item("Fastighetsvärd")) & "', " & _
                                                                                "'" & toSQLstr(htChecklist.Item("Kund/Hyresgäst")) & toSQLstr(htChecklist.Item("Hyresgäst/Obj")) & "', " & _
                                                                                "'" & toSQLstr(htChecklist.Item("Adress")) & "', " & _
                                                                                "'" & toSQLstr(htChecklist.Item("Telefonnummer")) & "', " & _
                                                                                "'" & toSQLstr(htChecklist.Item("Lägenhetsnummer")) & "', " & _
                                                                                "'" & toSQLstr(htChecklist.Item("Noteringar")) & vbNewLine & _
                                                                                "Utlagt till: " & toSQLstr(htChecklist.Item("Utlagt till")) & vbNewLine & _
                                                                                "Utlagt tid: " & toSQLstr(htChecklist.Item("Utlagt tid")) & "', " & _
                                                                                "'" & toSQLstr(htChecklist.Item("Stad/Ort")) & "', " & _
                                                                                resyncedExternalSyncConfig.Company & ", " & _
                                                                                "0, " & _
                                                                                "0" & _
                                                                            ")", conn3)
                                                                        query.ExecuteNonQuery()
                                                                        ' The same command object is reused to read the
                                                                        ' identity of the row just inserted on conn3, which
                                                                        ' is then logged.
                                                                        query.CommandText = "select @@Identity"
                                                                        lngId = query.ExecuteScalar
                                                                    End If
                                                                    ' Logged once per segment, including segments that
                                                                    ' inserted nothing; those show the id of the
                                                                    ' previous insert, or 0.
                                                                    Log.Information("Rapid - Process xml, __global__externalSyncConfig(id) = " & resyncedExternalSyncConfig.Id & " filename = " & fileName & " id from insert = " & lngId)
                                                                Next
                                                            Next
                                                            ' A matched message is deleted only after all its
                                                            ' attachments were processed; an exception before
                                                            ' this point leaves it on the server for the next
                                                            ' run.
                                                            client.DeleteMessage(i)
                                                        End If
                                                    Next
                                                    client.Disconnect(True)
                                                End Using
                                            Catch ex As Exception
                                                ' Any mail or import failure is wrapped with a
                                                ' type-specific message and handled by the outer
                                                ' catches below, which record the error on the
                                                ' config.
                                                Throw New Exception("ERROR - externalSyncImportRapid", ex)
                                            End Try
#End Region
                                        Case ExternalSyncType.ImportCRMFromCustomer
#Region " Import CRM from customer "
                                            Try
                                                If conn3.State <> ConnectionState.Open Then
                                                    conn3.Open()
                                                End If
                                                ' Copies imported customers of this company into
                                                ' crm, skipping any whose str_no already exists
                                                ' there or whose corporate number matches once
                                                ' hyphens are removed; for example, 556677-8899
                                                ' matches 5566778899. New rows get salesman 0,
                                                ' status 2 and deleted 0, and their inactive flag is
                                                ' taken from int_inactive, defaulting to 0.
                                                query = New SqlClient.SqlCommand("insert into crm " &
                                                            "(str_corporateno, str_assigner, str_invoice_name, str_invoice_address1, str_invoice_address2, str_invoice_postcode, " &
                                                            "str_invoice_city, str_invoice_phone, str_invoice_mobile, str_invoice_fax, str_invoice_email, str_comment, int_salesman, " &
                                                            "int_status, int_deleted, time_created, time_modified, int_company, str_no, str_web, str_email, str_importantnotes, bit_inactive_external_system) " &
                                                        "select str_corporateno, str_assigner, str_invoice_name, str_invoice_address1, str_invoice_address2, str_invoice_postcode, " &
                                                            "str_invoice_city, str_invoice_phone, str_invoice_mobile, str_invoice_fax, str_invoice_email, str_comment, 0, " &
                                                            "2, 0, time_created, time_modified, int_company, str_no, '', str_invoice_email, '', isnull(int_inactive, 0) from imported_customer with(nolock) where int_company = " & resyncedExternalSyncConfig.Company & " and " &
                                                            "not exists ( " &
                                                                "select top 1 id from crm with(nolock) " &
                                                                "where int_company = " & resyncedExternalSyncConfig.Company & " and (str_no = imported_customer.str_no or replace(str_corporateno, '-', '') = replace(imported_customer.str_corporateno, '-', '')) )" &
                                                            "", conn3)
                                                query.ExecuteNonQuery()
                                            Catch ex As Exception
                                                Throw New Exception("ERROR - externalSyncImportCRMFromCustomer", ex)
                                            End Try
#End Region
                                    End Select
                                Catch ex2 As ThreadAbortException
                                    Exit While
                                Catch ex3 As CriticalApplicationException
                                    Throw
                                Catch ex1 As SqlException
                                    Log.Error(ex1, ex1.Message)
                                    externalSyncConfigRepository.SetError(resyncedExternalSyncConfig, ex1.Message)
                                Catch ex As Exception
                                    ' The error text stored on the config is the message followed
                                    ' by each Data entry on its own line; for example, a Data
                                    ' entry File = a.txt adds a line File: a.txt.
                                    Dim errorMessage As String = ex.Message
                                    If Not IsNothing(ex.Data) Then
                                        For Each key In ex.Data.Keys
                                            errorMessage += String.Format("{0}{1}: {2}", Environment.NewLine, key, ex.Data.Item(key))
                                        Next
                                    End If

                                    Log.Error(ex, ex.Message)

                                    externalSyncConfigRepository.SetError(resyncedExternalSyncConfig, errorMessage)
                                End Try
#End Region
                                Dim sqlString = ""
                                Try
                                    ' Runs for every locally handled config that did not continue
                                    ' in the strategy branch, even after a handler error was
                                    ' recorded above.
                                    externalSyncConfigRepository.SyncCompleted(resyncedExternalSyncConfig)

                                    If int_status = 2 Then
                                        externalSyncConfigRepository.ResyncCompleted(resyncedExternalSyncConfig)
                                    End If
                                Catch ex As Exception
                                    ' A completion failure is wrapped and passed to the pass-level
                                    ' catch below, which ends the current pass loop.
                                    Throw New Exception("ERROR - int_status = externalSyncStatusResync: sqlString = " & sqlString, ex)
                                End Try
                            End If
#End Region
                        Next

                        ' After a full pass in which no config fell back to local handling, an
                        ' open Visma company is closed and its path cleared.
                        If open_visma_path <> "" And resyncErrorHappened = False Then
                            open_visma_path = ""
                            Api.AdkClose()
                            Log.Information("Company closed - synchronization was disabled")
                        End If

                        ' One-second pause between passes; together with the two-second throttle,
                        ' this limits how often a config can fire.
                        Thread.Sleep(1000)
                    End While
                Catch ex As ThreadAbortException
                    Exit While
                Catch ex As CriticalApplicationException
                    Throw
                Catch ex As Exception
                    Log.Error(ex, ex.ToString)

                    Try
                        If Not IsNothing(rs2) Then
                            If rs2.IsClosed = False Then
                                rs2.Close()
                            End If
                        End If
                    Catch ex1 As Exception
                    End Try

                    Exit While
                End Try

                ' With a Visma company still open, the last ADK error is fetched; unless its code
                ' is 1021, the loop waits 30 seconds before passes resume.
                If open_visma_path <> "" Then
                    Api.AdkGetErrorText(adkError, CType(0, Api.ADK_ERROR_TEXT_TYPE))
                End If

                If open_visma_path <> "" Then
                    If adkError.lRc <> 1021 Then
                        Log.Information("Waiting 30 seconds before restart")
                        Thread.Sleep(30000)
                        Log.Information("Restarting")
                    End If
                End If
            End While
        Catch ex As ThreadAbortException
            ' A thread abort outside the pass loop ends the service thread instead of restarting
            ' it.
            GoTo LabelEndOfThread
        Catch ex As CriticalApplicationException
            Log.Fatal(ex, ex.Message)
            Throw
        Catch ex As Exception
            ' Failures outside the pass loop, such as failing to create connections, fall through
            ' to the 30-second wait and a full restart.
            Log.Error(ex, ex.ToString)
        End Try

        Log.Information("DB connection failure, waiting 30 seconds before restart")
        Thread.Sleep(30000)
        ' Jumps back to the restart label, which disposes and recreates all three connections.
        GoTo LabelStartAgain

LabelEndOfThread:
        Log.Information("End of service thread")
    End Sub

    ''' <summary>
    ''' Saves total and processed unit counts for the config Id through a new repository, using a
    ''' stub config that carries only the Id. It returns True on success and False after logging on
    ''' any exception.
    ''' </summary>
    Public Function UpdateSyncStatistics(totalUnits As Integer, processedUnits As Integer, externalSyncConfigId As Integer) As Boolean
        Try
            CreateExternalSyncConfigRepository(New SystemOptions() With {.DatabaseConnectionString = dsn, .SystemId = systemid}) _
                .UpdateSyncStatistics(New ExternalSyncConfig() With {.Id = externalSyncConfigId}, totalUnits, processedUnits)
            Return True
        Catch ex As Exception
            Log.Error(ex, "Could not update the external sync config table")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Updates the stored sync time for the given config through a new repository; it returns False
    ''' after logging if anything throws.
    ''' </summary>
    Public Function UpdateSyncTime(externalSyncConfig As ExternalSyncConfig) As Boolean
        Try
            CreateExternalSyncConfigRepository(New SystemOptions() With {.DatabaseConnectionString = dsn, .SystemId = systemid}) _
                .UpdateSyncTime(externalSyncConfig)
            Return True
        Catch ex As Exception
            Log.Error(ex, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same as the overload above, but it builds a stub config from the Id alone, so only the Id is
    ''' available to the repository call.
    ''' </summary>
    Public Function UpdateSyncTime(externalSyncConfigId As Integer) As Boolean
        Try
            CreateExternalSyncConfigRepository(New SystemOptions() With {.DatabaseConnectionString = dsn, .SystemId = systemid}) _
                .UpdateSyncTime(New ExternalSyncConfig() With {.Id = externalSyncConfigId})
            Return True
        Catch ex As Exception
            Log.Error(ex, ex.Message)
        End Try

        Return False
    End Function

End Module
