' Runs one pass of the configured external sync and chooses one of four jobs by the ResourceType
' of the shared __global__externalSyncConfig: article import, supplier-invoice import, project
' export or workorder export. The import jobs fetch files through ImportSymbrioFiles and write
' rows through RekylContext and direct SqlClient commands. They then delete, archive or move the
' local files, and the invoice job also removes the remote copies with RemoveSymbrioFiles. The
' export jobs build routing and project objects, write them with ToXmlFile, find them again with
' GetFilesToExport by a per-item GUID and send them with ExportSymbrioFile. Progress is recorded
' through UpdateSyncTime after each item, and the exports also store the newest modification time
' plus one second in external_sync_config.time_sync.
Imports System.IO
Imports System.Text
Imports RekylDTO
Imports System.Xml
Imports RekylEdiImport = TorraNor.MelroroEdiImport.EdiHeader, TorraNor.MelroroEdiImport.EdiHeader
Imports ZalsaLio.Data.Models
Imports System.Text.RegularExpressions
Imports System.ServiceModel.Channels
Imports System.Data
Imports System.Xml.Serialization
Imports System.Net.Mail
Imports System.Drawing.Text
Imports Newtonsoft.Json
Imports System.Data.Entity
Imports Ionic.Zip
Imports Serilog
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Partial Public Module SymbrioIntegration

    ''' <summary>
    ''' Entry point for one sync run. Each job is guarded by its own ResourceType check, so only the
    ''' block that matches the current config runs. The article and invoice blocks end with Return,
    ''' and the two export blocks end the method after their last statement. In DEBUG builds the
    ''' debugg argument is overwritten with True whatever the caller passed.
    ''' </summary>
    Public Sub SyncHandlerSymbrio(Optional debugg As Boolean = False)
        Dim manualFiles As List(Of String)
        ' Cache of unit names to unit int_no values for the article_unit property. It is created
        ' once before the file loop and shared across every file and line of the article import,
        ' so a unit found or created for one line is reused by all later lines.
        Dim existingUnitID As Dictionary(Of String, Integer)
#If DEBUG Then
        debugg = True
