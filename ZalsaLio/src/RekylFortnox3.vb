' Exports invoice-related data to Fortnox, reading the current invoice's XML from rs2("str_data")
' and reporting each failure through HandleSynkException before throwing.
' CreateiInvoiceAccrualSyncPost copies the accrual head fields and qualifying rows into a new
' payload and queues it as an external_sync row with object type 20. ExportInvoiceAccrual turns
' rs2's str_data into an InvoiceAccrual entity and sends it through InvoiceAccrualConnector.
' HandleAttachmentToInvoice collects supplier-invoice blobs and attachment files, merges them into
' size-limited PDFs, uploads each one and links every upload to the invoice in a single connector
' call. All these methods share rs2, conn3 and the global sync config, so rs2 must point at the
' invoice being exported when they are called.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports ZalsaLio.ExternalSync.Fortnox

Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Fortnox
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.ExternalItem

Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export.Invoice
Imports Microsoft.Extensions.Logging
Imports Serilog.Extensions.Logging
Imports System.Text.Json
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export.InvoiceAccrual

Partial Module RekylFortnox3


    ''' <summary>
    ''' Returns without writing anything unless the source XML has an int_accrual_active node whose
    ''' content is exactly "1". writebackvalue is the invoice number, and invoiceTotalExclVat is
    ''' stored as converted by toSQLdec.
    ''' </summary>
    Private Sub CreateiInvoiceAccrualSyncPost(writebackvalue As Integer, externalSyncConfig As ExternalSyncConfig, invoiceTotalExclVat As String)
        Serilog.Log.Information("Entering create invoice accrual syncpost")

        Dim xDocInvoiceaccrual As XDocument
        Dim xmlStrInvoiceaccrual As String = rs2("str_data")

        Try
            Dim str = rs2("str_data")
            ' The source is wrapped in a syncdata root so that several top-level nodes still
            ' parse. A parse failure here is only logged and the method carries on.
            xDocInvoiceaccrual = XDocument.Parse($"<syncdata>{xmlStrInvoiceaccrual}</syncdata>")

        Catch ex As Exception
            Serilog.Log.Error(ex, $"xDoc problem parsing invoice syncdata {ex.Message}")
        End Try

        Dim blnInvoiceAccrualActive
        ' This checks that the tag exists before nodeContent reads it, so an invoice with no
        ' accrual data leaves quietly.
        If occurrences(rs2("str_data"), "<int_accrual_active>") <= 0 Then
            Exit Sub
        End If
        blnInvoiceAccrualActive = nodeContent(rs2("str_data"), "int_accrual_active", "")
        If blnInvoiceAccrualActive = Nothing Or blnInvoiceAccrualActive.ToString <> "1" Then
            Exit Sub
        End If

        Dim totalExclVat = toSQLdec(invoiceTotalExclVat)
        Dim lstDataContent As New List(Of String)

        Dim timeAccrualStart = nodeContent(rs2("str_data"), "time_accrual_start", "")
        lstDataContent.Add($"<time_accrual_start>{timeAccrualStart}</time_accrual_start>")

        Dim timeAccrualEnd = nodeContent(rs2("str_data"), "time_accrual_end", "")
        lstDataContent.Add($"<time_accrual_end>{timeAccrualEnd}</time_accrual_end>")

        Dim intAccrualInterval = nodeContent(rs2("str_data"), "int_accrual_interval", "")
        lstDataContent.Add($"<int_accrual_interval>{intAccrualInterval}</int_accrual_interval>")

        Dim strAccrualAccount = nodeContent(rs2("str_data"), "str_accrual_account", "")
        lstDataContent.Add($"<str_accrual_account>{strAccrualAccount}</str_accrual_account>")

        Dim strIncomeAccount = nodeContent(rs2("str_data"), "str_income_account", "")
        lstDataContent.Add($"<str_income_account>{strIncomeAccount}</str_income_account>")

        Dim strProjectHead = nodeContent(rs2("str_data"), "str_project", "")
        lstDataContent.Add($"<str_project>{strProjectHead}</str_project>")

        Dim strProfitcentreHead = nodeContent(rs2("str_data"), "str_profitcentre", "")
        lstDataContent.Add($"<str_profitcentre>{strProfitcentreHead}</str_profitcentre>")

        ' The head part of the payload is one element per line: the accrual period, interval,
        ' accounts, project, profit centre, invoice number and the full invoice total.
        lstDataContent.Add($"<invoicenumber>{writebackvalue}</invoicenumber>")

        lstDataContent.Add($"<total_excl_vat>{totalExclVat}</total_excl_vat>")
        ' The rowcount comes from counting literal "<row>" tags, and each row is then read by the
        ' path row[i] for i from 0 to rowcount - 1.
        Dim rowcount = occurrences(rs2("str_data"), "<row>")
        Dim included_total_excl_vat As Decimal = 0

        If CInt(rowcount) > 0 Then
            For i As Integer = 0 To CInt(rowcount) - 1
                ' Rows typed "T" are left out entirely.
                If nodeContent(rs2("str_data"), "row[" & i & "]/str_type_of_row", "") <> "T" Then
                    Dim lstaccrualrows As New List(Of String)
                    Dim importedArticleno = nodeContent(rs2("str_data"), "row[" & i & "]/str_imported_articleno", "")
                    Dim strName = nodeContent(rs2("str_data"), "row[" & i & "]/str_name", "")
                    Dim strProject = nodeContent(rs2("str_data"), "row[" & i & "]/str_project", "")
                    Dim strProfitcentre = nodeContent(rs2("str_data"), "row[" & i & "]/str_profitcentre", "")
                    Dim strIncomeAccountRow = nodeContent(rs2("str_data"), "row[" & i & "]/str_income_account", "")
                    Dim dec_pricesum = nodeContent(rs2("str_data"), "row[" & i & "]/dec_pricesum", "")

                    ' A row without an income account is skipped before its sum is added. So
                    ' included_total_excl_vat can be lower than total_excl_vat. For example, rows
                    ' of 100 and 250.50 plus a 75 row with no account give 350.50.
                    If strIncomeAccountRow Is Nothing Or String.IsNullOrWhiteSpace(strIncomeAccountRow.ToString()) Then
                        Continue For
                    End If

                    ' Unlike the head fields, row values are written with a space on each side
                    ' inside their tags.
                    lstaccrualrows.Add("<row> ")
                    lstaccrualrows.Add($"<str_imported_articleno> {importedArticleno} </str_imported_articleno>")
                    lstaccrualrows.Add($"<str_name> {strName} </str_name>")
                    lstaccrualrows.Add($"<str_project> {strProject} </str_project>")
                    lstaccrualrows.Add($"<str_profitcentre> {strProfitcentre} </str_profitcentre>")
                    lstaccrualrows.Add($"<str_income_account> {strIncomeAccountRow} </str_income_account>")
                    lstaccrualrows.Add($"<dec_pricesum> {dec_pricesum} </dec_pricesum>")
                    lstaccrualrows.Add("</row> ")

                    ' A comma is changed to a point so that "1234,50" and "1234.50" both parse
                    ' to 1234.50 under the invariant culture. A leading sign is allowed, but
                    ' thousands separators fail the parse. For example,
                    ' "1 234,50" stops the whole post with an exception.
                    Dim dec_pricesum_Str = dec_pricesum.ToString.Replace(",", ".")
                    Dim rowPriceSum
                    If Not Decimal.TryParse(dec_pricesum_Str, Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, rowPriceSum) Then
                        ' One unparsable row aborts the whole post, so no external_sync row is
                        ' written for this invoice.
                        Throw New CustomFortnoxExportInvoiceException("Error on create invoice accrual sync postdata.", $"Not able to parse accrual dec_pricesum for row {dec_pricesum}, Invoice {writebackvalue}", $"Not able To parse sum For row {dec_pricesum}, Invoice {writebackvalue}", writebackvalue)
                    End If
                    included_total_excl_vat += rowPriceSum
                    Dim strAccrualRows = String.Join(Environment.NewLine, lstaccrualrows.ToArray())
                    lstDataContent.Add(strAccrualRows)
                End If
            Next
        End If

        ' This is the sum of only the rows that were included, kept beside total_excl_vat so the
        ' receiver can compare the two.
        lstDataContent.Add($"<included_total_excl_vat>{included_total_excl_vat}</included_total_excl_vat>")

        Dim strDATA As String = Join(lstDataContent.ToArray(), vbCrLf)

        Dim syncWriteback As Integer = rs2("int_writebackid")

        ' The escaped text is what gets both verified and stored, so the check below tests exactly
        ' the payload that will be inserted.
        Dim syncpostdataInvoiceAccrual As String = EscapeXmlContent(strDATA)

        Try
            ' The payload is parsed as a test only. If it is not valid XML, the method reports the
            ' error and throws before any insert.
            Dim xDocVerify = XDocument.Parse($"<syncdata>{syncpostdataInvoiceAccrual}</syncdata>")
        Catch ex As Exception
            Dim message = $"xDoc problem parsing invoice accrual syncdata - {ex.Message} - {ex?.InnerException?.Message} "
            Serilog.Log.Error($"xDoc problem parsing invoice accrual syncdata {syncpostdataInvoiceAccrual}")
            HandleSynkException(externalSyncConfig, message)
            Throw New CustomFortnoxExportInvoiceException($"Error On parsing xDoc syncdata", $"Failed To parse syncdata To xDoc", $"{ex.Message} - {ex?.InnerException?.Message}", writebackvalue)
        End Try

        Dim salesman As Integer = rs2("int_salesman")


        ' ExecuteNonQuery needs an open connection, so conn3 is reopened if a previous step left
        ' it closed.
        If conn3.State <> ConnectionState.Open Then conn3.Open()
        ' Only str_data is a parameter; the other values are built into the SQL through toSQLint.
        ' The company comes from __global__externalSyncConfig, not from the externalSyncConfig
        ' argument. The new row gets object type 20 and task 0, and it takes int_salesman and
        ' int_writebackid from rs2.
        Dim sqlInsert As Object = "INSERT INTO external_sync (int_company, str_data, int_objecttype, int_task, time_created, int_salesman, int_writebackid)
                    VALUES (" & toSQLint(__global__externalSyncConfig.Company) & ", @str_data, " & toSQLint(20) & ", " & toSQLint(0) & ", getdate(), " & toSQLint(salesman) & ", " & toSQLint(syncWriteback) & ")"

        Try
            Dim cmd3 As New SqlCommand(sqlInsert, conn3)
            cmd3.Parameters.AddWithValue("@str_data", syncpostdataInvoiceAccrual)
            cmd3.ExecuteNonQuery()
        Catch ex As Exception
            Dim message = $"Error on insert invoice accrual syncpost - {ex.Message} - {ex?.InnerException?.Message} "
            HandleSynkException(externalSyncConfig, message)
            Throw New CustomFortnoxExportInvoiceException($"Error on insert external sync", $"Failed insert new invoice accrual syncpost", $"{ex.Message} - {ex?.InnerException?.Message}", writebackvalue)
        End Try

    End Sub

    ''' <summary>
    ''' Returns debug text made of "Sent invoice:" followed by the indented JSON of the entity. The
    ''' incoming str_debugdata value is overwritten, not appended to.
    ''' </summary>
    Private Function ExportInvoiceAccrual(syncConfig As ExternalSyncConfig, ByVal str_debugdata As String) As String
        Dim listOfDebugs As New List(Of String)
        Dim xmlStrData As String = rs2("str_data")
        Dim logger As ILogger = New SerilogLoggerFactory(Serilog.Log.Logger).CreateLogger("InvoiceAccrualSyncExtension")
        Dim syncextension As InvoiceAccrualSyncExtension
        Try
            ' Construction and HandleInvoiceAccrual below both rethrow as a plain Exception that
            ' carries only the message, so the original stack and inner exception are not passed
            ' on.
            syncextension = New InvoiceAccrualSyncExtension(xmlStrData, logger)
        Catch ex As Exception
            Serilog.Log.Error(ex, $"xDoc problem {ex.Message}")
            HandleSynkException(syncConfig, ex.Message)
            Throw New Exception(ex.Message)
        End Try

        Dim invoiceaccrual As APILibrary.Entities.InvoiceAccrual
        Try
            invoiceaccrual = syncextension.HandleInvoiceAccrual()
        Catch ex As Exception
            Serilog.Log.Error(ex.Message)
            HandleSynkException(syncConfig, ex.Message)
            Throw New Exception(ex.Message)
        End Try

        ' Credentials are set before the connector is created and used, so Create runs against the
        ' company in the global config.
        SetConnectionCredentials(__global__externalSyncConfig)

        Dim bhconnectorInvoiceAccrual As New APILibrary.Connectors.InvoiceAccrualConnector
        bhconnectorInvoiceAccrual.RequestXml = True
        bhconnectorInvoiceAccrual.ResponseXml = True

        Dim jsonOptions As New JsonSerializerOptions() With {.WriteIndented = True}

        ' The JSON is built only for the debug text and error messages; the connector itself is
        ' set to exchange XML.
        Dim jsonInvoiceAccrual As String = JsonSerializer.Serialize(invoiceaccrual, jsonOptions)

        listOfDebugs.Add("Sent invoice:")
        listOfDebugs.Add(jsonInvoiceAccrual)
        str_debugdata = String.Join(vbCrLf, listOfDebugs.ToArray)

        Try
            ' There are two ways a send can fail: Create can throw, or it can return with HasError
            ' set. Both cases are reported and thrown, and both carry the sent JSON.
            bhconnectorInvoiceAccrual.Create(invoiceaccrual)
        Catch ex As Exception
            Dim errormessage = "Error on Create - externalSyncObjecttypeInvoiceAccrual: " & String.Join(vbCrLf, listOfDebugs.ToArray)
            HandleSynkException(syncConfig, errormessage)
            Throw New Exception(errormessage, ex)
        End Try

        If (bhconnectorInvoiceAccrual.HasError) Then
            Dim errormessage As String = String.Format("ERROR FN3 invoice accrual insert {0} : {1} : {2}", bhconnectorInvoiceAccrual.Error.Code.ToString(), bhconnectorInvoiceAccrual.Error.Message.ToString, String.Join(vbCrLf, listOfDebugs.ToArray))
            HandleSynkException(syncConfig, errormessage)
            Throw New Exception(errormessage)
        End If

        Return str_debugdata

    End Function

    ''' <summary>
    ''' Returns the names of the merged PDFs that were uploaded, or an empty list when str_data has
    ''' neither supplier-invoice tags nor attachment tags.
    ''' </summary>
    Private Function HandleAttachmentToInvoice(writebackvalue As Integer, externalSyncConfig As ExternalSyncConfig) As List(Of String)

        Dim attachmentFiles As New List(Of String)

        Dim NoOfSupplierInvoiceIncludedDocumentNo As Integer = occurrences(rs2("str_data"), "<int_supplierinvoice_included_documentno>")
        Dim NoOfAttachmentIds As Integer = occurrences(rs2("str_data"), "<int_attachment>")

        If NoOfSupplierInvoiceIncludedDocumentNo <= 0 And NoOfAttachmentIds <= 0 Then
            Return attachmentFiles
        End If

        Dim invoiceIncludeSupplierInvoiceInMerge As Boolean

        If Not String.IsNullOrEmpty(externalSyncConfig.Parameter14) Then
            ' When Parameter14 is exactly "1", the linked files are marked to be included when the
            ' invoice is sent. Any other value, or an empty one, leaves them off.
            invoiceIncludeSupplierInvoiceInMerge = externalSyncConfig.Parameter14 = "1"
        Else
            invoiceIncludeSupplierInvoiceInMerge = False
        End If

        'hardcode to 5

        Dim maxPdfFileSizeInMegaBytes = 5
        Dim maxConfig = New Melroro.Tools.Pdf.AutoMerge.AutoMergerConfig()
        ' 5 MB gives 5 * 1024 * 1024 = 5,242,880 bytes.
        maxConfig.MaxFileSizeBytes = maxPdfFileSizeInMegaBytes * 1024 * 1024
        maxConfig.MaxDocuments = 5
        maxConfig.MergeNamePrefix = $"InvoiceNO_{writebackvalue}_"
        maxConfig.MaxPageSize = 25

        Dim pdfPageMerger As New Melroro.Tools.Pdf.AutoMerge.PdfPageMerger()
        Dim autoMerger As New Melroro.Tools.Pdf.AutoMerge.AutoMerger(pdfPageMerger, maxConfig)

        Dim bhConnector As New InvoiceFileConnectionConnector
        bhConnector.RequestXml = False
        bhConnector.ResponseXml = False

        Dim invoiceFiles As New List(Of InvoiceFileConnection)
        Dim mergeFiles As New List(Of Melroro.Tools.Pdf.AutoMerge.MergeDocument)

        If NoOfSupplierInvoiceIncludedDocumentNo > 0 Then
            ' The count comes from int_supplierinvoice_included_documentno tags, but the ids are
            ' read from int_supplierinvoice_included_id[i]. Entries that are empty are skipped.
            For i = 0 To NoOfSupplierInvoiceIncludedDocumentNo - 1
                Try
                    If nodeContent(rs2("str_data"), "int_supplierinvoice_included_id[" & i & "]", "") <> "" Then
                        Dim supplierInvoiceDocId As String = toSQLstr(nodeContent(rs2("str_data"), "int_supplierinvoice_included_id[" & i & "]", ""))
                        ' Supplier-invoice documents are added to mergeFiles before attachments,
                        ' so they come first in the list handed to AutoMerge.
                        mergeFiles.AddRange(GetSupplierInvoiceFiles(supplierInvoiceDocId, writebackvalue))
                    End If
                Catch ex As Exception
                    Dim errMessage = $"Error on fetching files - {ex.Message} - {ex?.InnerException?.Message} "
                    HandleSynkException(externalSyncConfig, errMessage)
                    ' If any single fetch fails, the whole method stops, and nothing has been
                    ' uploaded or linked at that point.
                    Throw New CustomFortnoxExportInvoiceException($"Error on fetching supplierinvoice files", $"Failed to attach files to invoice", $"{ex.Message} - {ex?.InnerException?.Message}", writebackvalue)
                End Try
            Next
        End If

        If NoOfAttachmentIds > 0 Then
            For i = 0 To NoOfAttachmentIds - 1
                Try
                    If nodeContent(rs2("str_data"), "int_attachment[" & i & "]", "") <> "" Then
                        Dim attachmentId = toSQLstr(nodeContent(rs2("str_data"), "int_attachment[" & i & "]", ""))
                        mergeFiles.AddRange(GetAttachmentFile(attachmentId, writebackvalue))
                    End If
                Catch ex As Exception
                    Dim errMessage = $"Error on fetching files - {ex.Message} - {ex?.InnerException?.Message} "
                    HandleSynkException(externalSyncConfig, errMessage)
                    Throw New CustomFortnoxExportInvoiceException($"Error on fetching attachment files", $"Failed to attach files to invoice", $"{ex.Message} - {ex?.InnerException?.Message}", writebackvalue)
                End Try
            Next
        End If

        ' The merge runs only after every source file has been collected. Each resulting document
        ' becomes one upload and one link.
        Dim mergedDocs = autoMerger.AutoMerge(mergeFiles).ToList()

        For Each mergedDoc As Melroro.Tools.Pdf.AutoMerge.MergeDocument In mergedDocs

            Dim tempSavePath = $"{TEMP_FOLDER}/{mergedDoc.Name}.pdf"
            ' The file is written to TEMP_FOLDER under the merged document's name, because the
            ' upload method takes a path, not bytes.
            Dim fs = File.Create(tempSavePath)
            fs.Write(mergedDoc.Data, 0, mergedDoc.Data.Length)
            fs.Close()

            Dim fileID As String = ""
            Try
                ' The Finally deletes the temp file even when the upload throws. The link below
                ' uses whatever fileID holds after this call.
                TryUploadSupplierInvoiceFile(tempSavePath, writebackvalue, externalSyncConfig, fileID)
            Finally
                File.Delete(tempSavePath)
            End Try

            Dim invoiceFile As New InvoiceFileConnection
            invoiceFile.FileId = fileID
            invoiceFile.EntityId = writebackvalue
            invoiceFile.EntityType = EntityType.Invoice
            invoiceFile.IncludeOnSend = invoiceIncludeSupplierInvoiceInMerge

            invoiceFiles.Add(invoiceFile)
            attachmentFiles.Add($"{mergedDoc.Name}")
        Next

        ' All links are created in one call after every upload has finished. A HasError result
        ' here is raised after files have already been uploaded.
        bhConnector.Create(invoiceFiles.ToArray)
        If (bhConnector.HasError) Then
            Dim errorSyncpostMessage = $"Error on connecting files - externalSyncObjecttypePreInvoice: doc_no {writebackvalue}"
            Dim errorMessage = $"FN3 {bhConnector.Error?.Error} - {bhConnector.Error?.Message} - {bhConnector.Error?.Code}"
            HandleSynkException(externalSyncConfig, errorMessage)
            Throw New CustomFortnoxExportInvoiceException(errorSyncpostMessage, $"Failed to attach files to invoice", errorMessage, writebackvalue)
        End If

        Return attachmentFiles
    End Function

    ''' <summary>
    ''' Always returns a list with exactly one document. Its Data is left unset when the query finds
    ''' no row, and if several rows match, the last row's bin_invoice wins.
    ''' </summary>
    Private Function GetSupplierInvoiceFiles(supplierInvoiceDocId As String, invoiceDocumentNumber As String) As List(Of Melroro.Tools.Pdf.AutoMerge.MergeDocument)
        Dim mergeDocuments As New List(Of Melroro.Tools.Pdf.AutoMerge.MergeDocument)

        Dim rsInvoiceBo As SqlDataReader
        Dim cmdInvoiceBo As New SqlCommand("SELECT supplierinvoice_blob.bin_invoice, supplierinvoice.int_filesize FROM supplierinvoice_blob JOIN supplierinvoice ON int_supplierinvoice = supplierinvoice.id
                                    WHERE supplierinvoice.id = @supplierInvoiceId", conn3)
        ' The id is trimmed for the query, but the untrimmed value is used in the document name.
        cmdInvoiceBo.Parameters.AddWithValue("@supplierInvoiceId", supplierInvoiceDocId.Trim())
        rsInvoiceBo = cmdInvoiceBo.ExecuteReader()

        Dim mergeDocument = New Melroro.Tools.Pdf.AutoMerge.MergeDocument()
        ' For example, supplierInvoiceDocId "42" and invoiceDocumentNumber "1001" give the name
        ' "1_supplierinvoice_42Invoice_1001".
        mergeDocument.Name = "1_supplierinvoice_" & supplierInvoiceDocId & "Invoice_" & invoiceDocumentNumber
        Try
            Do While rsInvoiceBo.Read()
                mergeDocument.Data = rsInvoiceBo("bin_invoice")
            Loop
        Finally
            ' The reader is closed in Finally because conn3 is shared, and an open reader would
            ' block the next command on that connection.
            rsInvoiceBo.Close()
        End Try

        mergeDocuments.Add(mergeDocument)

        Return mergeDocuments
    End Function

End Module
