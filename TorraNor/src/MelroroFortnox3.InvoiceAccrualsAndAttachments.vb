' Turns the invoice data held in the shared record rs2 into follow-up Fortnox work: a queued
' invoice accrual sync post, an accrual created through the Fortnox API library, and merged PDF
' attachments linked to an invoice. Each method reads rs2("str_data") as an XML fragment and picks
' values out of it with nodeContent and occurrences, so rs2 must already point at the record being
' exported. Database work goes through the shared connection conn3, and API credentials come from
' __global__externalSyncConfig. Failures are reported through HandleSynkException and then
' rethrown, mostly as CustomFortnoxExportInvoiceException carrying the invoice number, so the
' caller stops exporting that invoice.
Imports System.Windows.Forms
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data
Imports System.Collections.Generic
Imports Melroro.Tools.Pdf.AutoMerge
Imports Serilog

Partial Module MelroroFortnox3


#Region "Invoice accruals"
    ''' <summary>
    ''' Queues an external_sync row (object type 20, task 0) for the invoice in writebackvalue, but
    ''' only when str_data has int_accrual_active equal to "1". The post holds the accrual header
    ''' fields, the invoice total, one row block for each qualifying invoice row, and the sum of
    ''' those rows' prices.
    ''' </summary>
    Private Sub CreateiInvoiceAccrualSyncPost(writebackvalue As Integer, externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig, invoiceTotalExclVat As String)
        Log.Information("Entering create invoice accrual syncpost")
        Dim str_data as String = rs2("str_data")
        Dim int_row As Integer

        ' A parse failure here is only logged; execution goes on to the accrual checks below.
        Try
            Dim xDoc As XDocument = XDocument.Parse(String.Format("<syncdata>{0}</syncdata>", str_data))
        Catch ex As Exception
            Log.[Error](ex, String.Format("xDoc problem parsing invoice syncdata {0}", ex.Message))
        End Try

        ' Two silent exits with nothing queued and no error: str_data has no int_accrual_active
        ' tag at all, or its value is anything but "1", such as "0" or empty.
        If Not occurrences(rs2("str_data"), "<int_accrual_active>") <= 0 Then
            Dim int_accrual_active = nodeContent(rs2("str_data"), "int_accrual_active", "")
            If int_accrual_active = Nothing Or int_accrual_active.ToString() <> "1" Then
                Exit Sub
            End If
        Else
            Exit Sub
        End If

        ' The caller's total excluding VAT is written unchanged into total_excl_vat, separately
        ' from the row sum built further down.
        Dim dec_invoice_totalexclvat = toSQLdec(invoiceTotalExclVat)

        Dim syncpostItems As New List(Of String)

        ' Header values are copied verbatim from str_data, with an empty string when a node is
        ' missing. They are not validated here, and escaping happens later on the joined text as a
        ' whole.
        Dim time_accrual_start As Object = nodeContent(rs2("str_data"), "time_accrual_start", "")
        syncpostItems.Add(String.Format("<time_accrual_start>{0}</time_accrual_start>", time_accrual_start))

        Dim time_accrual_end As Object = nodeContent(rs2("str_data"), "time_accrual_end", "")
        syncpostItems.Add(String.Format("<time_accrual_end>{0}</time_accrual_end>", time_accrual_end))

        Dim int_accrual_interval As Object = nodeContent(rs2("str_data"), "int_accrual_interval", "")
        syncpostItems.Add(String.Format("<int_accrual_interval>{0}</int_accrual_interval>", int_accrual_interval))

        Dim str_accrual_account As Object = nodeContent(rs2("str_data"), "str_accrual_account", "")
        syncpostItems.Add(String.Format("<str_accrual_account>{0}</str_accrual_account>", str_accrual_account))

        Dim str_income_account As Object = nodeContent(rs2("str_data"), "str_income_account", "")
        syncpostItems.Add(String.Format("<str_income_account>{0}</str_income_account>", str_income_account))

        Dim str_project As Object = nodeContent(rs2("str_data"), "str_project", "")
        syncpostItems.Add(String.Format("<str_project>{0}</str_project>", str_project))

        Dim str_profitcentre As Object = nodeContent(rs2("str_data"), "str_profitcentre", "")
        syncpostItems.Add(String.Format("<str_profitcentre>{0}</str_profitcentre>", str_profitcentre))

        ' The writeback value doubles as the invoice number inside the post.
        syncpostItems.Add(String.Format("<invoicenumber>{0}</invoicenumber>", writebackvalue))

        syncpostItems.Add(String.Format("<total_excl_vat>{0}</total_excl_vat>", dec_invoice_totalexclvat))

        ' The count of "<row>" tags sets the range of row[i] indexes. For example, three row tags
        ' give indexes 0, 1 and 2.
        Dim int_no_of_rows As Object = occurrences(rs2("str_data"), "<row>")
        Dim int_included_total_excl_vat As Decimal = 0

        If CInt(int_no_of_rows) > 0 Then
            For int_row = 0 To CInt(int_no_of_rows) - 1
                ' Rows whose str_type_of_row is "T" are skipped entirely: they are neither written
                ' to the post nor summed.
                If nodeContent(rs2("str_data"), "row[" & int_row & "]/str_type_of_row", "") <> "T" Then
                    Dim rowItems As New List(Of String)

                    Dim str_imported_articleno As Object = nodeContent(rs2("str_data"), "row[" & int_row & "]/str_imported_articleno", "")
                    Dim str_name As Object = nodeContent(rs2("str_data"), "row[" & int_row & "]/str_name", "")
                    Dim str_project_row As Object = nodeContent(rs2("str_data"), "row[" & int_row & "]/str_project", "")
                    Dim str_profitcentre_row As Object = nodeContent(rs2("str_data"), "row[" & int_row & "]/str_profitcentre", "")
                    Dim str_income_account_row As Object = nodeContent(rs2("str_data"), "row[" & int_row & "]/str_income_account", "")
                    Dim dec_pricesum As Object = nodeContent(rs2("str_data"), "row[" & int_row & "]/dec_pricesum", "")

                    ' Rows without an income account are also left out of both the post and the
                    ' included total, so included_total_excl_vat can be lower than total_excl_vat.
                    ' Example: rows priced 100, 50 (no account) and 25 give an included total of
                    ' 125.
                    If (str_income_account_row Is Nothing Or String.IsNullOrWhiteSpace(str_income_account_row.ToString())) Then
                        Continue For
                    End If

                    ' Row values are written with a space on each side inside their tags, unlike
                    ' the header fields.
                    rowItems.Add("<row> ")
                    rowItems.Add(String.Format("<str_imported_articleno> {0} </str_imported_articleno>", str_imported_articleno))
                    rowItems.Add(String.Format("<str_name> {0} </str_name>", str_name))
                    rowItems.Add(String.Format("<str_project> {0} </str_project>", str_project_row))
                    rowItems.Add(String.Format("<str_profitcentre> {0} </str_profitcentre>", str_profitcentre_row))
                    rowItems.Add(String.Format("<str_income_account> {0} </str_income_account>", str_income_account_row))
                    rowItems.Add(String.Format("<dec_pricesum> {0} </dec_pricesum>", dec_pricesum))
                    rowItems.Add("</row> ")

                    Dim decvalue As Object
                    ' Commas become dots, so "1234,50" parses as 1234.50. With only
                    ' AllowDecimalPoint and AllowLeadingSign, "-10.00" parses, while spaces or grouping
                    ' such as "1.234,50" fail to parse and abort the whole post.
                    If Not Decimal.TryParse(dec_pricesum.ToString().Replace(",", "."), System.Globalization.NumberStyles.AllowDecimalPoint Or System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, decvalue) Then
                        Throw New CustomFortnoxExportInvoiceException("Error on create invoice accrual sync postdata.", String.Format("Not able to parse accrual dec_pricesum for row {0}, Invoice {1}", dec_pricesum, writebackvalue),
                                                              String.Format("Not able To parse sum For row {0}, Invoice {1}", dec_pricesum, writebackvalue), writebackvalue)
                    End If
                    ' After a successful TryParse, decvalue holds a Decimal, which is added to the
                    ' running sum of included rows.
                    int_included_total_excl_vat += decvalue

                    Dim mystring As String = String.Join(Environment.NewLine, rowItems.ToArray())
                    syncpostItems.Add(mystring)
                End If
            Next
        End If

        ' This is the sum of the included rows' prices, and 0 when no row qualifies.
        syncpostItems.Add(String.Format("<included_total_excl_vat>{0}</included_total_excl_vat>", int_included_total_excl_vat))

        Dim str_syncdata As String = Join(syncpostItems.ToArray(), vbCrLf)
        Dim int_writebackid As Integer = rs2("int_writebackid")
        ' The joined text is escaped once and then used for both the validation parse and the
        ' insert, so the stored str_data is exactly the text that was checked.
        Dim str_syncdata_Escaped As String = EscapeXmlContent(str_syncdata)
        Try
            ' Wrapping the text in a syncdata root lets the many top-level elements parse as one
            ' document. On failure the error is logged, reported and thrown before anything is
            ' inserted.
            Dim xDoc As XDocument = XDocument.Parse(String.Format("<syncdata>{0}</syncdata>", str_syncdata_Escaped))
        Catch ex As Exception
            Dim str_error As String = String.Format("xDoc problem parsing invoice accrual syncdata - {0} - {1} ", ex.Message, ex.InnerException?.Message)
            Log.[Error](String.Format("xDoc problem parsing invoice accrual syncdata {0}", str_syncdata_Escaped))
            HandleSynkException(externalSyncConfig, str_error)
            Throw New CustomFortnoxExportInvoiceException("Error On parsing xDoc syncdata", "Failed To parse syncdata To xDoc", String.Format("{0} - {1}", ex.Message, ex.InnerException?.Message), writebackvalue)
        End Try

        Dim int_salesman As Integer = rs2("int_salesman")


        ' conn3 is opened only if needed and is left open afterwards for later work on the same
        ' connection.
        If conn3.State <> ConnectionState.Open Then
            conn3.Open()
        End If

        ' The company comes from __global__externalSyncConfig, not from the externalSyncConfig
        ' parameter. Values are formatted with toSQLint and toSQLstr and concatenated into the SQL
        ' text. time_created uses the server clock, and int_salesman and int_writebackid are
        ' copied from rs2 so the post can be traced back to its source record.
        Dim str_sql As Object = "INSERT INTO external_sync (int_company, str_data, int_objecttype, int_task, time_created, int_salesman, int_writebackid)
                    VALUES (" & toSQLint(__global__externalSyncConfig.Company) & ", '" _
                    & toSQLstr(str_syncdata_Escaped) & "', " _
                    & toSQLint(20) & ", " _
                    & toSQLint(0) & ", getdate(), " _
                    & toSQLint(int_salesman) & ", " _
                    & toSQLint(int_writebackid) & ")"

        Try
            Dim cmd As New SqlCommand(CStr(str_sql), conn3)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Dim str_error As String = String.Format("Error on insert invoice accrual syncpost - {0} - {1} ", ex.Message, ex.InnerException?.Message)
            HandleSynkException(externalSyncConfig, str_error)
            Throw New CustomFortnoxExportInvoiceException("Error on insert external sync", "Failed insert new invoice accrual syncpost", String.Format("{0} - {1}", ex.Message, ex.InnerException?.Message), writebackvalue)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an accrual entity from str_data with InvoiceAccrualSyncExtension and creates it in
    ''' Fortnox through InvoiceAccrualConnector, returning indented JSON of what was sent.
    ''' str_debugdata is passed ByVal, so assigning it only affects the returned value.
    ''' </summary>
    Private Function ExportInvoiceAccrual(syncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig, str_debugdata As String) As String
        Dim syncpostItems As New List(Of String)

        Dim str_data As String = rs2("str_data")

        ' Wraps the global Serilog logger as a Microsoft.Extensions.Logging logger for the
        ' extension. The false argument means the factory does not dispose the Serilog logger.
        Dim logger = New  _
            Serilog.Extensions.Logging.SerilogLoggerFactory(Log.Logger, false, Nothing). _
            CreateLogger("InvoiceAccrualSyncExtension")
        Dim invoiceAccrualSyncExtension As ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export.InvoiceAccrual.InvoiceAccrualSyncExtension
        ' Construction and HandleInvoiceAccrual are guarded separately. Each reports through
        ' HandleSynkException and rethrows a plain Exception built from the message alone.
        Try
            invoiceAccrualSyncExtension = New ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export.InvoiceAccrual.InvoiceAccrualSyncExtension(str_data, logger)
        Catch ex As Exception
            Log.[Error](ex, String.Format("xDoc problem {0}", ex.Message))
            HandleSynkException(syncConfig, ex.Message)
            Throw New Exception(ex.Message)
        End Try

        Dim invoiceAccrual As ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.InvoiceAccrual
        Try
            invoiceAccrual = invoiceAccrualSyncExtension.HandleInvoiceAccrual()
        Catch ex As Exception
            Log.Error(ex.Message)
            HandleSynkException(syncConfig, ex.Message)
            Throw New Exception(ex.Message)
        End Try

        ' Credentials are set from the global config before the connector is created and used.
        SetConnectionCredentials(__global__externalSyncConfig)
        Dim connector = New ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors.InvoiceAccrualConnector
        connector.RequestXml = True
        connector.ResponseXml = True

        ' The payload is serialized before the Create call so that both error paths below can
        ' include it in their messages.
        Dim options = New Text.Json.JsonSerializerOptions()
        options.WriteIndented = True
        Dim jsonstring As String = Text.Json.JsonSerializer.Serialize(invoiceAccrual, options)
        syncpostItems.Add("Sent invoice:")
        syncpostItems.Add(jsonstring)
        str_debugdata = Join(syncpostItems.ToArray(), vbCrLf)

        Try
            ' A thrown error is reported and rethrown with the original exception kept as the
            ' inner exception.
            connector.Create(invoiceAccrual)
        Catch ex As Exception
            Dim str_error As String = String.Concat("Error on Create - externalSyncObjecttypeInvoiceAccrual: ", Join(syncpostItems.ToArray(), vbCrLf))
            HandleSynkException(syncConfig, str_error)
            Throw New Exception(str_error, ex)
        End Try

        ' The connector can also signal failure through HasError without throwing, and that path
        ' is reported and thrown too.
        If connector.HasError Then
            Dim str_error As String = String.Format("ERROR FN3 invoice accrual insert {0} : {1} : {2}", connector.Error.Code.ToString(), connector.Error.Message.ToString(), Join(syncpostItems.ToArray(), vbCrLf))
            HandleSynkException(syncConfig, str_error)
            Throw New Exception(str_error)
        End If

        Return str_debugdata

    End Function
#End Region

#Region "HandleAttachmentToInvoice"
    ''' <summary>
    ''' Gathers the supplier invoice PDFs and attachment documents listed in str_data and merges
    ''' them with AutoMerger under size, count and page limits. Each merged PDF is uploaded, and
    ''' then all uploads are linked to the invoice in one InvoiceFileConnection call. The method
    ''' returns the merged document names, or an empty list when str_data lists neither kind of
    ''' document.
    ''' </summary>
    Private Function HandleAttachmentToInvoice(writebackvalue As Integer, externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig) As List(Of String)
        Dim result As New List(Of String)

        Dim int_included_no_rows As Integer = occurrences(rs2("str_data"), "<int_supplierinvoice_included_documentno>")
        Dim int_attachment_rows As Integer = occurrences(rs2("str_data"), "<int_attachment>")

        If int_included_no_rows <= 0 And int_attachment_rows <= 0 Then
            Return result
        End If

        Dim sendInvoice As Boolean
        ' Parameter14 equal to "1" marks the linked files to be included when the invoice is sent;
        ' an empty or any other value gives False.
        If Not String.IsNullOrEmpty(externalSyncConfig.Parameter14) Then
            sendInvoice = externalSyncConfig.Parameter14 = "1"
        Else
            sendInvoice = False
        End If

        ' Create auto merger and merger
        Dim maxFileSizeMegaBytes As Integer = 5
        ' The size limit is 5 * 1024 * 1024 = 5,242,880 bytes. The name prefix embeds the invoice
        ' number, so invoice 1234 gives "InvoiceNO_1234_".
        Dim autoMergerConfig As New AutoMergerConfig
        autoMergerConfig.MaxFileSizeBytes = maxFileSizeMegaBytes * 1024 * 1024
        autoMergerConfig.MaxDocuments = 5
        autoMergerConfig.MergeNamePrefix = $"InvoiceNO_{writebackvalue}_"
        autoMergerConfig.MaxPageSize = 25
        Dim merger As New PdfPageMerger
        Dim autoMerger As New AutoMerger(merger, autoMergerConfig)

        Dim rcInvoiceFileConnection = New ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors.InvoiceFileConnectionConnector
        rcInvoiceFileConnection.RequestXml = False
        rcInvoiceFileConnection.ResponseXml = False
        Dim entitiesToCreate As New List(Of ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.InvoiceFileConnection)

        Dim documentsToMerge As New List(Of MergeDocument)
        'Get included supplier invoice pdf files
        If int_included_no_rows > 0 Then
            ' The loop count comes from int_supplierinvoice_included_documentno tags, while each
            ' value is read from the int_supplierinvoice_included_id node at the same index. Empty
            ' values are skipped.
            For i As Integer = 0 To int_included_no_rows - 1
                Try
                    If nodeContent(rs2("str_data"), "int_supplierinvoice_included_id[" & i & "]", "") <> "" Then
                        Dim str_supplierinvoice_doc_id As String = toSQLstr(nodeContent(rs2("str_data"), "int_supplierinvoice_included_id[" & i & "]", ""))
                        documentsToMerge.AddRange(GetSupplierInvoiceFiles(str_supplierinvoice_doc_id, writebackvalue))
                    End If
                Catch ex As Exception
                    Dim str_error As String = String.Format("Error on fetching files - {0} - {1} ", ex.Message, ex.InnerException?.Message)
                    HandleSynkException(externalSyncConfig, str_error)
                    Throw New CustomFortnoxExportInvoiceException("Error on fetching supplierinvoice files", "Failed to attach files to invoice", String.Format("{0} - {1}", ex.Message, ex.InnerException?.Message), writebackvalue)
                End Try
            Next
        End If

        If int_attachment_rows > 0 Then
            For i As Integer = 0 To int_attachment_rows - 1
                Try
                    If nodeContent(rs2("str_data"), "int_attachment[" & i & "]", "") <> "" Then
                        ' The attachment id is passed through toSQLstr and then CInt. A
                        ' non-numeric value throws here and is reported by the Catch below.
                        Dim str_dokument_id = toSQLstr(nodeContent(rs2("str_data"), "int_attachment[" & i & "]", ""))
                        documentsToMerge.AddRange(GetAttachmentFile(CInt(str_dokument_id), writebackvalue))
                    End If
                Catch ex As Exception
                    Dim str_error As String = String.Format("Error on fetching files - {0} - {1} ", ex.Message, ex.InnerException?.Message)
                    HandleSynkException(externalSyncConfig, str_error)
                    Throw New CustomFortnoxExportInvoiceException("Error on fetching attachment files", "Failed to attach files to invoice", String.Format("{0} - {1}", ex.Message, ex.InnerException?.Message), writebackvalue)
                End Try

            Next
        End If

        ' Call the AutoMerge method to generate merged files
        Dim mergedDocs As List(Of MergeDocument) = autoMerger.AutoMerge(documentsToMerge).ToList()

        ' Each merged document is written to TEMP_FOLDER, uploaded, and then deleted in the
        ' Finally block, so the temporary file is removed even when the upload throws. In that
        ' case the exception still propagates and no file connection is created.
        For Each mergedDoc In mergedDocs
            Dim mergedFilePath As String = $"{TEMP_FOLDER}/{mergedDoc.Name}.pdf"
            Dim fs As System.IO.FileStream = File.Create(mergedFilePath)
            fs.Write(mergedDoc.Data, 0, mergedDoc.Data.Length)
            fs.Close()
            Dim str_response_error = ""
            Try
                TryUploadSupplierInvoiceFile(mergedFilePath, writebackvalue, externalSyncConfig, str_response_error)
            Finally
                File.Delete(mergedFilePath)
            End Try

            Dim entityToCreate = New ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.InvoiceFileConnection()
            ' FileId takes whatever str_response_error holds after the upload call.
            entityToCreate.FileId = str_response_error
            entityToCreate.EntityId = writebackvalue
            entityToCreate.EntityType = ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.EntityType.Invoice
            entityToCreate.IncludeOnSend = sendInvoice
            entitiesToCreate.Add(entityToCreate)
            result.Add($"{mergedDoc.Name}")
        Next

        ' All connections are created in a single request, and only after every merged file has
        ' been handled.
        rcInvoiceFileConnection.Create(entitiesToCreate.ToArray())
        ' Failure is detected through HasError rather than an exception, and the connector's error
        ' code and message go into the thrown exception.
        If rcInvoiceFileConnection.HasError Then
            Dim str_error As String = String.Format("Error on connecting files - externalSyncObjecttypePreInvoice: doc_no {0}", writebackvalue)
            Dim externalError As String = String.Format("FN3 {0} - {1} - {2}", rcInvoiceFileConnection.Error?.Error, rcInvoiceFileConnection.Error?.Message, rcInvoiceFileConnection.Error?.Code)
            HandleSynkException(externalSyncConfig, externalError)
            Throw New CustomFortnoxExportInvoiceException(str_error, "Failed to attach files to invoice", externalError, writebackvalue)

        End If

        Return result
    End Function
    ''' <summary>
    ''' Loads the bin_invoice blob for one supplier invoice with a parameterized query on conn3 and
    ''' wraps it in a MergeDocument named from the supplier invoice id and the invoice number.
    ''' Exactly one document is always returned. When no row matches, Data stays unset; when several
    ''' rows match, the last row's bytes are kept.
    ''' </summary>
    Private Function GetSupplierInvoiceFiles(supplierInvoiceDocId As String, invoiceDocumentNumber As String) As List(Of MergeDocument)
        Dim result As New List(Of MergeDocument)
        Dim rd_doc As SqlClient.SqlDataReader
        Dim getDocumentFile As String = "SELECT supplierinvoice_blob.bin_invoice, supplierinvoice.int_filesize FROM supplierinvoice_blob JOIN supplierinvoice ON int_supplierinvoice = supplierinvoice.id
                                    WHERE supplierinvoice.id = @supplierInvoiceId"
        Dim cmd_doc = New SqlCommand(getDocumentFile, conn3)
        ' The id is trimmed for the query, while the document name below uses it as given.
        cmd_doc.Parameters.AddWithValue("@supplierInvoiceId", supplierInvoiceDocId.Trim())
        rd_doc = cmd_doc.ExecuteReader()
        Dim document = New MergeDocument()
        document.Name = "1_supplierinvoice_" & supplierInvoiceDocId & "Invoice_" & invoiceDocumentNumber & ""
        Try
            Do While rd_doc.Read()
                document.Data = DirectCast(rd_doc("bin_invoice"), Byte())
            Loop
        Finally
            ' The reader is closed in Finally because conn3 is shared, and an open reader blocks
            ' further commands on a connection without multiple active result sets.
            rd_doc.Close()
        End Try
        result.Add(document)
        Return result
    End Function

#End Region
End Module