#End If
        ' Holds the external_sync_config row for the current config id, or Nothing when no row has
        ' that id. It is only passed through to ImportSymbrioFiles by the two import jobs.
        Dim extSyncConfigData As Object
        extSyncConfigData = Nothing
        Using ctx As RekylContext = New RekylContext(dsn)
            ' SingleOrDefault throws if more than one row has the id, and that exception is not
            ' caught here, so the whole run stops before any job starts.
            extSyncConfigData = ctx.external_sync_config.SingleOrDefault(Function(o) o.id = __global__externalSyncConfig.Id)
        End Using

        ' Article import: reads article files line by line, upserts each article for its supplier
        ' and, when import settings are on, keeps a per-supplier imported price list in step.
        If __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportSymbrioArticle Then
            ' Parameter1 to Parameter4 are passed unchanged to ImportSymbrioFiles as the type,
            ' category, list number and list name arguments of the article fetch.
            Dim artType As String = __global__externalSyncConfig.Parameter1
            Dim artCategory As String = __global__externalSyncConfig.Parameter2
            Dim artListNo As String = __global__externalSyncConfig.Parameter3
            Dim artListName As String = __global__externalSyncConfig.Parameter4
            ' Parameter5 and Parameter6 give the meta type and category ids set on every imported
            ' article. When either one is blank, the default_article_type or
            ' default_article_category value from meta_setting is used in its place.
            Dim artDefaultMetaTypeID As String = __global__externalSyncConfig.Parameter5
            Dim artDefaultMetaCategoryID As String = __global__externalSyncConfig.Parameter6
            ' Import settings are on only when Parameter9 is exactly "1". They decide whether the
            ' imported_pricelist and imported_price tables are written.
            Dim useImportSettings As String = (__global__externalSyncConfig.Parameter9 = "1")
            Using ctx As RekylContext = New RekylContext(dsn)
                If artDefaultMetaTypeID = "" Then
                    ' The null-conditional access leaves the id as Nothing when the meta_setting
                    ' row is missing. toSQLint later converts whatever value is present when the
                    ' article is written.
                    artDefaultMetaTypeID = ctx.meta_setting.SingleOrDefault(Function(m) m.str_property = "default_article_type")?.str_value
                End If
                If artDefaultMetaCategoryID = "" Then
                    artDefaultMetaCategoryID = ctx.meta_setting.SingleOrDefault(Function(m) m.str_property = "default_article_category")?.str_value
                End If

            End Using
            Dim supNum As Integer
            manualFiles = New List(Of String)
            ' A failed fetch is logged and manualFiles stays the empty list created above, so the
            ' loops below do nothing and the job only logs that it is done.
            Try
                manualFiles = ImportSymbrioFiles("Articles", artType, artCategory, artListNo, extSyncConfigData)
            Catch ex As Exception
                Log.Error(ex, String.Format("Error fetching article files from Symbrio - {0}", ex.Message))
            End Try

            existingUnitID = New Dictionary(Of String, Integer)
            For Each manFilePath As String In manualFiles
                Log.Information("Process file: " & manFilePath)

                ' The supplier is taken from the file as a whole, so every line of one file is
                ' stored under the same supplier number.
                Dim supplierIden As String = GetSupplierIdentificationFromArticleFile(manFilePath)
                supNum = 0
                Try
                    ' A lookup failure is logged and supNum stays 0. That zero then leads into the
                    ' supplier creation below.
                    supNum = RekylEdiImport.ResolveArticleSupplierNumber("supplieridentification", supplierIden)
                Catch ex As Exception
                    Log.Error(ex, String.Format("Error resolving article supplier number - {0}", ex.Message))
                End Try
                ' For an Integer, comparing with Nothing is the same as comparing with 0. An
                ' unknown or unresolved supplier is created with its identification and an empty
                ' organisation number, and the number returned by AddArticleSupplier is used for
                ' the rest of the file.
                If (supNum = Nothing) Or (supNum = Nothing) Then
                    Dim articleSupdata As String() = {
                        String.Format("supplieridentification={0}", supplierIden),
                        "supplierOrganisationNumber="
                    }
                    supNum = RekylEdiImport.AddArticleSupplier(supplierIden, articleSupdata)
                End If
                ' Price lists are numbered by offsetting the supplier number. Supplier 42 gives
                ' 1000 + 42 = 1042, stored as the string "1042" and used as str_no here and as
                ' str_pricelist for each price row below.
                Dim priceListNumber As String = 1000 + supNum
                'if multisupplier record to import
                If useImportSettings And supNum > 0 Then

                    Using articlePriceListConn As New SqlClient.SqlConnection(dsn)
                        articlePriceListConn.Open()
                        ' Looks for an existing price list with this number for the configured
                        ' company. id is not declared in this method, so the result goes into a
                        ' variable that lives outside it.
                        id = New SqlClient.SqlCommand($"select top 1 id from imported_pricelist where str_no = '{toSQLstr(priceListNumber)}' and int_company = {__global__externalSyncConfig.Company}", articlePriceListConn).ExecuteScalar()

                        If id Is Nothing Then
                            ' A missing price list is named after the article_supplier
                            ' object_value whose int_no equals the supplier number. It is inserted
                            ' with int_nodelete = 1, so later files for the same supplier find it
                            ' and skip the insert.
                            Dim pricelistName = New SqlClient.SqlCommand($"select top 1 object_value.str_name from object_value, object_property where int_no = '{toSQLint(supNum)}' and int_property = object_property.id and object_property.str_name = 'article_supplier'", articlePriceListConn).ExecuteScalar()
                            Dim iCmd As SqlClient.SqlCommand
                            iCmd = New SqlClient.SqlCommand($"insert into imported_pricelist (int_company, str_no, str_name, int_nodelete) values ({toSQLint(__global__externalSyncConfig.Company)}, '{toSQLstr(priceListNumber)}', '{toSQLstr(pricelistName)}', 1)", articlePriceListConn)
                            iCmd.ExecuteNonQuery()

                        End If
                        articlePriceListConn.Close()
                    End Using
                End If
                'Get all UnitTypes
                Dim unitTypesSQL = "select int_no, str_name from object_value where int_property = (select id from object_property where str_name = 'article_unit')"
                ' Reloads every article_unit name and int_no for each file. The ContainsKey check
                ' keeps the first int_no seen for a name, so duplicate names in the table, or
                ' names already cached from earlier files, never raise a duplicate-key error.
                Using unitConnection As New SqlClient.SqlConnection(dsn)
                    unitConnection.Open()
                    Dim sqlCommand As SqlClient.SqlCommand
                    sqlCommand = New SqlClient.SqlCommand(unitTypesSQL, unitConnection)
                    Dim RDR As SqlClient.SqlDataReader = sqlCommand.ExecuteReader
                    While RDR.Read
                        Try
                            Dim strNameVal = RDR("str_name")
                            Dim intNoVal = RDR("int_no")
                            If existingUnitID.ContainsKey(strNameVal) = False Then
                                existingUnitID.Add(strNameVal, intNoVal)
                            End If
                        Catch ex As Exception
                            ' A row that cannot be read or added is logged and skipped, and the
                            ' remaining rows are still read.
                            Log.Error(ex, "Error cashing units")
                        End Try

                    End While
                End Using
                ' Each line of the file is parsed as one article record, read with the system's
                ' default ANSI code page.
                Dim manualFileLines As String() = File.ReadAllLines(manFilePath, Encoding.Default)
                For Each _artLine As String In manualFileLines
                    ' sart and iuType are reset for every line. If parsing throws, sart stays
                    ' Nothing, the Field call in the second Try then throws, and that line is
                    ' logged and skipped without touching the database.
                    Dim sart As SymbrioArticle = Nothing
                    Dim iuType As Integer = 0
                    Try
                        sart = New SymbrioArticle(_artLine)
                        ' The unit is matched by name as given in SalesUnitMeasurement. A cache
                        ' hit avoids any database call for that line.
                        Dim articleUnitType = sart.Field("SalesUnitMeasurement")
                        If existingUnitID.ContainsKey(articleUnitType) Then
                            iuType = existingUnitID(articleUnitType)
                        Else
                            Dim sdrUnitTypeCommand As SqlClient.SqlCommand
                            Using sqlConn As New SqlClient.SqlConnection(dsn)
                                sqlConn.Open()
                                Dim unitId As Integer?
                                Try
                                    ' On a cache miss the database is asked again, because another
                                    ' process may have added the unit since the cache was filled
                                    ' for this file.
                                    Dim unitTypesea_objSQL = "select int_no from object_value where str_name = @str_name and int_property = (select id from object_property where str_name = 'article_unit')"
                                    sdrUnitTypeCommand = New SqlClient.SqlCommand(unitTypesea_objSQL, sqlConn)
                                    sdrUnitTypeCommand.Parameters.AddWithValue("@str_name", articleUnitType)
                                    unitId = CType(sdrUnitTypeCommand.ExecuteScalar(), Integer?)
                                    If Not unitId.HasValue Then
                                        'Add new unit int_no
                                        Dim unitTypesInsertSearchObjectValue_SQL As String = "insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon, str_xmldata) values ((select id from object_property where str_name = 'article_unit'), (select max(int_no) + 1 as nextIntNo from object_value where int_property = (select id from object_property where str_name = 'article_unit')), @str_name, @str_cssclass, @int_sort, @str_parameter, @str_access, GETDATE(), @str_icon, @str_xmldata)"
                                        Dim sdrNewUnitTypeCommand = New SqlClient.SqlCommand(unitTypesInsertSearchObjectValue_SQL, sqlConn)
                                        Try
                                            sdrNewUnitTypeCommand.Parameters.AddWithValue("@str_name", articleUnitType)
                                            sdrNewUnitTypeCommand.Parameters.AddWithValue("@str_cssclass", "")
                                            sdrNewUnitTypeCommand.Parameters.AddWithValue("@int_sort", 0)
                                            sdrNewUnitTypeCommand.Parameters.AddWithValue("@str_parameter", "")
                                            sdrNewUnitTypeCommand.Parameters.AddWithValue("@str_access", "")
                                            sdrNewUnitTypeCommand.Parameters.AddWithValue("@str_icon", "")
                                            sdrNewUnitTypeCommand.Parameters.AddWithValue("@str_xmldata", "")
                                        Catch ex As Exception
                                            Log.Error(ex, String.Format("Error resolving next unit int number - {0}", ex.Message))
                                        End Try

                                        sdrNewUnitTypeCommand.ExecuteNonQuery()

                                        ' After the insert the unit is read back by name, so
                                        ' iuType holds the int_no the database actually stored.
                                        Dim getNewUnitTypesea_objSQL = "select int_no from object_value where str_name = @str_name and int_property = (select id from object_property where str_name = 'article_unit')"
                                        Dim getNewUnitTypesearchObjectValueCommand = New SqlClient.SqlCommand(getNewUnitTypesea_objSQL, sqlConn)
                                        getNewUnitTypesearchObjectValueCommand.Parameters.AddWithValue("@str_name", articleUnitType)
                                        unitId = CType(getNewUnitTypesearchObjectValueCommand.ExecuteScalar(), Integer?)

                                    End If
                                Catch ex As Exception
                                    ' Failures in the lookup or insert are logged here.
                                    ' unitId.Value on the next line then throws when no value was
                                    ' found, and the outer catch logs that and skips caching the
                                    ' unit.
                                    Log.Error(ex, String.Format("Error resolving next unit int number - {0}", ex.Message))
                                End Try
                                iuType = unitId.Value
                            End Using
                            ' Caching the resolved unit means later lines with the same unit name
                            ' take the fast path above.
                            existingUnitID.Add(articleUnitType, iuType)
                        End If
                    Catch ex As Exception
                        Log.Error(ex, ex.Message)
                    End Try
                    Try
                        ' A fresh context is opened for every line, and SaveChanges below commits
                        ' each article on its own, so a failure on one line does not undo earlier
                        ' lines.
                        Using ctx As RekylContext = New RekylContext(dsn)
                            Dim articleNo As String = sart.Field("ArticleNo")
                            ' An article is identified by its number together with its supplier
                            ' number. The same article number from two suppliers gives two
                            ' separate rows.
                            Dim exRecord = ctx.article.SingleOrDefault(Function(a) a.str_no = articleNo And a.int_supplier = supNum)

                            If exRecord Is Nothing Then
                                ' New articles get fixed values: product type 2, not deleted, and
                                ' both created and modified times set to now. Purchase and sales
                                ' prices come from ArticleNetPrice and ArticlePrice.
                                Dim newArticle As New article With {
                                    .str_no = sart.Field("ArticleNo"),
                                    .str_name = sart.Field("ArticleName"),
                                    .str_description = StripTags(sart.Field("TechnicalDescription")),
                                    .int_unit = iuType,
                                    .int_supplier = supNum,
                                    .int_type = toSQLint(artDefaultMetaTypeID),
                                    .int_category = toSQLint(artDefaultMetaCategoryID),
                                    .int_producttype = 2,
                                    .dec_pricebuy = sart.Field("ArticleNetPrice"),
                                    .dec_price = sart.Field("ArticlePrice"),
                                    .time_created = Date.Now,
                                    .time_modified = Date.Now,
                                    .int_deleted = 0
                                }
                                ctx.article.Add(newArticle)
                            Else
                                ' Existing articles are updated in place. Their number, supplier,
                                ' creation time, product type and deleted flag are left unchanged.
                                exRecord.str_name = sart.Field("ArticleName")
                                exRecord.str_description = StripTags(sart.Field("TechnicalDescription"))
                                exRecord.int_unit = iuType
                                exRecord.int_type = toSQLint(artDefaultMetaTypeID)
                                exRecord.int_category = toSQLint(artDefaultMetaCategoryID)
                                exRecord.dec_pricebuy = sart.Field("ArticleNetPrice")
                                exRecord.dec_price = sart.Field("ArticlePrice")
                                exRecord.time_modified = Date.Now
                            End If
                            ctx.SaveChanges()
                        End Using
                        ' With import settings on, the article's sales price is upserted into
                        ' imported_price. A row is matched by article number, price list number
                        ' and company.
                        If useImportSettings Then
                            Using articlePriceConn As New SqlClient.SqlConnection(dsn)
                                articlePriceConn.Open()
                                id = New SqlClient.SqlCommand($"select top 1 id from imported_price where str_no = '{toSQLstr(sart.Field("ArticleNo"))}' and str_pricelist = '{toSQLstr(priceListNumber)}' and int_company = {__global__externalSyncConfig.Company}", articlePriceConn).ExecuteScalar()

                                If id Is Nothing Then
                                    Dim iCmd = New SqlClient.SqlCommand($"insert into imported_price (str_pricelist, str_no, dec_price, int_company, int_nodelete) values ('{toSQLstr(priceListNumber)}', '{toSQLstr(sart.Field("ArticleNo"))}', {toSQLdec(sart.Field("ArticlePrice"))}, {toSQLint(__global__externalSyncConfig.Company)}, 1)", articlePriceConn)
                                    iCmd.ExecuteNonQuery()
                                Else
                                    ' An existing price row only has dec_price changed. A new one
                                    ' is inserted with int_nodelete = 1, like its price list.
                                    Dim dCmd = New SqlClient.SqlCommand($"update imported_price set dec_price = {toSQLdec(sart.Field("ArticlePrice"))} where id = {toSQLint(id)}", articlePriceConn)
                                    dCmd.ExecuteNonQuery()
                                End If
                                articlePriceConn.Close()
                            End Using
                        End If
                    Catch ex As Exception
                        Log.Error(ex, ex.Message)
                    End Try
                    ' The sync time is updated after every line, including lines that failed, so a
                    ' run that stops partway still records activity.
                    UpdateSyncTime(__global__externalSyncConfig.Id)
                Next
            Next
            ' All fetched local files are deleted only after every file has been processed. If an
            ' exception escapes the loops, for example from File.ReadAllLines or the price-list
            ' commands, this step is never reached and the files stay in place.
            For Each f As String In manualFiles
                IO.File.Delete(f)
            Next
            Log.Information("Symbrio import articles done")
            Return
        End If
        ' Supplier-invoice import: pairs each downloaded XML invoice with its PDF, optionally
        ' stores the invoice head and rows, then moves the local files and removes the remote
        ' ones.
        If __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportSymbrioSupplierinvoice Then
            RaiseEvent SymbrioInvoiceImport("externalSyncImportSymbrioSupplierinvoice", New SymbrioImportEventArgs() With {
                                                .Company = __global__externalSyncConfig.Company,
                                                .ResourceType = ExternalSyncType.ImportSymbrioSupplierinvoice
                                            })

            ' This connection is stored in the module-level conn and is used for the head and row
            ' inserts below.
            conn = New SqlClient.SqlConnection(dsn)
            conn.Open()
            Dim infoFolder As String
            Dim invoiceFolder As String
            Dim pdfFolder As String
            Dim rowInvoiceFolder As String
            Dim sendToDocparser As Boolean

            ' Parameter1 to Parameter3 are passed through to the file fetch and remove calls.
            ' Parameter4 is handed to ValidateEdiFile, and Parameter5 is the folder where PDFs are
            ' moved when the document-parser option is off.
            infoFolder = __global__externalSyncConfig.Parameter1
            invoiceFolder = __global__externalSyncConfig.Parameter2
            pdfFolder = __global__externalSyncConfig.Parameter3
            Dim leverantörsnummerIdentification As String = __global__externalSyncConfig.Parameter4
            rowInvoiceFolder = __global__externalSyncConfig.Parameter5
            ' Parameter6 = "1" skips the XML parsing and database inserts completely, so only the
            ' file moves and remote removals happen. Parameter7 = "1" sends each PDF to
            ' InsertSupplierinvoiceForDocumentParser instead of moving it to the row folder.
            Dim useStandardImport As Boolean = (__global__externalSyncConfig.Parameter6 = "1")
            sendToDocparser = (__global__externalSyncConfig.Parameter7 = "1")
            If Not sendToDocparser AndAlso rowInvoiceFolder <> "" AndAlso Not Directory.Exists(rowInvoiceFolder) Then
                Directory.CreateDirectory(rowInvoiceFolder)
            End If
            ' Creates the archive folder, LOG_FOLDER/invoicedata/<config id>/, which receives the
            ' files of invoices that fail or have an unknown supplier.
            If Not System.IO.Directory.Exists(LOG_FOLDER & "/invoicedata/") Then
                System.IO.Directory.CreateDirectory(LOG_FOLDER & "/invoicedata/")
            End If
            If Not System.IO.Directory.Exists(LOG_FOLDER & "/invoicedata/" & __global__externalSyncConfig.Id & "/") Then
                System.IO.Directory.CreateDirectory(LOG_FOLDER & "/invoicedata/" & __global__externalSyncConfig.Id & "/")
            End If
            ' PDFs are fetched before XMLs. The XML list drives the loop, and the PDF list is only
            ' used to check that a matching PDF exists.
            Dim pdfFiles As List(Of String) = ImportSymbrioFiles("Invoices_PDF", infoFolder, invoiceFolder, pdfFolder, extSyncConfigData)
            Dim xmlFiles As List(Of String) = ImportSymbrioFiles("Invoices_XML", infoFolder, invoiceFolder, pdfFolder, extSyncConfigData)

            For Each _invLine As String In xmlFiles

                ' Both paths start as Nothing, so the catch block only archives files whose paths
                ' were actually set before the failure.
                Dim invoiceFilePDF = Nothing
                Dim invoiceFileXML = Nothing
                Try
                    Dim invoiceFileName As String = Path.GetFileName(_invLine)
                    ' The matching PDF is expected under TEMP_FOLDER with the XML's base name. For
                    ' example, an XML file named inv123.xml is paired with TEMP_FOLDER &
                    ' "inv123.pdf".
                    Dim invoiceFilePDFpath As String = $"{TEMP_FOLDER}{Path.GetFileNameWithoutExtension(_invLine)}.pdf"
                    ' An XML without a matching PDF is skipped as it stands. It is neither
                    ' archived nor removed remotely, so it will be seen again on the next run.
                    If Not pdfFiles.Contains(invoiceFilePDFpath) Then Continue For
                    invoiceFilePDF = invoiceFilePDFpath
                    invoiceFileXML = _invLine
                    If Not useStandardImport Then
                        Dim supplierIdentification As String = ""
                        Dim invoiceXmlString = File.ReadAllText(invoiceFileXML)
                        Dim invDoc = XDocument.Parse(invoiceXmlString)
                        Dim symbrioInvoice = SymbrioExtInvoice.FromXml(invDoc)
                        ' The routing, head and line elements are all read in the invoice schema
                        ' namespace. Elements in any other namespace are not found.
                        Dim _invRouting = invDoc.Root.Descendants(XName.Get("Routing", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))
                        Dim _invHead = invDoc.Root.Descendants(XName.Get("InvoiceHead", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))
                        Dim _invLine2 = invDoc.Root.Descendants(XName.Get("InvoiceLine", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))

                        ' Value here is the joined text of all matching elements, which for an
                        ' invoice with a single SupplierIdentification is just that element's
                        ' text.
                        Dim supplierNumber As String = invDoc.Descendants(XName.Get("SupplierIdentification", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value
                        Dim artSupNum As Integer = RekylEdiImport.ResolveArticleSupplierNumber("symbrioSupplierIdentification", supplierNumber)
                        ' An unresolved supplier (0) means the invoice cannot be stored. Both
                        ' files are moved into the archive folder and the invoice is skipped, so
                        ' the remote files are not removed and the sync time is not updated for
                        ' it.
                        If (artSupNum = Nothing) Or (artSupNum = Nothing) Then
                            Dim DocPath = invoiceFilePDF
                            Dim xmlDocPath = invoiceFileXML
                            Dim invXMLpathArchive As String = Path.Combine($"{LOG_FOLDER}/invoicedata/{__global__externalSyncConfig.Id}", Path.GetFileName(invoiceFileXML))
                            Dim ic = 0
                            ' Avoids overwriting earlier archives by adding a counter. If
                            ' inv123.xml exists, the name becomes inv123_1.xml, then inv123_2.xml,
                            ' and so on until a free name is found.
                            While File.Exists(invXMLpathArchive)
                                ic += 1
                                invXMLpathArchive = Path.Combine($"{LOG_FOLDER}/invoicedata/{__global__externalSyncConfig.Id}", $"{Path.GetFileNameWithoutExtension(invoiceFileXML)}_{ic}{Path.GetExtension(invoiceFileXML)}")
                            End While
                            IO.File.Move(xmlDocPath, invXMLpathArchive)
                            Dim invPDFpathArchive As String = Path.Combine($"{LOG_FOLDER}/invoicedata/{__global__externalSyncConfig.Id}", Path.GetFileName(invoiceFilePDF))
                            Dim ip = 0
                            While File.Exists(invPDFpathArchive)
                                ip += 1
                                invPDFpathArchive = Path.Combine($"{LOG_FOLDER}/invoicedata/{__global__externalSyncConfig.Id}", $"{Path.GetFileNameWithoutExtension(invoiceFilePDF)}_{ip}{Path.GetExtension(invoiceFilePDF)}")
                            End While
                            IO.File.Move(DocPath, invPDFpathArchive)
                            Log.Information($"Error on Edi import: Can not find supplier name for invoice with xml {invoiceXmlString}")
                            Continue For
                        End If
                        ' The work order text is taken from the first InvoiceHead. An invoice
                        ' without a head throws here, and the outer catch archives both files.
                        Dim wo = _invHead(0).Descendants(XName.Get("WorkOrderNo", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value
                        Dim workorderId As Integer = 0
                        Dim projectNoZeroSeg As Integer = 0
                        Dim projectNoFirstSeg As Integer = 0
                        Dim projectNoSecondSeg As Integer = 0
                        Try
                            Dim workorderNumber = ""

                            ' Splitting on every non-digit character breaks the text into digit
                            ' runs, and the first run for which isWorkorder returns True is used.
                            ' For example, "AO 5123/2" splits into pieces that include "5123" and
                            ' "2", tried in that order.
                            workorderNumber = Regex.Split(wo, "[^\d]").FirstOrDefault(Function(s) isWorkorder(s))

                            If Not IsNothing(workorderNumber) Then
                                Using ctx As RekylContext = New RekylContext(dsn)
                                    ' Only work orders whose int_status is neither 4 nor 5 are
                                    ' matched. When none matches, the next line throws, the catch
                                    ' logs it, and all four numbers stay 0.
                                    Dim workorderView = ctx.workorderview.FirstOrDefault(Function(w) w.id = workorderNumber And (w.int_status <> 4 And w.int_status <> 5))
                                    workorderId = workorderView.id
                                    projectNoZeroSeg = workorderView.int_project0
                                    projectNoFirstSeg = workorderView.int_project1
                                    projectNoSecondSeg = workorderView.int_project2
                                End Using
                            Else
                                ' When no work order number is found, the text is split again
                                ' keeping hyphens, so a value such as "10-2-3" stays as one piece
                                ' for isProject. getProjectSegments then extracts segments 0, 1
                                ' and 2 from it.
                                Dim pts = Regex.Split(wo, "[^\d-]").FirstOrDefault(Function(s) isProject(s))
                                If Not IsNothing(pts) Then
                                    projectNoZeroSeg = getProjectSegments(pts, 0)
                                    projectNoFirstSeg = getProjectSegments(pts, 1)
                                    projectNoSecondSeg = getProjectSegments(pts, 2)
                                End If
                            End If
                        Catch ex As Exception
                            Log.Error(ex, $"Error searching for workorder/project {ex.Message} - {ex.InnerException?.Message}")
                        End Try
                        supplierIdentification = supplierNumber
                        Dim symbrioInvoiceHead As New SymbrioInvoiceEdiHeader
                        ' ValidateEdiFile fills the head from the XML file. Nothing is inserted
                        ' when it returns False, yet the files are still moved and removed below
                        ' as if the invoice were processed.
                        If ValidateEdiFile(_invLine, leverantörsnummerIdentification, supplierIdentification, symbrioInvoiceHead, True, Nothing) Then
                            If workorderId > 0 Then
                                symbrioInvoiceHead.WorkorderId = workorderId
                            End If
                            ' Project segments are copied to the head only when all three are
                            ' positive. A partial project number leaves the head's project fields
                            ' as ValidateEdiFile set them.
                            If projectNoZeroSeg > 0 And projectNoFirstSeg > 0 And projectNoSecondSeg > 0 Then
                                symbrioInvoiceHead.Project0 = projectNoZeroSeg
                                symbrioInvoiceHead.Project1 = projectNoFirstSeg
                                symbrioInvoiceHead.Project2 = projectNoSecondSeg
                            End If
                            symbrioInvoiceHead.ArticleSupplierNumber = artSupNum
                            ' The head is inserted first so that its Id exists before the rows
                            ' that point to it are written.
                            symbrioInvoiceHead.Insert(conn)
                            ' One row object is built from each InvoiceLine element. Every row
                            ' takes the head's Id and Exclude flag before its own insert.
                            Dim symbrioInvoiceRows As List(Of SymbrioInvoiceEdiRow) = _invLine2.Select(Function(line) New SymbrioInvoiceEdiRow(line)).ToList()
                            For Each symbrioInvoiceRow In symbrioInvoiceRows
                                symbrioInvoiceRow.Head = symbrioInvoiceHead.Id
                                symbrioInvoiceRow.Exclude = symbrioInvoiceHead.Exclude
                                symbrioInvoiceRow.Insert(conn)
                            Next
                            ' Prices are updated for the whole invoice head once all its rows are
                            ' in.
                            UpdatePrices(symbrioInvoiceHead.Id, 0)
                        End If
                    End If
                    If sendToDocparser Then
                        InsertSupplierinvoiceForDocumentParser(invoiceFilePDFpath, __global__externalSyncConfig.Company)
                    End If
                    ' The XML always goes to the history folder. Where the PDF goes depends on the
                    ' document-parser flag and on whether a row folder is configured.
                    RekylEdiImport.MoveFileToHistoryFolder(_invLine)
                    If sendToDocparser OrElse rowInvoiceFolder = "" Then
                        RekylEdiImport.MoveFileToHistoryFolder(invoiceFilePDFpath)
                    Else
                        If Not Directory.Exists(rowInvoiceFolder) Then
                            Directory.CreateDirectory(rowInvoiceFolder)
                        End If
                        Dim fPath = Path.GetFullPath(invoiceFilePDFpath)
                        Dim newPath = Path.Combine(rowInvoiceFolder, Path.GetFileName(invoiceFilePDFpath))
                        If IO.File.Exists(newPath) Then
                            ' On a name clash a GUID is appended straight after the base name with
                            ' no separator. For example, inv123.pdf becomes inv123 followed by the
                            ' GUID and then .pdf.
                            newPath = Path.Combine(rowInvoiceFolder, $"{Path.GetFileNameWithoutExtension(newPath)}{Guid.NewGuid().ToString()}{Path.GetExtension(newPath)}")
                        End If
                        IO.File.Move(fPath, newPath)
                    End If
                    ' The remote copies are removed by file name only after the local files have
                    ' been handled, so a failure earlier in this Try leaves them on the remote
                    ' side for the next run.
                    RemoveSymbrioFiles("Invoices_XML", Path.GetFileName(_invLine), infoFolder, invoiceFolder, pdfFolder)
                    RemoveSymbrioFiles("Invoices_PDF", Path.GetFileName(invoiceFilePDFpath), infoFolder, invoiceFolder, pdfFolder)
                    UpdateSyncTime(__global__externalSyncConfig.Id)
                Catch ex As Exception
                    ' Any failure for one invoice moves whichever of its two local files still
                    ' exist into the archive folder, using the same counter naming as above. The
                    ' loop then goes on with the next XML.
                    Log.Error(ex, $"Error on importing edi invoices from symbrio, files are moved to logfolder/invoicedata folder: {ex.Message}")
                    If invoiceFileXML IsNot Nothing AndAlso File.Exists(invoiceFileXML) Then
                        Dim invXmlPath As String = invoiceFileXML
                        Dim invXMLpathArchive As String = Path.Combine($"{LOG_FOLDER}/invoicedata/{__global__externalSyncConfig.Id}", Path.GetFileName(invoiceFileXML))
                        Dim ic = 0
                        While File.Exists(invXMLpathArchive)
                            ic += 1
                            invXMLpathArchive = Path.Combine($"{LOG_FOLDER}/invoicedata/{__global__externalSyncConfig.Id}", $"{Path.GetFileNameWithoutExtension(invoiceFileXML)}_{ic}{Path.GetExtension(invoiceFileXML)}")
                        End While
                        IO.File.Move(invXmlPath, invXMLpathArchive)
                    End If
                    If invoiceFilePDF IsNot Nothing AndAlso File.Exists(invoiceFilePDF) Then
                        Dim invPDFpath As String = invoiceFilePDF
                        Dim invPDFpathArchive As String = Path.Combine($"{LOG_FOLDER}/invoicedata/{__global__externalSyncConfig.Id}", Path.GetFileName(invoiceFilePDF))
                        Dim ip = 0
                        While File.Exists(invPDFpathArchive)
                            ip += 1
                            invPDFpathArchive = Path.Combine($"{LOG_FOLDER}/invoicedata/{__global__externalSyncConfig.Id}", $"{Path.GetFileNameWithoutExtension(invoiceFilePDF)}_{ip}{Path.GetExtension(invoiceFilePDF)}")
                        End While
                        IO.File.Move(invPDFpath, invPDFpathArchive)
                    End If
                End Try
            Next
            Return
        End If
        ' Project export: sends each recently modified project of the company as a main project
        ' file and a project file, plus one file per work order when the project is not open.
        If __global__externalSyncConfig.ResourceType = ExternalSyncType.ExportSymbrioProject Then
            RaiseEvent SymbrioMainProjectExport("externalSyncExportSymbrioProject", New SymbrioExportEventArgs() With {
                                                .Company = __global__externalSyncConfig.Company,
                                                .ResourceType = ExternalSyncType.ExportSymbrioProject
                                            })
            Dim lastUpdateTime As Date

            'send main project
            RemoveOldExportFiles()
            Dim info2Folder As String
            Dim invoice2Folder As String
            Dim pdf2Folder As String
            Dim leverantörsnummer2Identification As String
            Dim rowInvoice2Folder As String
            ' Parameter1 to Parameter3 are the remote folder arguments of ExportSymbrioFile.
            ' Parameter4 becomes CompanyCode and Parameter5 becomes the routing DestinationValue
            ' in every file.
            info2Folder = __global__externalSyncConfig.Parameter1
            invoice2Folder = __global__externalSyncConfig.Parameter2
            pdf2Folder = __global__externalSyncConfig.Parameter3
            leverantörsnummer2Identification = __global__externalSyncConfig.Parameter4
            rowInvoice2Folder = __global__externalSyncConfig.Parameter5

            ' The start time is Date.MinValue, which selects every project, when the status is
            ' Resync or no sync time is stored. Otherwise it is the stored time_sync parsed as a
            ' date.
            lastUpdateTime = Date.MinValue
            Dim sid = __global__externalSyncConfig.LastRun
            If __global__externalSyncConfig.Status <> ZalsaLio.Core.Types.Enums.SyncStatus.Resync Then
                If Not IsDBNull(__global__externalSyncConfig.Sync) Then
                    lastUpdateTime = Date.Parse(__global__externalSyncConfig.Sync)
                End If
            End If
            Using ctx As RekylContext = New RekylContext(dsn)

                Dim ci As Integer = toSQLint(__global__externalSyncConfig.Company)

                Dim _projecttoExport As List(Of project) = Nothing
                Dim timeStamp As Date? = Nothing
                'Fix for modified updatetime not updated on all records....
                Dim myProjects = ctx.project.Where(Function(p) p.int_company = ci).Where(Function(p) p.int_status <> 5).Where(Function(p) p.time_modified IsNot Nothing)
                ' Takes at most 30 projects per run, oldest modification first. Because the stored
                ' time advances to the last exported project, a larger backlog is worked through
                ' over several runs.
                _projecttoExport = myProjects.Where(Function(p) p.time_modified > lastUpdateTime).OrderBy(Function(p) p.time_modified).Take(30).ToList
                ' If no project qualifies, timeStamp keeps the start time. A start of
                ' Date.MinValue is written back as Nothing.
                timeStamp = lastUpdateTime

                For Each project As project In _projecttoExport
                    Log.Information("Process project id = " & project.id)
                    ' Every output file for this project carries the same GUID in its name, so
                    ' GetFilesToExport(exportID) picks up exactly this project's files.
                    Dim exportID As String = Guid.NewGuid.ToString
                    Dim mainProjectIn As New SymbrioMainProjectIn
                    Dim mainProjectIdentification As New SymbrioRouting
                    Dim mainProject As New SymbrioMainProject
                    ' One formatted project number, built from the three segments, serves as
                    ' number and name for the main project and as the project number of the
                    ' project file.
                    Dim mainProjectNo As String = getProjectString(project.int_project0, project.int_project1, project.int_project2)
                    mainProjectIdentification.DestinationType = "ZZ"
                    mainProjectIdentification.DestinationValue = rowInvoice2Folder
                    mainProjectIdentification.SourceType = "ZZ"
                    mainProjectIdentification.SourceValue = "REKYL"
                    Dim statusIsOpen = (project.int_status = 1)
                    mainProject.CompanyCode = leverantörsnummer2Identification
                    mainProject.DivisionCode = IIf(IsDBNull(project.int_project1), "", project.int_project1)
                    mainProject.MainProjectNo = mainProjectNo
                    mainProject.MainProjectName = mainProjectNo
                    mainProject.PlCode = project.int_manager
                    ' Active is 1 only when the project's int_status is 1, and 0 for every other
                    ' status.
                    mainProject.Active = IIf(statusIsOpen, 1, 0)
                    mainProject.ActiveStart = IIf(IsDBNull(project.time_created), "", project?.time_created?.ToString("yyyy-MM-dd"))

                    ' Only the first 10 characters of time_end are sent. A 19-character value is
                    ' cut to its first 10 characters, and a value of 10 characters or fewer is
                    ' sent whole.
                    If project.time_end.Length >= 10 Then
                        mainProject.ActiveEnd = project.time_end.Substring(0, 10)
                    Else
                        mainProject.ActiveEnd = project.time_end
                    End If
                    mainProjectIn.Routing = mainProjectIdentification
                    mainProjectIn.MainProject = mainProject
                    Try
                        ' A failure to write one file is logged and the other files are still
                        ' attempted. The missing file is then simply not found when the files are
                        ' collected for sending.
                        mainProjectIn.ToXmlFile($"HuvudProjekt_{mainProjectNo}-{exportID}")
                    Catch ex As Exception
                        Log.Error(ex, $"Error in Symbrio main project export on creatign xml file whith {info2Folder}, {invoice2Folder}, {pdf2Folder}, {leverantörsnummer2Identification}")
                    End Try

                    Dim projectIn As New SymbrioProjectIn
                    Dim projectIdentification As New SymbrioRouting
                    Dim projecteRF As New SymbrioProject
                    projectIdentification.DestinationType = "ZZ"
                    projectIdentification.DestinationValue = rowInvoice2Folder
                    projectIdentification.SourceType = "ZZ"
                    projectIdentification.SourceValue = "REKYL"
                    statusIsOpen = (project.int_status = 1)
                    projecteRF.CompanyCode = leverantörsnummer2Identification
                    projecteRF.DivisionCode = IIf(IsDBNull(project.int_project1), "", project.int_project1)
                    projecteRF.MainProjectNo = mainProjectNo
                    projecteRF.ProjectNo = mainProjectNo
                    projecteRF.ProjectName = project.str_workingsite
                    projecteRF.PlCode = project.int_manager
                    projecteRF.Active = IIf(statusIsOpen, 1, 0)
                    projecteRF.ActiveStart = IIf(IsDBNull(project.time_created), "", project.time_created?.ToString("yyyy-MM-dd"))

                    If project.time_end.Length >= 10 Then
                        projecteRF.ActiveEnd = project.time_end.Substring(0, 10)
                    Else
                        projecteRF.ActiveEnd = project.time_end
                    End If
                    ' For a project that is not open, every work order of the company with the
                    ' same three project segments is exported as its own project file. It uses the
                    ' work order id as project number and is always marked inactive.
                    If Not statusIsOpen Then
                        Dim _workorderstoExport As List(Of workorder) = ctx.workorder.Where(Function(w) w.int_company = ci).Where(Function(w) w.int_project0 = project.int_project0 And w.int_project1 = project.int_project1 And w.int_project2 = project.int_project2).ToList
                        For Each workorder As workorder In _workorderstoExport
                            Dim projectI As New SymbrioProjectIn
                            Dim projectIdentificationW As New SymbrioRouting
                            Dim projectRFW As New SymbrioProject
                            projectIdentificationW.DestinationType = "ZZ"
                            projectIdentificationW.DestinationValue = rowInvoice2Folder
                            projectIdentificationW.SourceType = "ZZ"
                            projectIdentificationW.SourceValue = "REKYL"
                            projectRFW.CompanyCode = leverantörsnummer2Identification
                            projectRFW.DivisionCode = IIf(IsDBNull(workorder.int_project1), "", workorder.int_project1)
                            projectRFW.MainProjectNo = mainProjectNo
                            projectRFW.ProjectNo = workorder.id
                            projectRFW.ProjectName = workorder.str_workingsite
                            projectRFW.PlCode = workorder.int_manager
                            projectRFW.Active = 0
                            projectRFW.ActiveStart = IIf(IsDBNull(workorder.time_created), "", workorder.time_created?.ToString("yyyy-MM-dd"))

                            If workorder.time_end.Length >= 10 Then
                                projectRFW.ActiveEnd = workorder.time_end.Substring(0, 10)
                            Else
                                projectRFW.ActiveEnd = workorder.time_end
                            End If
                            projectI.Routing = projectIdentificationW
                            projectI.Project = projectRFW
                            Try
                                projectI.ToXmlFile($"AO_{workorder.id}_{mainProjectNo}-{exportID}")
                            Catch ex As Exception
                                Log.Error(ex, $"Error in Symbrio workorder export on creatign xml file whith {info2Folder}, {invoice2Folder}, {pdf2Folder}, {leverantörsnummer2Identification}")
                            End Try
                        Next


                    End If

                    projectIn.Routing = projectIdentification
                    projectIn.Project = projecteRF
                    Try
                        projectIn.ToXmlFile($"Projekt_{mainProjectNo}-{exportID}")

                    Catch ex As Exception
                        Log.Error(ex, $"Error in Symbrio project export on creatign xml file whith {info2Folder}, {invoice2Folder}, {pdf2Folder}, {leverantörsnummer2Identification}")
                    End Try

                    Try
                        'send files to ftp site...
                        Dim filesToExport = GetFilesToExport(exportID)
                        ' Files are told apart by name prefix. "Projekt" does not match the
                        ' "HuvudProjekt" files because the check is on the start of the file name.
                        Dim mainProjectXMLFilePath As String = Array.Find(filesToExport, Function(s) Path.GetFileName(s).StartsWith("HuvudProjekt"))
                        Dim projectXMLFilePath As String = Array.Find(filesToExport, Function(s) Path.GetFileName(s).StartsWith("Projekt"))
                        Dim workorderXMLFilePaths As String() = Array.FindAll(filesToExport, Function(s) Path.GetFileName(s).StartsWith("AO"))

                        ' The main project is sent first, followed by a 2-second pause before the
                        ' project file and another before the work order files. Any failure in
                        ' this block stops sending the rest of this project's files, but the loop
                        ' goes on with the next project.
                        ExportSymbrioFile(mainProjectXMLFilePath, info2Folder, invoice2Folder, pdf2Folder, "Incoming")
                        System.Threading.Thread.Sleep(2000)
                        ExportSymbrioFile(projectXMLFilePath, info2Folder, invoice2Folder, pdf2Folder, "Incoming")
                        System.Threading.Thread.Sleep(2000)
                        For Each wof In workorderXMLFilePaths
                            ExportSymbrioFile(wof, info2Folder, invoice2Folder, pdf2Folder, "Incoming")
                        Next
                    Catch ex As Exception
                        Log.Error(ex, $"Error in Symbrio project export on export to Symbrio ftp server whith {info2Folder}, {invoice2Folder}, {pdf2Folder}, {leverantörsnummer2Identification}")
                    End Try
                    ' The next start is this project's modification time plus one second. With
                    ' ascending order, the last project processed holds the latest value, and that
                    ' value is the one written below.
                    timeStamp = project.time_modified?.AddSeconds(1)
                    UpdateSyncTime(__global__externalSyncConfig.Id)
                Next

                Try
                    ' Saves the resume point even when some sends failed, so those projects are
                    ' not selected again unless modified later. A failed update is logged and ends
                    ' the method.
                    ctx.Database.ExecuteSqlCommand("update external_sync_config set time_sync = {0} where id = {1}", If(timeStamp = Date.MinValue, Nothing, timeStamp), __global__externalSyncConfig.Id)
                Catch ex As Exception
                    Log.Error(ex, $"Error in Symbrio project export on updating external_sync_config time_sync")
                    Return
                End Try

            End Using
        End If
        ' Workorder export: sends each recently modified work order together with its parent
        ' project's main project file, using the same parameters, batching and resume logic as the
        ' project export.
        If __global__externalSyncConfig.ResourceType = ExternalSyncType.ExportSymbrioWorkorder Then
            RaiseEvent SymbrioMainProjectExport("externalSyncExportSymbrioWorkorder", New SymbrioExportEventArgs() With {
                                                .Company = __global__externalSyncConfig.Company,
                                                .ResourceType = ExternalSyncType.ExportSymbrioWorkorder
                                            })

            ' export all workorders that are connected to a main project and have been modified since last import
            Dim lastUpdateTime As Date

            'send main project
            RemoveOldExportFiles()
            Dim info2Folder As String
            Dim invoice2Folder As String
            Dim pdf2Folder As String
            Dim leverantörsnummer2Identification As String
            Dim rowInvoice2Folder As String
            info2Folder = __global__externalSyncConfig.Parameter1
            invoice2Folder = __global__externalSyncConfig.Parameter2
            pdf2Folder = __global__externalSyncConfig.Parameter3
            leverantörsnummer2Identification = __global__externalSyncConfig.Parameter4
            rowInvoice2Folder = __global__externalSyncConfig.Parameter5

            lastUpdateTime = Date.MinValue
            Dim sid = __global__externalSyncConfig.LastRun
            If __global__externalSyncConfig.Status <> ZalsaLio.Core.Types.Enums.SyncStatus.Resync Then
                If Not IsDBNull(__global__externalSyncConfig.Sync) Then
                    lastUpdateTime = Date.Parse(__global__externalSyncConfig.Sync)
                End If
            End If
            Using ctx As RekylContext = New RekylContext(dsn)

                Dim ci As Integer = toSQLint(__global__externalSyncConfig.Company)
                ' At most 30 work orders with a modification time later than the start time are
                ' taken, oldest first.
                Dim _workorderstoExport As IQueryable(Of workorder) = ctx.workorder.Where(Function(w) w.int_company = ci).Where(Function(w) w.time_modified IsNot Nothing).Where(Function(w) w.time_modified > lastUpdateTime).OrderBy(Function(w) w.time_modified).Take(30)

                Dim woList As New List(Of workorder)
                Try
                    ' A failed query is logged and leaves the list empty. No files are sent, and
                    ' the resume time written below stays at the start time.
                    woList = _workorderstoExport.ToList()
                Catch ex As Exception
                    Log.Error(ex, "Error in Symbrio workorder export on fetching workorders")
                End Try

                Dim updateTime As Date? = lastUpdateTime
                For Each wo As workorder In woList
                    Log.Information("Process workorder id = " & wo.id)
                    ' The resume time advances before the parent project is checked, so a work
                    ' order skipped for having no matching project still moves time_sync past
                    ' itself and is not retried.
                    updateTime = wo.time_modified?.AddSeconds(1)
                    Dim _projectDB As List(Of project)
                    Try
                        ' The parent is found by matching all three project segments, without
                        ' filtering by company or status. If several projects match, the first one
                        ' returned is used.
                        Dim projectQuery = ctx.project.Where(Function(p) p.int_project0 = wo.int_project0 And p.int_project1 = wo.int_project1 And p.int_project2 = wo.int_project2)
                        Try
                            _projectDB = projectQuery.ToList
                        Catch ex As Exception
                            Log.Error(ex, ex.Message)
                            Continue For
                        End Try
                        If _projectDB.Count = 0 Then
                            Continue For
                        End If
                    Catch ex As Exception
                        Log.Error(ex, "Error in Symbrio workorder export on fetching reference to main project")
                        Continue For
                    End Try
                    Dim exportID As String = Guid.NewGuid.ToString
                    Dim mainProjectIn As New SymbrioMainProjectIn
                    Dim mainProjectIdentification As New SymbrioRouting
                    Dim mainProject As New SymbrioMainProject


                    ' The main project number is built from the work order's own segments, which
                    ' equal the parent project's segments by the query above.
                    Dim mainProjectNo As String = getProjectString(wo.int_project0, wo.int_project1, wo.int_project2)
                    Dim _project As project = _projectDB.First

                    mainProjectIdentification.DestinationType = "ZZ"
                    mainProjectIdentification.DestinationValue = rowInvoice2Folder
                    mainProjectIdentification.SourceType = "ZZ"
                    mainProjectIdentification.SourceValue = "REKYL"
                    Dim statusIsOpen = (_project.int_status = 1)
                    mainProject.CompanyCode = leverantörsnummer2Identification
                    mainProject.DivisionCode = IIf(IsDBNull(_project.int_project1), "", _project.int_project1)
                    mainProject.MainProjectNo = mainProjectNo
                    mainProject.MainProjectName = mainProjectNo
                    mainProject.PlCode = _project.int_manager
                    mainProject.Active = IIf(statusIsOpen, 1, 0)
                    mainProject.ActiveStart = IIf(IsDBNull(_project.time_created), "", _project?.time_created?.ToString("yyyy-MM-dd"))

                    If _project.time_end.Length >= 10 Then
                        mainProject.ActiveEnd = _project.time_end.Substring(0, 10)
                    Else
                        mainProject.ActiveEnd = _project.time_end
                    End If
                    mainProjectIn.Routing = mainProjectIdentification
                    mainProjectIn.MainProject = mainProject
                    Try
                        mainProjectIn.ToXmlFile($"HuvudProjekt_{mainProjectNo}-{exportID}")
                    Catch ex As Exception
                        Log.Error(ex, $"Error in Symbrio main project export on creatign xml file whith {info2Folder}, {invoice2Folder}, {pdf2Folder}, {leverantörsnummer2Identification}")
                    End Try

                    Dim projectIn As New SymbrioProjectIn
                    Dim projectIdentification As New SymbrioRouting
                    Dim projecteRF As New SymbrioProject
                    projectIdentification.DestinationType = "ZZ"
                    projectIdentification.DestinationValue = rowInvoice2Folder
                    projectIdentification.SourceType = "ZZ"
                    projectIdentification.SourceValue = "REKYL"
                    ' The work order file is marked Active = 1 only when its int_status is 6 or 0,
                    ' and 0 for every other status. The main project file still takes its Active
                    ' value from the parent project's status.
                    Dim closedSyncToOrg = (wo.int_status = 6)
                    Dim closedSyncToOrgAlreadyDone = (wo.int_status = 0)
                    Dim lastSync As Boolean? = Nothing
                    lastSync = closedSyncToOrg OrElse closedSyncToOrgAlreadyDone
                    projecteRF.CompanyCode = leverantörsnummer2Identification
                    projecteRF.DivisionCode = IIf(IsDBNull(wo.int_project1), "", wo.int_project1)
                    projecteRF.MainProjectNo = mainProjectNo
                    projecteRF.ProjectNo = wo.id
                    projecteRF.ProjectName = wo.str_workingsite
                    projecteRF.PlCode = wo.int_manager
                    projecteRF.Active = IIf(lastSync, 1, 0)
                    projecteRF.ActiveStart = IIf(IsDBNull(wo.time_created), "", wo.time_created?.ToString("yyyy-MM-dd"))

                    If wo.time_end.Length >= 10 Then
                        projecteRF.ActiveEnd = wo.time_end.Substring(0, 10)
                    Else
                        projecteRF.ActiveEnd = wo.time_end
                    End If

                    projectIn.Routing = projectIdentification
                    projectIn.Project = projecteRF
                    Try
                        ' The work order file uses the "AO" prefix and the work order id, and is
                        ' sent after the main project file with a 2-second pause between them.
                        projectIn.ToXmlFile($"AO_{wo.id}_{mainProjectNo}-{exportID}")
                    Catch ex As Exception
                        Log.Error(ex, $"Error in Symbrio workorder export on creatign xml file whith {info2Folder}, {invoice2Folder}, {pdf2Folder}, {leverantörsnummer2Identification}")
                    End Try

                    Try
                        'send files to ftp site...
                        Dim filesToExport = GetFilesToExport(exportID)
                        Dim mainProjectXMLFilePath As String = Array.Find(filesToExport, Function(s) Path.GetFileName(s).StartsWith("HuvudProjekt"))
                        Dim workorderXMLFilePath As String = Array.Find(filesToExport, Function(s) Path.GetFileName(s).StartsWith("AO"))
                        ExportSymbrioFile(mainProjectXMLFilePath, info2Folder, invoice2Folder, pdf2Folder, "Incoming")
                        System.Threading.Thread.Sleep(2000)
                        ExportSymbrioFile(workorderXMLFilePath, info2Folder, invoice2Folder, pdf2Folder, "Incoming")
                    Catch ex As Exception
                        Log.Error(ex, $"Error in Symbrio project export on export to Symbrio ftp server whith {info2Folder}, {invoice2Folder}, {pdf2Folder}, {leverantörsnummer2Identification}")
                    End Try
                    UpdateSyncTime(__global__externalSyncConfig.Id)
                Next
                Try
                    ' Stores the last work order's modification time plus one second as the new
                    ' start, or Nothing when nothing moved past Date.MinValue. A failed update is
                    ' logged and ends the method.
                    ctx.Database.ExecuteSqlCommand("update external_sync_config set time_sync = {0} where id = {1}", If(updateTime = Date.MinValue, Nothing, updateTime), __global__externalSyncConfig.Id)
                Catch ex As Exception
                    Log.Error(ex, $"Error in Symbrio workorder export on updating external_sync_config time_sync")
                    Return
                End Try

            End Using

        End If

    End Sub
End Module
