Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports ZalsaLio
Imports System.Net
Imports Newtonsoft.Json
Imports System.Web
Imports System.Text
Imports System.IO
Imports MailKit
Imports MimeKit
Imports Serilog
Imports ZalsaLio.Core.Types
Imports Microsoft.Extensions.Configuration
Imports ZalsaLio.Core.Services
Imports ZalsaLio.Core.Services.ServiceModules.SharedFolder
Imports ZalsaLio.Core.Shared
Imports ZalsaLio.Data.Models
Imports ZalsaLio.Infrastructure
Imports ZalsaLio.Infrastructure.CentralMail
Imports ZalsaLio.Integration
Imports ZalsaLio.Integration.CentralMail
Imports ZalsaLio.Integration.SupplierInvoice
Imports ZalsaLio.Integration.SupplierInvoice.Actions.MailRejections
Imports ZalsaLio.Integration.SupplierInvoice.Actions.MailRejections.Providers
Imports ZalsaLio.Integration.SupplierInvoice.NER
Imports ZalsaLio.Services.Common
Imports ZalsaLio.Services.CentralMail
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

''' <summary>
''' Imports PDF supplier invoices and contracts from folders, central mail and semicolon-delimited
''' text files into supplierinvoice and contract rows, then fills unprocessed supplier invoices with
''' fields guessed from OCR text, QR data and a per-supplier model. syncHandlerSupplierinvoice
''' branches on the resource type of __global__externalSyncConfig. The folder branches move or
''' convert files, insert rows and then call parseDetails, which reads rows with status 0 and writes
''' the guessed columns back with status 1 or 8. GetFilterStringSharedFolder moves intake PDFs
''' through MoveWithLoadBalancer and GetTargetWorkFolder, and it returns the file-name prefix that
''' the later folder scan matches. The other branches upload PDFs over FTP or call web scripts and
''' log the reply.
''' </summary>
Module MelroroSupplierinvoice

    ''' <summary>
    ''' For each row it builds objOther, a map from column name to text value, through a fixed
    ''' series of guessing steps. A later step overwrites an earlier step's value for the same key,
    ''' so the order sets the priority: QR values beat model values, and model values beat the text
    ''' heuristics. Each step has its own Try, so a failing step only drops its own columns.
    ''' Dictionary.Add throws on a key that is already present, which is why steps that can follow
    ''' another writer of the same key check ContainsKey first.
    ''' </summary>
    Public Sub parseDetails(ByRef connection As SqlConnection, int_company As Integer, verificationActive As Boolean, workorderMode As Boolean)
        Try
            ' ConnectionState.Closed is 0, so an open connection that the caller passes in is
            ' reused as it is. While the reader below is open this connection serves only that
            ' reader. That is why the per-row writes go through conn2 or through connections
            ' opened for the purpose.
            If connection.State = 0 Then connection.Open()
            ' Only this company's rows with status 0 that are not deleted and have no
            ' str_devoitdata are read, oldest id first. Rows filled by the delimited-text import
            ' carry str_devoitdata and are therefore never re-parsed here.
            Dim command As New SqlCommand("select id, int_filesize, str_filename, str_ocrdata, int_company, int_status, int_documentno, str_type_of_invoice, str_supplier_number, str_supplier_name, str_customer_number, str_invoice_number, str_organisation_number, str_profit_centre, str_project, int_constructionvat, dec_total, dec_cargo_fee, dec_vat_amount, str_currency_code, dec_currency_rate, str_notes, str_credit_number, int_ignore_check_invnr, time_lock, int_project0, int_project1, int_project2, str_invoice_date, str_due_date, int_exported, time_created, time_modified, int_lock_salesman, int_lock_sessionid, str_exporterror, str_auto_type_of_invoice, str_auto_supplier_number, str_auto_supplier_name, str_auto_customer_number, str_auto_invoice_number, str_auto_organisation_number, str_auto_profit_centre, str_auto_project, int_auto_constructionvat, dec_auto_total, dec_auto_cargo_fee, dec_auto_vat_amount, str_auto_currency_code, dec_auto_currency_rate, str_auto_invoice_date, str_auto_due_date, str_auto_credit_number, int_linetemplate, int_processed_for_training, str_auto_invoice_number_old, dec_auto_total_old, dec_auto_vat_amount_old, str_auto_invoice_date_old, str_auto_due_date_old, str_auto_organisation_number_old, int_exclude_for_training, str_proposed_accounts, str_proposed_attesters, str_hash, int_automatic_suggestions, int_email, int_fraud_score, str_auto_bgiro, str_auto_pgiro, str_auto_orgnr, str_qrdata, str_qrfields, int_nextattester, guid_id, str_comments, str_devoitdata from supplierinvoice with (nolock) where int_status = " & 0 & " and isnull(int_deleted, 0) = 0 and int_company = " & int_company & " and str_devoitdata is null order by id", connection)
            Dim reader As SqlDataReader = command.ExecuteReader()

            'Create new DbContext
            Dim supplierQuery As IEnumerable(Of ZalsaLio.Data.imported_supplier)
            ' The company's suppliers are materialized with ToArray before the context is
            ' disposed. A deferred query could not be enumerated after the Using block ends, and
            ' every row in the loop scores against this one in-memory list.
            Using dbContext As MelroroContext = New MelroroContext(dsn)
                supplierQuery = dbContext.imported_supplier.Where(Function(supplier) supplier.int_company = int_company).ToArray()
            End Using

            Dim supplierinvoiceService As New SupplierinvoiceService()

            While reader.Read()
                ' debugData is logged after the OCR block of a row. debugDataNUP is written to the
                ' log only when the row as a whole fails.
                Dim debugData As New List(Of String)
                Dim debugDataNUP As New List(Of String)
                Dim qrFieldsText As String = ""
                Dim qrdata As String = ""
                Dim qrDataResult As SupplierinvoiceQrData
                Try
                    ' A null str_qrdata cannot be converted to String, so it lands in the catch.
                    ' qrDataResult then stays Nothing and qrFieldsText stays empty, and the later
                    ' TryGetQrData calls receive Nothing.
                    qrdata = reader("str_qrdata")
                    qrDataResult = supplierinvoiceService.QrParser(Of SupplierinvoiceQrData)(qrdata)
                    ' Lists the names of the QR result's properties that contain an underscore and
                    ' hold a non-empty value, joined by commas. For example, a result with
                    ' str_invoice_number "123" and dec_total "" gives "str_invoice_number".
                    qrFieldsText = Join(GetType(SupplierinvoiceQrData).GetProperties().Where(Function(info) info.Name.Contains("_")).Where(Function(info) GetType(SupplierinvoiceQrData).GetProperty(info.Name).GetValue(qrDataResult) <> "").Select(Function(info) info.Name).ToArray(), ",")
                Catch ex As Exception
                    Log.Error(ex, $"Error parsing qr data: {qrdata}")
                End Try

                Try
                    ' Runs before the OCR check, so every selected row gets str_qrfields written,
                    ' even a row whose OCR text is empty.
                    Dim cmd As New SqlCommand("update supplierinvoice set str_qrfields = '" & qrFieldsText & "' where id = " & reader("id"), conn2)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Log.Error(ex, "ParseDetails: QR FEL: " & ex.ToString())
                End Try

                ' Only the keys added to this map reach the database. Each key must be an existing
                ' supplierinvoice column, because the final update turns every key into a column
                ' assignment.
                Dim objOther As New Dictionary(Of String, String)
                Dim strDebugInfo As String = ""
                ' str_organisation_number is filled from the proposed supplier and passed to the
                ' OCR-number step. The two giro values are sent to the central service only when a
                ' supplier name was proposed.
                Dim str_organisation_number As String = ""
                Dim str_our_bgiro As String = ""
                Dim str_our_pgiro As String = ""
                Dim strSupplierNumber As String = ""

                Try
                    ' OrElse stops before DBNull is compared with "". A row without OCR text skips
                    ' every guessing step and gets only str_hash and the new status.
                    If Not (IsDBNull(reader("str_ocrdata")) OrElse reader("str_ocrdata") = "") Then
                        Log.Information("ParseDetails: Processar faktura med id " & reader("id"))

                        ' The heuristic steps below read this preprocessed text. Supplier scoring,
                        ' however, reads the raw column, and the model and attester steps read the
                        ' text after domain data has been applied to it.
                        Dim strOCRData As Object = NER.Data.preProcessOCRData(reader("str_ocrdata"))

                        Dim rgx As New Regex("\D")
                        Dim rgxCombined2 As New Regex("[^\d\n]")
                        ' Removes every non-digit character, so "Tot 1 234,50" becomes "123450".
                        ' The second regex also keeps line breaks, so each line's digits stay on
                        ' their own line.
                        Dim str_ocrdata_numbers = rgx.Replace(strOCRData, "")
                        Dim str_ocrdata_charactersAndNumbers = rgxCombined2.Replace(strOCRData, "")

                        ' ~ controll
                        Dim str_ocrdata_spaces = Regex.Split(strOCRData, "[a-öA-Ö\s]+")
                        ' Strips the non-digits from each piece and joins the pieces with single
                        ' spaces. The example above becomes " 1234567 99", which the next line
                        ' leaves unchanged because it only collapses runs of two or more
                        ' whitespace characters.
                        Dim str_ocrdata_numbers_spaces = Join(str_ocrdata_spaces.Select(Function(item) Regex.Replace(item, "\D", "")).ToArray(), " ")
                        Dim str_ocrdata_numbers_spaces_dash = Regex.Replace(str_ocrdata_numbers_spaces, "\s{2,}", " ")

                        ' Maps characters that OCR often confuses onto digits and plain
                        ' separators. The mapping applies to the whole text, words included, so
                        ' "Total" becomes "Tota1". The project, OCR-number, amount and date steps
                        ' all read this version of the text.
                        Dim str_ocrdata_controll = Replace(Replace(Replace(Replace(Replace(Replace(strOCRData, "l", "1"), "|", "1"), "O", "0"), "U", "0"), "—", "-"), "_", " ")

                        ' Keeps digits and hyphens. It is passed to the extraction helpers
                        ' together with the control text.
                        Dim rgxCombined As New Regex("[^\d-]")

                        Try
                            Dim luhnData As New Dictionary(Of String, String)
                            supplierinvoiceService.GetLuhn10Candidates(strOCRData, rgx, AddressOf luhn10filter)
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: luhn 10 FEL: " & ex.ToString())
                            Log.Information(strDebugInfo)
                        End Try

                        Dim strFraudScore = ""
                        Dim fraudScoreObject As FraudScore
                        Try
                            ' The score is computed from the digit groups separated by spaces.
                            ' Only a positive score is logged as fraud, but the score itself is
                            ' always stored in int_fraud_score and added to the debug text.
                            fraudScoreObject = supplierinvoiceService.CalculateFraudScore(str_ocrdata_numbers_spaces_dash, dsn, rgx)

                            If (fraudScoreObject.Val > 0) Then
                                Log.Information("Fraud! with score " & fraudScoreObject.ToString())
                                Log.Information(Join(fraudScoreObject.FraudLogList.ToArray(), ", "))
                            End If
                            strDebugInfo &= "Fraud Score: " & fraudScoreObject.Val & " with fraud log " & Join(fraudScoreObject.FraudLogList.ToArray(), ", ") & "; "
                            debugDataNUP.Add("Fraud Score: " & fraudScoreObject.Val & " with fraud log " & Join(fraudScoreObject.FraudLogList.ToArray(), ", ") & "; ")
                            objOther.Add("int_fraud_score", toSQLint(fraudScoreObject.Val))
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Fraud FEL: " & ex.ToString())
                            Log.Information(strDebugInfo)
                        End Try

                        'Propose supplier
                        Dim highestConfidence As Integer = 0
                        Dim numTrainableInvoices As Integer

                        Try
                            str_our_bgiro = ""
                            str_our_pgiro = ""

                            ' Supplier confidence is scored against the raw OCR column, not
                            ' against the preprocessed text.
                            Dim orgnr As Object = reader("str_ocrdata")
                            Dim proposedSupplier As String = ""
                            Dim proposedSupplierNumber As String = ""
                            Dim proposedSupplierCustomerNumber As String = ""
                            Dim proposedSupplierArgs = New ProposedSupplierInputArgs

                            ' Keeps the suppliers whose int_inactive is 0 or null.
                            Dim filteredSuppliers = supplierQuery.Where(Function(supplier) supplier.int_inactive = 0 Or supplier.int_inactive Is Nothing)
                            Dim proposedSuppliers As New List(Of ProposedSupplierData)
                            ' A single argument object is reused, and only its supplier changes on
                            ' each pass. The QR result, which may be Nothing, is passed along with
                            ' it for each supplier.
                            For Each supplier In filteredSuppliers
                                proposedSupplierArgs.supplier = supplier
                                Dim data = supplierinvoiceService.CalculateSupplierConfidence(orgnr, proposedSupplierArgs, qrDataResult)
                                proposedSuppliers.Add(data)
                            Next

                            Dim proposedSupplierResult As ProposedSupplierData
                            ' If no active supplier exists, First throws and the catch leaves
                            ' every supplier value empty. OrderByDescending is stable, so among
                            ' suppliers with equal confidence the earliest one in the list wins.
                            proposedSupplierResult = proposedSuppliers.OrderByDescending(Function(data) data.ProposedSupplierConfidence).First()

                            ' The top supplier's values are taken even at zero confidence. Its
                            ' organisation number still reaches the OCR-number step and its number
                            ' still drives the training step, but the columns below are written
                            ' only for a positive score.
                            proposedSupplier = proposedSupplierResult.Supplier.str_name
                            proposedSupplierNumber = proposedSupplierResult.Supplier.str_number
                            proposedSupplierCustomerNumber = proposedSupplierResult.Supplier.str_our_customer_number
                            str_organisation_number = proposedSupplierResult.Supplier.str_organisation_number
                            highestConfidence = proposedSupplierResult.ProposedSupplierConfidence

                            ' The proposed name, number and customer number go into both the auto
                            ' column and the editable column, so the editable fields start with
                            ' the guess.
                            If highestConfidence > 0 Then
                                objOther.Add("str_auto_supplier_name", proposedSupplier)
                                objOther.Add("str_supplier_name", proposedSupplier)
                                objOther.Add("str_auto_supplier_number", proposedSupplierNumber)
                                objOther.Add("str_supplier_number", proposedSupplierNumber)
                                objOther.Add("str_auto_customer_number", proposedSupplierCustomerNumber)
                                objOther.Add("str_customer_number", proposedSupplierCustomerNumber)
                            End If

                            ' An empty number becomes Nothing. VB compares Nothing as equal to "",
                            ' so the check below skips the giro and count lookups.
                            strSupplierNumber = If(String.IsNullOrEmpty(proposedSupplierNumber), Nothing, proposedSupplierNumber)

                            If strSupplierNumber <> "" Then
                                str_our_bgiro = proposedSupplierResult.Supplier.str_bgiro
                                str_our_pgiro = proposedSupplierResult.Supplier.str_pgiro

                                'Round 2 - Get all the trainable invoices for the invoices supplier
                                Dim dbConnection2 As SqlConnection
                                dbConnection2 = New SqlConnection(dsn)
                                dbConnection2.Open()
                                ' Counts the invoices with status 2 for this supplier number, with
                                ' no company filter. The result is used only in the debug text.
                                Dim command2 As SqlCommand = New SqlCommand("SELECT COUNT(id) AS c FROM supplierinvoice WHERE int_status = 2 AND str_supplier_number = @supplier_number", dbConnection2)
                                command2.Parameters.Add("@supplier_number", SqlDbType.NVarChar, 255).Value = (If(strSupplierNumber, ""))
                                numTrainableInvoices = command2.ExecuteScalar()
                                dbConnection2.Close()
                            End If

                            debugData.Add("Supplier - ProposedName: " & proposedSupplier & ", ProposedNumber: " & proposedSupplierNumber & ", ProposedCustomerNumber: " & proposedSupplierCustomerNumber)
                            debugData.Add("str_ocrdata_numbers = " & str_ocrdata_numbers)
                            strDebugInfo &= "Leverantör: " & strSupplierNumber & "(" & highestConfidence & "), numTrainableInvoices: " & numTrainableInvoices & "; "
                            debugDataNUP.Add("Leverantör: " & strSupplierNumber & "(" & highestConfidence & "), numTrainableInvoices: " & numTrainableInvoices & "; ")
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Leverantör FEL: " & ex.ToString())
                            Log.Information(strDebugInfo)
                        End Try

                        'Find project/workorder
                        Try
                            ' The project formats, the control text and the row's company decide
                            ' what counts as a project number. workorderMode asks the helper to
                            ' resolve a work order as well.
                            Dim project = supplierinvoiceService.ExtractProject(
                            dsn,
                            project_format_without_dash,
                            project_format_0_length,
                            project_format_1_length,
                            str_ocrdata_controll,
                            rgxCombined,
                            reader("int_company"),
                            Function(arg) toSQLint(arg),
                            workorderMode
                            )

                            If project.ProjectFound = True Then
                                objOther.Add("str_auto_project", CStr(project.Project))
                                objOther.Add("str_project", CStr(project.Project))
                                ' The project string is split into three numeric segments, one per
                                ' column, through getProjectSegments and toSQLint.
                                objOther.Add("int_project0", toSQLint(getProjectSegments(project.Project, 0)))
                                objOther.Add("int_project1", toSQLint(getProjectSegments(project.Project, 1)))
                                objOther.Add("int_project2", toSQLint(getProjectSegments(project.Project, 2)))

                                ' int_workorder is written only in work-order mode, so other modes
                                ' never touch that column.
                                If workorderMode = True Then
                                    objOther.Add("int_workorder", CStr(project.Workorder))
                                End If
                            End If
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Hitta projekt/order FEL: " & ex.ToString())
                        End Try


                        'Extract OCR number
                        Try
                            ' The top supplier's organisation number and luhn10 are passed in as
                            ' the check. A found value goes into both organisation-number columns
                            ' and their _old copy.
                            Dim ocrNumber = supplierinvoiceService.ExtractOcrNumber(str_ocrdata_controll, str_organisation_number, rgx, Function(e) luhn10(e))

                            If ocrNumber <> "" Then
                                objOther.Add("str_auto_organisation_number", ocrNumber)
                                objOther.Add("str_auto_organisation_number_old", ocrNumber)
                                objOther.Add("str_organisation_number", ocrNumber)
                            End If
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: OCR FEL: " & ex.ToString())
                        End Try

                        'Find total amount
                        Dim total_amount As Decimal = Nothing

                        Try
                            total_amount = supplierinvoiceService.ExtractTotal(str_ocrdata_controll, rgxCombined)
                            If total_amount <> Nothing Then
                                ' Math.Abs drops the sign, and the Decimal becomes text in the
                                ' current culture before the comma is swapped for a dot. "1234,50"
                                ' becomes "1234.50".
                                objOther.Add("dec_auto_total", Replace(Math.Abs(total_amount), ",", "."))
                                objOther.Add("dec_auto_total_old", Replace(Math.Abs(total_amount), ",", "."))
                                objOther.Add("dec_total", Replace(Math.Abs(total_amount), ",", "."))
                            End If
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Totalbelopp FEL: " & ex.ToString())
                        End Try

                        Dim vatToCompare As Decimal = 1
                        Dim vatAmount As Decimal = 0
                        ' Each rate is tried in turn. A nonzero result replaces the one stored
                        ' before it, while a zero result keeps the earlier value, so the amount
                        ' from the last rate that found anything wins.
                        Dim vatPercentages As Double() = {0.2, 0.107, 0.0566}

                        For Each vatPercentage In vatPercentages
                            Try
                                If total_amount <> Nothing Then
                                    vatAmount = supplierinvoiceService.ExtractVatAmmount(vatPercentage, total_amount, str_ocrdata_controll, rgxCombined)

                                    If vatAmount <> Nothing Then
                                        If objOther.ContainsKey("dec_auto_vat_amount") Then
                                            objOther("dec_auto_vat_amount") = Replace(Math.Abs(vatAmount), ",", ".")
                                        Else
                                            objOther.Add("dec_auto_vat_amount", Replace(Math.Abs(vatAmount), ",", "."))
                                        End If
                                        If objOther.ContainsKey("dec_auto_vat_amount_old") Then
                                            objOther("dec_auto_vat_amount_old") = Replace(Math.Abs(vatAmount), ",", ".")
                                        Else
                                            objOther.Add("dec_auto_vat_amount_old", Replace(Math.Abs(vatAmount), ",", "."))
                                        End If
                                        If objOther.ContainsKey("dec_vat_amount") Then
                                            objOther("dec_vat_amount") = Replace(Math.Abs(vatAmount), ",", ".")
                                        Else
                                            objOther.Add("dec_vat_amount", Replace(Math.Abs(vatAmount), ",", "."))
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Log.Error(ex, "ParseDetails: Momsbelopp FEL: " & ex.ToString())
                            End Try
                        Next

                        'Find dates
                        Try
                            ' addDateDashes is handed to the helper so that it can normalise the
                            ' candidate dates.
                            Dim datesclean As ArrayList = supplierinvoiceService.ExtractDates(str_ocrdata_controll, rgxCombined, AddressOf addDateDashes)

                            If datesclean.Count > 0 Then
                                ' The list is sorted ascending, so the last item is the latest
                                ' candidate date.
                                datesclean.Sort()
                                Dim max As Object = datesclean.Item(datesclean.Count - 1)

                                ' Today's date is turned into text with its dashes removed and
                                ' compared with the latest candidate as text. The comparison only
                                ' orders them correctly when both share the same compact digit
                                ' form.
                                If max > Replace(Now.Date, "-", "") Then
                                    ' A latest date after today is taken as the due date, and the
                                    ' second-latest date, if there is one, as the invoice date.
                                    If datesclean.Count > 1 Then
                                        objOther.Add("str_auto_invoice_date", CStr(addDateDashes(datesclean(datesclean.Count - 2))))
                                        objOther.Add("str_auto_invoice_date_old", CStr(addDateDashes(datesclean(datesclean.Count - 2))))
                                        objOther.Add("str_invoice_date", CStr(addDateDashes(datesclean(datesclean.Count - 2))))
                                    End If

                                    ' Due dates are guessed only while TvingaFörfalloDatum is 0.
                                    ' In this branch the auto due date is the latest date plus 30
                                    ' days, while str_due_date and the _old copy keep the latest
                                    ' date itself.
                                    If TvingaFörfalloDatum = 0 Then
                                        objOther.Add("str_auto_due_date", CStr(DateAdd("d", 30, addDateDashes(max))))
                                        objOther.Add("str_auto_due_date_old", CStr(addDateDashes(max)))
                                        objOther.Add("str_due_date", CStr(addDateDashes(max)))
                                    End If
                                Else
                                    ' When no date lies after today, the latest one is the invoice
                                    ' date, and the due date is that date plus 30 days in all
                                    ' three columns.
                                    objOther.Add("str_auto_invoice_date", CStr(addDateDashes(max)))
                                    objOther.Add("str_auto_invoice_date_old", CStr(addDateDashes(max)))
                                    objOther.Add("str_invoice_date", CStr(addDateDashes(max)))

                                    If TvingaFörfalloDatum = 0 Then
                                        objOther.Add("str_auto_due_date", CStr(DateAdd("d", 30, addDateDashes(max))))
                                        objOther.Add("str_auto_due_date_old", CStr(DateAdd("d", 30, addDateDashes(max))))
                                        objOther.Add("str_due_date", CStr(DateAdd("d", 30, addDateDashes(max))))
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Förfallodatum och fakturadatum FEL: " & ex.ToString())
                        End Try


                        'Check if invoice is credit or debet
                        Try
                            ' Matches "kredit", "kreditfaktura", "kredit faktura" or "kreditnota"
                            ' with whitespace on both sides, so a word at the very start or end of
                            ' the text does not match. A match sets only the auto type to K, and
                            ' the editable type stays F.
                            Dim pattern As String = "\s(kredit|kredit\s?faktura|kredit\s?nota)\s"

                            If Regex.IsMatch(strOCRData, pattern, RegexOptions.IgnoreCase) Then
                                objOther.Add("str_auto_type_of_invoice", "K")
                                objOther.Add("str_type_of_invoice", "F")
                            Else
                                objOther.Add("str_auto_type_of_invoice", "F")
                                objOther.Add("str_type_of_invoice", "F")
                            End If
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Debet-/Kreditfaktura FEL: " & ex.ToString())
                        End Try

                        'Check if byggmoms is in text
                        Try
                            ' A "byggmoms" match anywhere in the text, in any case, sets both
                            ' construction-VAT columns to 1; otherwise both are set to 0.
                            If New Regex("byggmoms", RegexOptions.IgnoreCase).Match(strOCRData).Success Then
                                objOther.Add("int_auto_constructionvat", "1")
                                objOther.Add("int_constructionvat", "1")
                            Else
                                objOther.Add("int_auto_constructionvat", "0")
                                objOther.Add("int_constructionvat", "0")
                            End If
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Byggmoms FEL: " & ex.ToString())
                        End Try

                        'Training module
                        Try
                            Dim tempConnection As New SqlConnection(dsn)
                            tempConnection.Open()
                            ' Loads the supplier's domain data. The next call rewrites strOCRData
                            ' with it, so the model and attester steps below read the adjusted
                            ' text, while the steps above read the unadjusted one.
                            Dim domainData = supplierinvoiceService.GetDomainDataDictionary(tempConnection, strSupplierNumber)

                            Dim domainDataDict As Dictionary(Of String, String) = domainData.domainDataDict
                            Dim domainDataDataTable As List(Of String) = domainData.domainData

                            strOCRData = supplierinvoiceService.ApplyDomainData(strOCRData, domainDataDict)
                            tempConnection.Close()

                            Dim fullReset As Boolean = False
                            fullReset = supplierinvoiceService.FullResetPredicate(conn2)

                            Using trainingContext As MelroroContext = New MelroroContext(dsn)
                                Dim countTrainable As Integer = trainingContext.supplierinvoice.Count(Function(s) s.int_status = 2)
                                Dim countGrams As Integer = trainingContext.supplierinvoice_gram.Count()
                                Dim countModels As Integer = trainingContext.supplierinvoice_model.Count()
                                Dim countTrainableBySupplier As Integer = trainingContext.supplierinvoice.Count(Function(s) s.int_status = 2 And s.str_supplier_number = strSupplierNumber)
                                Dim countGramsBySupplier As Integer = trainingContext.supplierinvoice_gram.Count(Function(g) g.str_supplier_number = strSupplierNumber)
                                Dim countModelsBySupplier As Integer = trainingContext.supplierinvoice_model.Count(Function(m) m.str_supplier_id = strSupplierNumber)
                                Dim needsTraining As Boolean = countTrainableBySupplier = 0 OrElse countGramsBySupplier = 0 OrElse countModelsBySupplier = 0
                            End Using

                            Dim runModel As Boolean = False
                            ' The model builder is told to run when the global status is 2 or when
                            ' a full reset was requested.
                            If MelroroSyncHandler.int_status = 2 Or fullReset = True Then
                                runModel = True
                            End If

                            Dim nerData As New NER.Data(runModel, dsn, Function(arg) toSQLint(arg), Function(arg) toSQLstr(arg), AddressOf Log.Information)
                            Dim untrainedInvoices As Integer
                            tempConnection = New SqlConnection(dsn)
                            tempConnection.Open()
                            untrainedInvoices = supplierinvoiceService.NumberOfInvoicesNotProcessed(strSupplierNumber, tempConnection)
                            ' Training data is rebuilt only when a supplier number is known and it
                            ' still has unprocessed invoices. A full reset also makes the builder
                            ' reprocess the OCR.
                            If strSupplierNumber <> Nothing And strSupplierNumber <> "" And untrainedInvoices > 0 Then
                                If fullReset Then
                                    nerData.reprocessOcr = True
                                End If

                                nerData.domainDataDict = domainDataDict
                                nerData.Run(strSupplierNumber)
                                nerData.CreateTrainingAndTestData(1, strSupplierNumber)
                            End If

                            strDebugInfo &= "9. strSupplierNumber: " & strSupplierNumber & ", numTrainableInvoices: " & numTrainableInvoices & "; "
                            debugDataNUP.Add("9. strSupplierNumber: " & strSupplierNumber & ", numTrainableInvoices: " & numTrainableInvoices & "; ")
                            Dim recoveredAttributesArray As New List(Of String)
                            Dim command2 As New SqlCommand("SELECT count(id) FROM supplierinvoice_gram WHERE str_supplier_number = @supplier_number AND int_processed = 0", tempConnection)
                            command2.Parameters.Add("@supplier_number", SqlDbType.NVarChar, 255).Value = (If(strSupplierNumber, ""))
                            Dim numToProcess As Integer = command2.ExecuteScalar()

                            Dim model As NER.Model = Nothing
                            Dim modelExists As Boolean = False
                            Dim tempConnection3 As New SqlConnection(dsn)
                            tempConnection3.Open()
                            Dim command3 As New SqlCommand("select count(id) as c1 from supplierinvoice_model where str_supplier_id = @supplier_number", tempConnection3)
                            command3.Parameters.Add("@supplier_number", SqlDbType.NVarChar, 255).Value = (If(strSupplierNumber, ""))
                            ' Exactly one stored model row counts as existing, so zero rows and
                            ' several rows both leave this False.
                            modelExists = (command3.ExecuteScalar() = 1)
                            tempConnection3.Close()
                            tempConnection.Close()

                            ' A model object is built only when this run produced training texts.
                            ' In that case it is updated for the supplier and modelExists is
                            ' forced to True.
                            If nerData.texts_Training.Count > 0 Then
                                Dim invoiceIds As Dictionary(Of Integer, String).KeyCollection = nerData.texts_Training.Keys
                                model = New NER.Model(invoiceIds, True, True, False, dsn, Function(arg) toSQLint(arg), Function(arg) toSQLstr(arg), AddressOf moneyToDecimal, Function(arg) numbers(arg), Function(arg) validDate(arg), Function(arg) luhn10(arg), AddressOf Log.Information, AddressOf logNoNewline)
                                model.Update(strSupplierNumber)
                                Dim modelBySupplierCount As Integer = model.modelBySupplier.Count
                                modelExists = True
                            End If

                            If modelExists Then
                                debugDataNUP.Add("Model exists")
                            Else
                                debugDataNUP.Add("No model")
                            End If

                            ' Because the model is created only in the branch above, extraction by
                            ' model runs only when this row's pass produced training texts and the
                            ' model indexes this supplier.
                            If modelExists AndAlso (model IsNot Nothing AndAlso strSupplierNumber <> Nothing AndAlso model.indexBySupplier.ContainsKey(strSupplierNumber)) Then
                                ' The invoice is read from the domain-adjusted OCR text, with the
                                ' same conversion and validation callbacks that the model uses.
                                Dim inv As NER.Invoice = New NER.Invoice(
                                    strOCRData.ToString(),
                                    dsn,
                                    Function(arg) toSQLint(arg),
                                    Function(arg) toSQLstr(arg),
                                    AddressOf Log.Information,
                                    AddressOf logNoNewline,
                                    AddressOf moneyToDecimal,
                                    Function(arg) numbers(arg),
                                    Function(arg) validDate(arg),
                                    Function(arg) luhn10(arg),
                                    False
                                )
                                inv.InvoiceId = reader("id")
                                inv.ProcessBySupplier(model, strSupplierNumber)
                                debugDataNUP.Add(inv.debugData.ToString)
                                Dim invoice As String, invDate As String, dueDateModel As String, vatAmountModel As Decimal, totalModel As Decimal, orgNumber As String
                                invoice = Nothing
                                invDate = Nothing
                                dueDateModel = Nothing
                                totalModel = 0
                                vatAmountModel = 0
                                orgNumber = Nothing

                                ' All six lookups share one Try. A failing lookup leaves that
                                ' attribute and every one after it at the defaults set above.
                                Try
                                    invoice = inv.RecoveredAttributes("str_invoice_number")
                                    invDate = inv.RecoveredAttributes("str_invoice_date")
                                    dueDateModel = inv.RecoveredAttributes("str_due_date")
                                    totalModel = moneyToDecimal(inv.RecoveredAttributes("dec_total"))
                                    vatAmountModel = moneyToDecimal(inv.RecoveredAttributes("dec_vat_amount"))
                                    orgNumber = inv.RecoveredAttributes("str_organisation_number")
                                Catch ex As Exception
                                    Log.Error(ex, "Error invoice extraction" + ex.Message)
                                End Try

                                Dim invDateString As String = ""
                                Dim dueDateString As String = ""

                                Try
                                    ' Invoice numbers are cut to 16 characters, so a 20-character
                                    ' number keeps its first 16. If no number was recovered,
                                    ' .Length throws on Nothing, the whole date block is skipped,
                                    ' and both date strings stay empty.
                                    If invoice.Length > 16 Then
                                        invoice = invoice.Substring(0, 16)
                                    End If

                                    Dim dateDebugArray As New List(Of String)
                                    dateDebugArray.Add("Validate and sanity check dates from entity extraction")
                                    ' The raw model dates are passed to validDate together with
                                    ' the strings that are read afterwards as the checked dates.
                                    validDate(invDate, invDateString)
                                    validDate(dueDateModel, dueDateString)
                                    dateDebugArray.Add("invDateModel, invDateString = " & invDate & ", " & invDateString)
                                    dateDebugArray.Add("dueDateModel, dueDateString = " & dueDateModel & ", " & dueDateString)
                                    Dim dateTime1 As DateTime
                                    Dim dateTime2 As DateTime
                                    ' A log-only line that parses both dates again. The printed
                                    ' DateTime values are taken before the parses run, so they
                                    ' show the defaults.
                                    dateDebugArray.Add("DateTime.TryParse(" & invDateString & ", " & dateTime1 & ") And DateTime.TryParse(" & dueDateString & ", " & dateTime2 & ") = " & DateTime.TryParse(invDateString, dateTime1) & " And " & DateTime.TryParse(dueDateString, dateTime2))

                                    ' And evaluates both parses. When both parse and the invoice
                                    ' date is later than the due date, the two are swapped so the
                                    ' earlier one becomes the invoice date.
                                    If (DateTime.TryParse(invDateString, dateTime1) And DateTime.TryParse(dueDateString, dateTime2)) Then
                                        If dateTime1 > dateTime2 Then
                                            Dim t As String = dueDateString
                                            dueDateString = invDateString
                                            invDateString = t
                                        End If
                                    Else
                                        dateDebugArray.Add("invDateString.Length == dueDateString.Length => " & invDateString.Length & " == " & dueDateString.Length)
                                        dateDebugArray.Add("invDateString > dueDateString => " & invDateString & " > " & dueDateString)

                                        ' When parsing fails, two strings of equal length are
                                        ' compared as text and the larger one becomes the due
                                        ' date. This orders same-format values such as yyyy-MM-dd;
                                        ' strings of different length are left as they are.
                                        If invDateString.Length = dueDateString.Length Then
                                            If invDateString > dueDateString Then
                                                Dim t As String = dueDateString
                                                dueDateString = invDateString
                                                invDateString = t
                                            End If
                                        End If
                                    End If

                                    dateDebugArray.Add("invDateModel, invDateString = " & invDate & ", " & invDateString)
                                    dateDebugArray.Add("dueDateModel, dueDateString = " & dueDateModel & ", " & dueDateString)
                                    Log.Information(Join(dateDebugArray.ToArray(), " | "))
                                    debugDataNUP.Add("Date validation: " & Join(dateDebugArray.ToArray(), " | "))
                                Catch ex As Exception
                                End Try


                                Try
                                    ' Once the model path runs, its values replace the earlier
                                    ' ones even when they are empty. A Nothing value is written as
                                    ' an empty string by the final update, so it blanks the
                                    ' guessed value.
                                    If objOther.ContainsKey("str_auto_invoice_number") Then
                                        objOther("str_auto_invoice_number") = invoice
                                    Else
                                        objOther.Add("str_auto_invoice_number", invoice)
                                    End If
                                    If objOther.ContainsKey("str_invoice_number") Then
                                        objOther("str_invoice_number") = invoice
                                    Else
                                        objOther.Add("str_invoice_number", invoice)
                                    End If
                                Catch ex As Exception
                                    Log.Error(ex, "Error invoice extraction strInvoiceNumber" + ex.Message)
                                    debugDataNUP.Add("Error invoice extraction strInvoiceNumber" + ex.Message)
                                End Try

                                Try
                                    ' Only the auto and editable date columns are replaced. The
                                    ' _old copies keep the heuristic dates.
                                    If objOther.ContainsKey("str_auto_invoice_date") Then
                                        objOther("str_auto_invoice_date") = invDateString
                                    Else
                                        objOther.Add("str_auto_invoice_date", invDateString)
                                    End If
                                    If objOther.ContainsKey("str_invoice_date") Then
                                        objOther("str_invoice_date") = invDateString
                                    Else
                                        objOther.Add("str_invoice_date", invDateString)
                                    End If
                                Catch ex As Exception
                                    Log.Error(ex, "Error invoice extraction invDateString" + ex.Message)
                                    debugDataNUP.Add("Error invoice extraction invDateString" + ex.Message)
                                End Try

                                Try
                                    If objOther.ContainsKey("str_auto_due_date") Then
                                        objOther("str_auto_due_date") = dueDateString
                                    Else
                                        objOther.Add("str_auto_due_date", dueDateString)
                                    End If
                                    If objOther.ContainsKey("str_due_date") Then
                                        objOther("str_due_date") = dueDateString
                                    Else
                                        objOther.Add("str_due_date", dueDateString)
                                    End If
                                Catch ex As Exception
                                    Log.Error(ex, "Error invoice extraction dueDateString" + ex.Message)
                                    debugDataNUP.Add("Error invoice extraction dueDateString" + ex.Message)
                                End Try

                                Try
                                    If objOther.ContainsKey("dec_auto_total") Then
                                        ' An unrecovered total stays 0 and still replaces any
                                        ' heuristic total. Math.Abs stores the amount without its
                                        ' sign, and the sign is carried by the type check below
                                        ' instead.
                                        objOther("dec_auto_total") = toSQLdec(Math.Abs(totalModel))
                                    Else
                                        objOther.Add("dec_auto_total", toSQLdec(Math.Abs(totalModel)))
                                    End If
                                    If objOther.ContainsKey("dec_total") Then
                                        objOther("dec_total") = toSQLdec(Math.Abs(totalModel))
                                    Else
                                        objOther.Add("dec_total", toSQLdec(Math.Abs(totalModel)))
                                    End If
                                Catch ex As Exception
                                    Log.Error(ex, "Error invoice extraction total" + ex.Message)
                                    debugDataNUP.Add("Error invoice extraction total" + ex.Message)
                                End Try

                                Try
                                    If objOther.ContainsKey("dec_auto_vat_amount") Then
                                        objOther("dec_auto_vat_amount") = toSQLdec(Math.Abs(vatAmountModel))
                                    Else
                                        objOther.Add("dec_auto_vat_amount", toSQLdec(Math.Abs(vatAmountModel)))
                                    End If
                                    If objOther.ContainsKey("dec_vat_amount") Then
                                        objOther("dec_vat_amount") = toSQLdec(Math.Abs(vatAmountModel))
                                    Else
                                        objOther.Add("dec_vat_amount", toSQLdec(Math.Abs(vatAmountModel)))
                                    End If
                                Catch ex As Exception
                                    Log.Error(ex, "Error invoice extraction vatAmount" + ex.Message)
                                    debugDataNUP.Add("Error invoice extraction vatAmount" + ex.Message)
                                End Try

                                Try
                                    If objOther.ContainsKey("str_auto_organisation_number") Then
                                        objOther("str_auto_organisation_number") = orgNumber
                                    Else
                                        objOther.Add("str_auto_organisation_number", orgNumber)
                                    End If
                                    If objOther.ContainsKey("str_organisation_number") Then
                                        objOther("str_organisation_number") = orgNumber
                                    Else
                                        objOther.Add("str_organisation_number", orgNumber)
                                    End If
                                Catch ex As Exception
                                    Log.Error(ex, "Error invoice extraction orgNumber" + ex.Message)
                                    debugDataNUP.Add("Error invoice extraction orgNumber" + ex.Message)
                                End Try

                                ' A negative model total marks the invoice as a credit in both
                                ' type columns. The text from toSQLdec has its dots turned into
                                ' commas before CDbl parses it, so "-125.5" is read as "-125,5".
                                If CDbl(Replace(toSQLdec(totalModel), ".", ",")) < 0 Then
                                    Try
                                        If objOther.ContainsKey("str_auto_type_of_invoice") Then
                                            objOther("str_auto_type_of_invoice") = "K"
                                        Else
                                            objOther.Add("str_auto_type_of_invoice", "K")
                                        End If
                                        If objOther.ContainsKey("str_type_of_invoice") Then
                                            objOther("str_type_of_invoice") = "K"
                                        Else
                                            objOther.Add("str_type_of_invoice", "K")
                                        End If
                                    Catch ex As Exception
                                        Log.Error(ex, "Error invoice extraction str_type_of_invoice" + ex.Message)
                                        debugDataNUP.Add("Error invoice extraction str_type_of_invoice" + ex.Message)
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Supplier Invoice FEL: " & ex.ToString())
                            debugDataNUP.Add("ParseDetails: Supplier Invoice FEL: " & ex.ToString())
                        End Try

                        ' Proppose attesters
                        Try
                            Dim dbConnection4 = New SqlConnection(dsn)
                            dbConnection4.Open()

                            ' Selects the company's salesmen that pass the attestsupplierinvoice
                            ' access filter. The isnull defaults give empty text instead of null
                            ' names.
                            Dim command7 As New SqlCommand("SELECT id, isnull(str_name, '') as str_name, isnull(str_corporateno, '') as str_corporateno FROM salesman WHERE " & salesmanAccessSQL("salesman.id", "attestsupplierinvoice") & " and int_company = " & int_company, dbConnection4)
                            Dim reader2 As SqlDataReader = command7.ExecuteReader()

                            Dim proposedAttestersList = New List(Of String)
                            Dim proposedAttesters As String

                            While reader2.Read()
                                Dim attesterName As String = reader2("str_name")
                                Dim attesterCorporateNo As String = reader2("str_corporateno")
                                Dim attesterId As String = reader2("id")

                                ' The name is used as a case-insensitive regex pattern on the
                                ' domain-adjusted text. An empty name is an empty pattern, which
                                ' matches any text.
                                Dim resultName = Regex.IsMatch(strOCRData, attesterName, RegexOptions.IgnoreCase)

                                ' Matching ids are kept in reader order, up to 10 of them.
                                If resultName And (proposedAttestersList.Count < 10) Then
                                    proposedAttestersList.Add(attesterId)
                                End If
                            End While

                            proposedAttesters = String.Join(",", proposedAttestersList.ToArray())
                            ' The key is always added, even when no attester matched, so the
                            ' column is always set, as an empty string when the list is empty.
                            objOther.Add("str_proposed_attesters", proposedAttesters)
                            dbConnection4.Close()
                            reader2.Close()
                        Catch ex As Exception
                            Log.Error(ex, "ParseDetails: Proppose attesters FEL: " & ex.ToString())
                            debugDataNUP.Add("ParseDetails: Proppose attesters FEL: " & ex.ToString())
                        End Try

                        Log.Information(Join(debugData.ToArray(), vbNewLine))

                        Dim invoiceNumber As String = Nothing
                        ' The QR values are written through the indexer, which adds or replaces,
                        ' so they override every guess above. They are applied only to rows that
                        ' have OCR text, because this code sits inside the OCR check.
                        If supplierinvoiceService.TryGetQrData("str_invoice_number", qrDataResult, invoiceNumber) Then
                            objOther("str_invoice_number") = invoiceNumber
                            objOther("str_auto_invoice_number") = invoiceNumber
                        End If

                        Dim creditNumber As String = Nothing
                        If supplierinvoiceService.TryGetQrData("str_credit_number", qrDataResult, creditNumber) Then
                            objOther("str_credit_number") = creditNumber
                            objOther("str_auto_credit_number") = creditNumber
                        End If

                        Dim invoiceDate As String = Nothing
                        If supplierinvoiceService.TryGetQrData("str_invoice_date", qrDataResult, invoiceDate) Then
                            objOther("str_invoice_date") = invoiceDate
                            objOther("str_auto_invoice_date") = invoiceDate
                        End If

                        Dim dueDate As String = Nothing
                        If supplierinvoiceService.TryGetQrData("str_due_date", qrDataResult, dueDate) Then
                            objOther("str_due_date") = dueDate
                            objOther("str_auto_due_date") = dueDate
                        End If

                        Dim total As String = Nothing
                        If supplierinvoiceService.TryGetQrData("dec_total", qrDataResult, total) Then
                            ' The QR total goes through moneyToDecimal and then twice through
                            ' toSQLdec. Unlike the OCR and model amounts, the QR amounts are
                            ' stored without Math.Abs.
                            Dim total_sql = toSQLdec(moneyToDecimal(total))
                            objOther("dec_total") = toSQLdec(total_sql)
                            objOther("dec_auto_total") = toSQLdec(total_sql)
                        End If

                        Dim vatAmountDigit As String = Nothing
                        If supplierinvoiceService.TryGetQrData("dec_vat_amount", qrDataResult, vatAmountDigit) Then
                            Dim total_sql = toSQLdec(moneyToDecimal(vatAmountDigit))
                            objOther("dec_vat_amount") = total_sql
                            objOther("dec_auto_vat_amount") = total_sql
                        End If

                        Dim currencyCode As String = Nothing
                        If supplierinvoiceService.TryGetQrData("str_currency_code", qrDataResult, currencyCode) Then
                            objOther("str_currency_code") = currencyCode
                            objOther("str_auto_currency_code") = currencyCode
                        End If
                    End If

                    ' The hash is the row id followed by a generated string, so each hash starts
                    ' with its own row id. It is set for every row, including rows without OCR
                    ' text.
                    objOther.Add("str_hash", reader("id") & generatePassword(1 * 48, 1 * 16, 1 * 16, 1 * 16))
                    Dim strSQL As String = "update supplierinvoice set "

                    Try
                        ' The status number also names the timestamp column, so status 8 stamps
                        ' time_status8 and status 1 stamps time_status1.
                        If verificationActive Then
                            strSQL &= "int_status = " & 8 & ", time_status" & 8 & " = getdate()"
                            Dim strURL As String = api_central & "supplierinvoice.asp?todo=insert"
                            Dim req As HttpWebRequest = WebRequest.Create(strURL)
                            ' AddCentralSecret adds the central service's credentials to the
                            ' request headers before any body is written.
                            AddCentralSecret(req.Headers)

                            Dim str1 As New StringBuilder
                            Dim requestCollection As New Specialized.NameValueCollection
                            ' The supplier number, name and both giro values are sent only when a
                            ' supplier name is set. Otherwise all four go out as empty strings,
                            ' while the other fields are sent as found, with "" for any missing
                            ' key.
                            Dim supplierNameIsset As Boolean = Trim(valueIfContainsKey(objOther, "str_supplier_name", "")) <> ""
                            requestCollection.Add("str_systemid", systemid)
                            requestCollection.Add("int_localid", reader("id"))
                            requestCollection.Add("int_company", int_company)
                            requestCollection.Add("str_hash", objOther("str_hash"))
                            requestCollection.Add("str_supplier_number", IIf(supplierNameIsset, valueIfContainsKey(objOther, "str_supplier_number", ""), ""))
                            requestCollection.Add("str_supplier_name", IIf(supplierNameIsset, valueIfContainsKey(objOther, "str_supplier_name", ""), ""))
                            requestCollection.Add("str_bgiro", IIf(supplierNameIsset, str_our_bgiro, ""))
                            requestCollection.Add("str_pgiro", IIf(supplierNameIsset, str_our_pgiro, ""))
                            requestCollection.Add("str_organisation_number", valueIfContainsKey(objOther, "str_organisation_number", ""))
                            requestCollection.Add("str_invoice_number", valueIfContainsKey(objOther, "str_invoice_number", ""))
                            requestCollection.Add("str_type_of_invoice", valueIfContainsKey(objOther, "str_type_of_invoice", ""))
                            requestCollection.Add("str_invoice_date", valueIfContainsKey(objOther, "str_invoice_date", ""))
                            requestCollection.Add("str_due_date", valueIfContainsKey(objOther, "str_due_date", ""))
                            requestCollection.Add("dec_vat_amount", valueIfContainsKey(objOther, "dec_vat_amount", ""))
                            requestCollection.Add("dec_total", valueIfContainsKey(objOther, "dec_total", ""))
                            For Each strKey As String In requestCollection.Keys
                                ' Builds a form-urlencoded body in insertion order, such as
                                ' "str_systemid=abc&int_localid=17&...". Each value is URL-encoded
                                ' and no & comes before the first pair.
                                str1.Append(IIf(str1.Length > 0, "&", "") & strKey & "=" & HttpUtility.UrlEncode(requestCollection.Get(strKey)))
                            Next
                            Dim byt1 As Byte() = Encoding.UTF8.GetBytes(str1.ToString)
                            req.Method = "POST"
                            req.ContentType = "application/x-www-form-urlencoded"
                            req.ContentLength = byt1.Length
                            Try
                                Dim str4 As System.IO.Stream = req.GetRequestStream
                                str4.Write(byt1, 0, byt1.Length)
                                str4.Close()
                                ' The response body is read and then dropped.
                                Dim res As WebResponse = req.GetResponse()
                                Dim responseReader As New System.IO.StreamReader(res.GetResponseStream())
                                Dim responseData As String = responseReader.ReadToEnd
                                res.Close()
                            Catch ex As Exception
                                ' A failed request is rethrown with the URL and the body, which
                                ' ends this Try before the update runs. The row keeps status 0 and
                                ' is parsed again on the next run.
                                Throw New Exception("Failed to send request " & strURL & " with data " & str1.ToString, ex)
                            End Try
                        Else
                            strSQL &= "int_status = " & 1 & ", time_status" & 1 & " = getdate()"
                        End If

                        Dim aCmd As New SqlCommand()
                        aCmd.Connection = conn2
                        If objOther.Count > 0 Then
                            Dim assignments As New List(Of String)
                            For Each pair In objOther
                                ' Each key becomes a numbered parameter of type NVarChar(max),
                                ' because size -1 means max.
                                ' {"dec_total":"100.00","str_hash":"17ab"} gives "..., dec_total =
                                ' @p0, str_hash = @p1 where id = 17".
                                Dim parameterName As String = "@p" & assignments.Count
                                assignments.Add(pair.Key & " = " & parameterName)
                                ' A Nothing value is written as "", never as NULL.
                                aCmd.Parameters.Add(parameterName, SqlDbType.NVarChar, -1).Value = If(pair.Value, "")
                            Next
                            strSQL &= ", " & String.Join(", ", assignments)
                        End If

                        strSQL = strSQL & " where id = " & reader("id")
                        aCmd.CommandText = strSQL
                        aCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        Log.Error(ex, "ParseDetails: SQL FEL: " & ex.ToString())
                        ' The failed SQL is logged without its parameter values.
                        Log.Information("SQL String: " & strSQL)
                    End Try
                Catch ex As Exception
                    ' A failure anywhere in the row is logged together with that row's debug data,
                    ' and the loop goes on with the next row.
                    Log.Error(ex, "ParseDetails: FEL: " & ex.ToString())
                    Log.Information("Debug data: " & Join(debugDataNUP.ToArray(), " | "))
                End Try
            End While

            reader.Close()
            connection.Close()
        Catch ex As Exception
            ' An error outside the row loop, such as in the select or the supplier load, ends the
            ' whole pass; the rows stay at status 0.
            Log.Error(ex, "ParseDetails: FEL: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Maps the short keys of a JSON-like QR payload onto supplierinvoice column names and returns
    ''' the resulting column map. Supplier-related QR keys also go into the returned map, while the
    ''' ByRef supplierFields argument only receives derived giro values.
    ''' </summary>
    Function parseQRData(QRString As String, ByRef supplierFields As Dictionary(Of String, String)) As Dictionary(Of String, String)
        ' Keeps only the first brace-enclosed run of "key":value pairs. No match gives "", which
        ' leads to the empty result below.
        QRString = Regex.Match(QRString, "\{((""\w+"":""?.*""?)[,]?)+\}").Value

        ' Keys and values are collected separately and paired by position.
        ' {"iref":"123","due":450.00} gives the keys iref and due with the values :"123" and
        ' :450.00.
        Dim names As String() = (From match As Match In Regex.Matches(QRString, """(\w+)"":") Select match.Groups(1).Value).ToArray()
        ' A value is either a number that may contain dots, commas or dashes, a quoted string, or
        ' a bare colon for an empty value.
        Dim regexValues As String() = (From match As Match In Regex.Matches(QRString, "(:\d+([\.\,-\d]+)?|:""[^""]*""|:)") Select match.Groups(0).Value).ToArray()
        Dim returnArray As New Dictionary(Of String, String)

        If (QRString = "") Then
            Return returnArray
        End If

        ' Each QR key maps to a comma-separated list of target columns, and an empty list means
        ' the key is dropped.
        Dim qrFields As New Dictionary(Of String, String) From {
            {"uqr", ""},
            {"tp", "str_auto_type_of_invoice,str_type_of_invoice"},
            {"cc", ""},
            {"iref", "str_invoice_number,str_auto_invoice_number"},
            {"cr", "str_credit_number"},
            {"idt", "str_auto_invoice_date,str_invoice_date"},
            {"ddt", "str_due_date,str_auto_due_date"},
            {"due", "dec_total,dec_auto_total"},
            {"cur", "str_currency_code,str_auto_currency_code"},
            {"vat", "dec_auto_vat_amount,dec_vat_amount"},
            {"vh", ""},
            {"vm", ""},
            {"vl", ""},
            {"bc", ""}
        }

        Dim supplierFieldsData As New Dictionary(Of String, String) From {
            {"cid", "str_organisation_number"},
            {"nme", "str_supplier_name,str_auto_supplier_name"},
            {"adr", ""},
            {"pt", "str_payment_type"},
            {"acc", "str_account"}
        }

        ' Only keys listed here are used. Keys such as cc, vh, vm, vl, bc and adr are skipped even
        ' though they appear in the maps above.
        Dim type As New Dictionary(Of String, String) From {
            {"uqr", "str"},
            {"tp", "str"},
            {"pt", "str"},
            {"acc", "str"},
            {"iref", "str"},
            {"cr", "str"},
            {"idt", "str"},
            {"ddt", "str"},
            {"due", "dec"},
            {"cur", "str"},
            {"vat", "dec"},
            {"cid", "str"},
            {"nme", "str"}
        }

        For index As Integer = 0 To names.Length - 1
            ' The colon and the quotes are trimmed, so :"123" becomes 123 and :450.00 becomes
            ' 450.00.
            Dim value As String = regexValues(index).Trim(":"c).Trim(""""c)
            Dim name As String = names(index)
            Dim qrDataKeys As List(Of String) = New List(Of String)

            If (type.ContainsKey(name)) Then
                If (qrFields.ContainsKey(name)) Then
                    qrDataKeys = qrFields(name).Split(","c).ToList()
                End If
                ' A key present in both maps takes the supplier map's columns. No key is present
                ' in both at the moment.
                If (supplierFieldsData.ContainsKey(name)) Then
                    qrDataKeys = supplierFieldsData(name).Split(","c).ToList()
                End If

                ' String values go through toSQLstr and amounts through toSQLdec before they are
                ' stored.
                If (type(name) = "str") Then
                    value = toSQLstr(value)
                ElseIf (type(names(index)) = "dec") Then
                    value = toSQLdec(value)
                End If

                ' The value is copied into every named column. Add throws on a duplicate, so a key
                ' repeated in the payload ends the function with an exception.
                For Each fieldName As String In qrDataKeys.Select(Function(t) t).Where(Function(t) t <> "")
                    returnArray.Add(fieldName, value)
                Next
            End If
        Next

        Try
            ' These checks read the caller's supplierFields. For BG, a leading label such as "BG:
            ' " is removed from the account, so "BG: 123-4567" becomes "123-4567", which is added
            ' as str_auto_bgiro. Any failure is logged and skipped.
            If (supplierFields.ContainsKey("str_payment_type")) Then
                If (supplierFields("str_payment_type") = "BG") Then
                    Dim str_bgiro As String = Regex.Replace(supplierFields("str_account"), "\w+:\s", "")
                    supplierFields.Add("str_auto_bgiro", str_bgiro)
                ElseIf (returnArray("str_payment_type") = "PG") Then
                    Dim str_pgiro As String = Regex.Replace(supplierFields("str_account"), "\w+:\s", "")
                    supplierFields.Add("str_auto_pgiro", str_pgiro)
                End If
            End If
        Catch ex As Exception
            Log.Error(ex, "Error parseQRData: Resolve str_payment_type - " & ex.Message)
        End Try

        Try
            ' A type of 1 becomes F and a type of 2 becomes K, and any other value is kept as it
            ' is. For a credit, minus signs are stripped from the total and VAT columns, so
            ' "-450.00" becomes "450.00".
            If (returnArray.ContainsKey("str_type_of_invoice")) Then
                If (returnArray("str_type_of_invoice") = "1") Then
                    returnArray("str_type_of_invoice") = "F"
                    returnArray("str_auto_type_of_invoice") = "F"
                ElseIf (returnArray("str_type_of_invoice") = "2") Then
                    returnArray("str_type_of_invoice") = "K"
                    returnArray("str_auto_type_of_invoice") = "K"
                    If (returnArray.ContainsKey("dec_total")) Then
                        returnArray("dec_total") = Replace(returnArray("dec_total"), "-", "")
                        returnArray("dec_auto_total") = Replace(returnArray("dec_auto_total"), "-", "")
                    End If
                    If (returnArray.ContainsKey("dec_vat_amount")) Then
                        returnArray("dec_vat_amount") = Replace(returnArray("dec_vat_amount"), "-", "")
                        returnArray("dec_auto_vat_amount") = Replace(returnArray("dec_auto_vat_amount"), "-", "")
                    End If
                End If
            End If
        Catch ex As Exception
            Log.Error(ex, "Error parseQRData: Resolve invoice type - " & ex.Message)
        End Try

        Try
            ' Compact yyyymmdd dates become yyyy-mm-dd. A shorter value, for example one of four
            ' characters, ends with the missing parts empty, such as the four characters followed
            ' by two dashes.
            If (returnArray.ContainsKey("str_due_date")) Then
                returnArray("str_due_date") = Mid(returnArray("str_due_date"), 1, 4) & "-" & Mid(returnArray("str_due_date"), 5, 2) & "-" & Mid(returnArray("str_due_date"), 7, 2)
            End If
            If (returnArray.ContainsKey("str_auto_due_date")) Then
                returnArray("str_auto_due_date") = Mid(returnArray("str_auto_due_date"), 1, 4) & "-" & Mid(returnArray("str_auto_due_date"), 5, 2) & "-" & Mid(returnArray("str_auto_due_date"), 7, 2)
            End If
            If (returnArray.ContainsKey("str_auto_invoice_date")) Then
                returnArray("str_auto_invoice_date") = Mid(returnArray("str_auto_invoice_date"), 1, 4) & "-" & Mid(returnArray("str_auto_invoice_date"), 5, 2) & "-" & Mid(returnArray("str_auto_invoice_date"), 7, 2)
            End If
            If (returnArray.ContainsKey("str_invoice_date")) Then
                returnArray("str_invoice_date") = Mid(returnArray("str_invoice_date"), 1, 4) & "-" & Mid(returnArray("str_invoice_date"), 5, 2) & "-" & Mid(returnArray("str_invoice_date"), 7, 2)
            End If
        Catch ex As Exception
            Log.Error(ex, "Error parseQRData: Abs of total and vat - " & ex.Message)
        End Try
        Return returnArray
    End Function

    ''' <summary>
    ''' Runs one sync pass for the global config, chosen by its resource type. A null resource type
    ''' makes every comparison Nothing, which If treats as False, so no branch runs.
    ''' </summary>
    Sub syncHandlerSupplierinvoice()
        Dim company As Integer? = __global__externalSyncConfig.Company
        Dim resourceType As Integer? = __global__externalSyncConfig.ResourceType

        ' Parameter1 is the share folder and must end with a backslash, because "pdf\" and "txt\"
        ' are appended to it directly. Parameter2 = "1" turns on the pdftotxt conversion.
        If resourceType = 25 Then
            Dim share_folder As String = __global__externalSyncConfig.Parameter1
            Dim run_txt2punchedtxt As String = __global__externalSyncConfig.Parameter2
            Dim connection As SqlConnection = New SqlConnection(dsn)
            Try
                For Each filePath As String In System.IO.Directory.GetFiles(share_folder, "*.pdf", SearchOption.AllDirectories)
                    ' Every PDF anywhere under the share, except those already in pdf\ or txt\, is
                    ' moved into pdf\ under a lowercase name. The prefix check ignores case.
                    If LCase(Left(filePath, Len(share_folder & "pdf\"))) <> LCase(share_folder & "pdf\") And LCase(Left(filePath, Len(share_folder & "txt\"))) <> LCase(share_folder & "txt\") Then
                        Dim lcasefilename As String = LCase(Path.GetFileName(filePath))
                        Try
                            FileSerial += 1
                            Dim filename As String = lcasefilename
                            ' File.Move fails when pdf\ already holds that name. The failure is
                            ' only logged, and the file stays where it is for the next run.
                            System.IO.File.Move(filePath, share_folder & "pdf\" & filename)
                            Dim filepathfolder = Path.GetDirectoryName(filePath)
                            ' A folder left without files is removed. Directory.Delete without
                            ' recursion fails on a folder that still has subfolders, and that
                            ' failure only reaches the log.
                            If (System.IO.Directory.GetFiles(filepathfolder)).Length = 0 Then
                                System.IO.Directory.Delete(filepathfolder)
                            End If
                        Catch ex As Exception
                            Log.Error(ex, "CopyFiles: FEL: " & ex.ToString())
                        End Try
                    End If
                Next
            Catch ex As Exception
                Log.Error(ex, "CopyFiles: FEL: " & ex.Message)
            End Try

            System.Threading.Thread.Sleep(1000)

            Try
                For Each pdfFile As String In System.IO.Directory.GetFiles(share_folder & "pdf\", "*.pdf", SearchOption.TopDirectoryOnly)
                    Try
                        FileSerial += 1
                        Dim filename As String = LCase(Path.GetFileName(pdfFile))
                        ' Conversion runs only when enabled and only when no .txt of that name
                        ' exists yet. Shell waits with a hidden window until pdftotxt exits.
                        ' Replace turns every ".pdf" in the name into ".txt".
                        If run_txt2punchedtxt = "1" And Not (System.IO.File.Exists(share_folder & "txt\" & Replace(filename, ".pdf", ".txt"))) Then
                            Shell(share_folder & "pdftotxt """ & share_folder & "pdf\" & filename & """ """ & share_folder & "txt\" & Replace(filename, ".pdf", ".txt") & """", AppWinStyle.Hide, True)
                        End If
                    Catch ex As Exception
                        Log.Error(ex, "OCR: FEL: " & ex.ToString())
                    End Try
                Next
            Catch ex As Exception
                Log.Error(ex, "OCR: FEL: " & ex.Message)
            End Try

            Try
                Dim arrFiles() As String = Directory.GetFiles(share_folder & "pdf\")
                Dim arrFiles2() As String
                arrFiles2 = Directory.GetFiles(share_folder & "txt\")

                For Each strPath As String In arrFiles
                    Dim pdfName As String = LCase(Path.GetFileName(strPath))
                    ' Takes the name up to the last dot. A name without any dot makes Left throw,
                    ' which ends the whole import loop in the outer catch.
                    Dim ftxt As String = Left(pdfName, InStrRev(pdfName, ".") - 1)

                    If Mid(pdfName, InStrRev(pdfName, ".") + 1) = "pdf" Then
                        Log.Information("InsertInvoices: Processar pdf: " & strPath)

                        Dim b_ocr_ok As Boolean = True
                        Dim strFileContent As String = ""

                        For Each strPath2 As String In arrFiles2
                            Dim file2 As String = LCase(Path.GetFileName(strPath2))
                            Dim fext2 As String = Mid(file2, InStrRev(file2, ".") + 1)

                            ' A .txt with the same base name supplies the OCR text. Any other file
                            ' with that base name means the conversion is not finished, and the
                            ' PDF is left for a later run.
                            If Path.GetFileNameWithoutExtension(file2) = ftxt Then
                                If fext2 = "txt" Then
                                    Log.Information("InsertInvoices: Läser in textfil: " & strPath2)
                                    Dim readText As StreamReader = New StreamReader(strPath2, System.Text.Encoding.Default)
                                    strFileContent &= readText.ReadToEnd
                                    readText.Close()
                                Else
                                    Log.Information("InsertInvoices: Avbryter, OCR ej klar: " & strPath2)
                                    b_ocr_ok = False
                                    Exit For
                                End If
                            End If
                        Next

                        ' A PDF whose text file is missing or empty is not imported and stays in
                        ' pdf\.
                        If b_ocr_ok And strFileContent <> "" Then
                            Log.Information("OCR klar, läser in pdf till databas: " & strPath)

                            Dim fs As System.IO.FileStream = New System.IO.FileStream(strPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            Dim byteLen As Integer = Convert.ToInt32(fs.Length)
                            Dim byteArray(byteLen - 1) As Byte
                            fs.Read(byteArray, 0, byteLen)
                            fs.Close()
                            connection.Open()
                            ' Checks whether the supplierinvoice_blob table exists. Without it,
                            ' only the file size and name are stored, not the PDF bytes.
                            Dim blobCheckReader As SqlDataReader = New SqlCommand("select * from information_schema.tables where table_name = 'supplierinvoice_blob'", connection).ExecuteReader
                            Dim blobCheck As Boolean = blobCheckReader.Read()
                            blobCheckReader.Close()

                            Dim blobParam As New SqlParameter("@invoiceblob", SqlDbType.Binary, byteArray.Length, ParameterDirection.Input.ToString)
                            blobParam.Value = byteArray
                            ' The new row starts at status 0, so parseDetails picks it up later in
                            ' this same pass. scope_identity returns its id for the blob insert.
                            Dim insertCmd As New SqlCommand("insert into supplierinvoice (int_filesize, str_filename, str_ocrdata, int_company, int_status, int_exported, time_created, int_exclude_for_training) values (@int_filesize, @str_filename, @str_ocrdata, @int_company, 0, 0, getdate(), 0); select scope_identity();", connection)
                            insertCmd.Parameters.AddWithValue("@int_filesize", byteArray.Length)
                            insertCmd.Parameters.AddWithValue("@str_filename", pdfName)
                            insertCmd.Parameters.AddWithValue("@str_ocrdata", strFileContent)
                            insertCmd.Parameters.AddWithValue("@int_company", company)
                            Dim insertId As Object = insertCmd.ExecuteScalar()

                            If blobCheck Then
                                Dim insert As New SqlCommand(String.Format("insert into supplierinvoice_blob (bin_invoice, int_supplierinvoice) values (@invoiceblob, {0})", insertId), connection)
                                insert.Parameters.Add(blobParam)
                                insert.ExecuteNonQuery()
                            End If
                            connection.Close()

                            ' The PDF and its matching text files are deleted only after the row
                            ' and the blob have been written.
                            System.IO.File.Delete(strPath)

                            For Each strPath2 As String In arrFiles2
                                If Path.GetFileNameWithoutExtension(strPath2) = ftxt Then System.IO.File.Delete(strPath2)
                            Next
                        End If
                    End If
                Next

            Catch ex As Exception
                Log.Error(ex, "CopyFiles: FEL: " & ex.Message)
            End Try

            ' parseDetails opens the connection only if it is closed, so it can reuse this one. It
            ' runs with no central verification and no work-order mode.
            parseDetails(connection, company, False, False)
            Dim cmdLsync1 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
            cmdLsync1.ExecuteNonQuery()
        ElseIf resourceType = 147 Then
            Dim share_folder As String = __global__externalSyncConfig.Parameter1
            Dim strSupplierid As String = Trim(__global__externalSyncConfig.Parameter2)
            Dim isworkorder As String = Trim(__global__externalSyncConfig.Parameter12)
            Dim processeddoc As String = share_folder + "\processed\"
            If Not System.IO.Directory.Exists(processeddoc) Then
                System.IO.Directory.CreateDirectory(processeddoc)
            End If
            Dim files() As String
            files = System.IO.Directory.GetFiles(share_folder, "*.txt")
            Dim connection As New SqlConnection(dsn)
            For Each dataFile As String In files
                Log.Information($"LandeDor - Processing file(Company {strSupplierid}): {dataFile}")
                ' Files whose name contains "mail", with that exact case, are flagged as e-mail in
                ' int_email.
                Dim email As Integer = IIf(System.IO.Path.GetFileName(dataFile).Contains("mail"), 1, 0)

                ' The raw text is kept for str_devoitdata, which also keeps these rows out of
                ' parseDetails. The second read is split on ";" with the surrounding double quotes
                ' trimmed, so "123";"INV9" gives 123 and INV9.
                Dim fileData As String = File.ReadAllText(dataFile, System.Text.Encoding.Default)
                Dim parsedData As String() = File.ReadAllText(dataFile, System.Text.Encoding.Default) _
            .Split(";"c) _
            .Select(Function(row) row.Trim(""""c)) _
            .ToArray
                ' A file is handled only when its first field equals Parameter2 and its last field
                ' names a file in the folder; any other file stays in place. The file actually
                ' read is field 29, which is the last field when a row has exactly 30 fields.
                If parsedData(0) = strSupplierid And System.IO.File.Exists(share_folder & "/" & parsedData(parsedData.Length - 1)) Then

                    Dim supplierdata As String = parsedData(0)
                    Dim invoicenumber As String = parsedData(1)
                    Dim str_invoicedate As String = parsedData(2)
                    Dim invoiceamount As String = parsedData(3)
                    Dim paymentdate As String = parsedData(4)
                    ' The currency is fixed to SEK. The amounts are parsed with Double.Parse in
                    ' the current culture, so with a comma culture "125,50" is read as 125.5.
                    Dim invoicecurency As String = "SEK"
                    Dim invoicenet As Double = Double.Parse(parsedData(6))
                    Dim vatAmount As Double = Double.Parse(parsedData(7))
                    Dim totalinvoiceamount As Double = Double.Parse(parsedData(8))
                    Dim pgiro As String = parsedData(9)
                    Dim bgiro As String = parsedData(10)
                    Dim organisationnumber As String = parsedData(13)
                    Dim projectnumber As String = parsedData(15)
                    Dim workorderprojectnumber As String = parsedData(16)
                    Dim workorderid As Integer = 0
                    connection.Open()
                    ' In work-order mode field 16 is taken as a work order id. A found work order
                    ' replaces the field with its project number.
                    If isworkorder = "1" Then
                        Dim getworkorder = New SqlCommand("select id, str_project from workorderview with(nolock) where int_company = " & company & " and id = " & toSQLint(workorderprojectnumber), connection).ExecuteReader
                        If getworkorder.Read() Then
                            workorderid = getworkorder("id")
                            workorderprojectnumber = getworkorder("str_project")
                        End If
                        getworkorder.Close()
                    End If

                    ' Without a work order, field 16 must be a known project of this company;
                    ' otherwise the project is cleared.
                    If workorderid = 0 Then
                        Dim checkprojectnumber = New SqlCommand("select id from projectview with(nolock) where int_company = " & company & " and str_project = '" & toSQLstr(workorderprojectnumber) & "'", connection).ExecuteReader
                        If Not checkprojectnumber.Read() Then

                            workorderprojectnumber = ""
                        End If
                        checkprojectnumber.Close()
                    End If


                    connection.Close()
                    ' Integer.Parse throws on a segment that is not a number, and nothing in this
                    ' branch catches it. The exception then leaves the handler, and the remaining
                    ' files wait for the next run.
                    Dim pro0 As Integer = Integer.Parse(getProjectSegments(workorderprojectnumber, 0))
                    Dim pro1 As Integer = Integer.Parse(getProjectSegments(workorderprojectnumber, 1))
                    Dim pro2 As Integer = Integer.Parse(getProjectSegments(workorderprojectnumber, 2))

                    Dim deliveryid As String = parsedData(28)
                    Dim trans_file As String = parsedData(29)
                    ' A positive net amount makes an invoice; zero or a negative net amount makes
                    ' a credit (K).
                    Dim invoicetype = IIf(invoicenet > 0, "F", "K")
                    Dim bytes As Byte()
                    Dim fs As System.IO.FileStream = New System.IO.FileStream(share_folder & "/" & trans_file, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                    Dim byteLen As Integer = Convert.ToInt32(fs.Length)
                    ReDim bytes(byteLen - 1)
                    fs.Read(bytes, 0, byteLen)
                    fs.Close()
                    fs.Dispose()

                    connection.Open()
                    Dim blobCheckReader As SqlDataReader = New SqlCommand("select * from information_schema.tables where table_name = 'supplierinvoice_blob'", connection).ExecuteReader
                    Dim blobCheck As Boolean = blobCheckReader.Read()
                    blobCheckReader.Close()

                    Dim str_auto_bgiro = ""
                    Dim str_proposed_supplier_number = ""
                    Dim str_proposed_supplier_name = ""
                    Try
                        Dim sqlSupplierBysupplierno = "select str_number, str_name from imported_supplier with(nolock) where int_company = @int_company and "
                        Dim sqlSupplierSearch As String = ""
                        ' The supplier is looked up by bankgiro, plusgiro or both. Each is
                        ' compared both with the stored value and with that value with its dashes
                        ' removed.
                        If bgiro <> "" And pgiro <> "" Then
                            sqlSupplierSearch = "(REPLACE(str_bgiro, '-', '') = @str_bgiro_stripped or str_bgiro = @str_bgiro_stripped) or (REPLACE(str_pgiro, '-', '') = @str_pgiro_stripped or str_pgiro = @str_pgiro_stripped)"
                        ElseIf bgiro <> "" Then 'if pgiro missing
                            sqlSupplierSearch = "REPLACE(str_bgiro, '-', '') = @str_bgiro_stripped or str_bgiro = @str_bgiro_stripped"
                        ElseIf pgiro <> "" Then 'if bgiro missing
                            sqlSupplierSearch = "REPLACE(str_pgiro, '-', '') = @str_pgiro_stripped or str_pgiro = @str_pgiro_stripped"
                        End If
                        sqlSupplierBysupplierno = sqlSupplierBysupplierno & sqlSupplierSearch
                        Dim cmd As New SqlCommand(sqlSupplierBysupplierno, connection)
                        cmd.Parameters.AddWithValue("@str_pgiro_stripped", pgiro)
                        cmd.Parameters.AddWithValue("@str_bgiro_stripped", bgiro)
                        cmd.Parameters.AddWithValue("@int_company", Integer.Parse(company))
                        Dim reader As SqlDataReader = cmd.ExecuteReader

                        ' When several suppliers match, the last row read wins.
                        While reader.Read()
                            str_proposed_supplier_number = reader("str_number")
                            str_proposed_supplier_name = reader("str_name")
                        End While

                        str_proposed_supplier_number = IIf(str_proposed_supplier_number Is Nothing, "", str_proposed_supplier_number)
                        reader.Close()

                    Catch ex As Exception
                        Log.Error(ex, "LandeDor - Error on inserting supplierinvoice with error message: " & ex.Message)
                        connection.Close()
                    End Try
                    connection.Close()
                    ' Looks for a status-0 row of this company whose file name is the attachment.
                    ' The open reader is why the update below runs on its own connection.
                    Dim selectquery As String = $"select * from supplierinvoice where int_company = {company} and str_filename = @str_filename and int_status = {0}"
                    connection.Open()
                    Dim selectCmd As New SqlCommand(selectquery, connection)
                    selectCmd.Parameters.AddWithValue("@str_filename", trans_file)
                    Dim getsupplierinvoice As SqlDataReader = selectCmd.ExecuteReader
                    'Get the right id of the supplierinvoice if record exits.
                    If getsupplierinvoice.Read() Then
                        Dim tmpInvoiceid As Object = getsupplierinvoice("id")
                        Dim tmpConn = New SqlConnection(dsn)
                        tmpConn.Open()

                        ' An existing row is completed in place with status 1 and time_status1.
                        ' Its file size and blob are left as they are.
                        Dim tmpSQL As String = "update supplierinvoice set int_status = @int_status, time_status" & 1 & " = getdate(), str_type_of_invoice = @str_type_of_invoice, str_supplier_number = @str_supplier_number, str_supplier_name = @str_supplier_name, str_customer_number = @str_customer_number, str_invoice_number = @str_invoice_number,str_project = @str_project, int_project0 = @int_project0, int_project1 = @int_project1, int_project2 = @int_project2, dec_total = @dec_total, dec_vat_amount = @dec_vat_amount, str_currency_code = @str_currency_code, str_invoice_date = @str_invoice_date, str_due_date = @str_due_date, str_auto_bgiro = @str_auto_bgiro, str_auto_pgiro = @str_auto_pgiro, str_organisation_number = @str_organisation_number, str_comments = @str_comments, str_devoitdata  = @str_devoitdata, int_workorder = @int_workorder where id = @id"
                        Dim tmpCmd As SqlCommand = New SqlCommand(tmpSQL, tmpConn)
                        tmpCmd.Parameters.AddWithValue("@int_status", 1)
                        tmpCmd.Parameters.AddWithValue("@str_type_of_invoice", invoicetype)
                        tmpCmd.Parameters.AddWithValue("@str_supplier_number", str_proposed_supplier_number)
                        tmpCmd.Parameters.AddWithValue("@str_supplier_name", str_proposed_supplier_name)
                        tmpCmd.Parameters.AddWithValue("@str_customer_number", "")
                        tmpCmd.Parameters.AddWithValue("@str_invoice_number", invoicenumber)
                        tmpCmd.Parameters.AddWithValue("@str_project", workorderprojectnumber)
                        tmpCmd.Parameters.AddWithValue("@int_project0", pro0)
                        tmpCmd.Parameters.AddWithValue("@int_project1", pro1)
                        tmpCmd.Parameters.AddWithValue("@int_project2", pro2)
                        ' A missing work order is stored as NULL. IIf evaluates both branches,
                        ' which is harmless here.
                        tmpCmd.Parameters.AddWithValue("@int_workorder", IIf(workorderid = 0, DBNull.Value, workorderid))
                        ' Amounts are stored without their sign, and the invoice type carries the
                        ' credit instead.
                        tmpCmd.Parameters.AddWithValue("@dec_total", Math.Abs(totalinvoiceamount))
                        tmpCmd.Parameters.AddWithValue("@dec_vat_amount", Math.Abs(vatAmount))
                        tmpCmd.Parameters.AddWithValue("@str_currency_code", invoicecurency)
                        ' An 8-digit yyyymmdd becomes yyyy-mm-dd. Mid with no length keeps
                        ' anything after the 8th character on the end of the day part.
                        tmpCmd.Parameters.AddWithValue("@str_invoice_date", Left(str_invoicedate, 4) & "-" & Mid(str_invoicedate, 5, 2) & "-" & Mid(str_invoicedate, 7))
                        tmpCmd.Parameters.AddWithValue("@str_due_date", Left(paymentdate, 4) & "-" & Mid(paymentdate, 5, 2) & "-" & Mid(paymentdate, 7))
                        tmpCmd.Parameters.AddWithValue("@str_auto_bgiro", bgiro)
                        tmpCmd.Parameters.AddWithValue("@str_auto_pgiro", pgiro)
                        tmpCmd.Parameters.AddWithValue("@str_organisation_number", organisationnumber)
                        tmpCmd.Parameters.AddWithValue("@str_comments", "verifierad")
                        tmpCmd.Parameters.AddWithValue("@str_devoitdata", fileData)
                        tmpCmd.Parameters.AddWithValue("@id", tmpInvoiceid)
                        tmpCmd.ExecuteNonQuery()
                        tmpConn.Close()

                    Else
                        Dim tmpConn As New SqlConnection(dsn)
                        Try
                            Log.Information("Invoice not in db")
                            tmpConn.Open()
                            ' Without an existing row a new one is inserted at status 1, with
                            ' empty OCR and QR text, so parseDetails never processes it.
                            Dim tmpCmd As SqlCommand = New SqlCommand("insert into supplierinvoice (int_filesize, str_filename, str_ocrdata, str_qrdata,int_company, int_status, int_exported,time_created,int_exclude_for_training,int_email,str_type_of_invoice, str_supplier_number, str_supplier_name, str_customer_number, str_invoice_number,str_project, int_project0, int_project1, int_project2, dec_total, dec_vat_amount, str_currency_code, str_invoice_date, str_due_date, str_auto_bgiro, str_auto_pgiro, str_organisation_number, str_comments, str_devoitdata, int_workorder) values (@int_filesize, @str_filename, @str_ocrdata, @str_qrdata,@int_company, @int_status, @int_exported,@time_created,@int_exclude_for_training,@int_email,@str_type_of_invoice, @str_supplier_number, @str_supplier_name, @str_customer_number, @str_invoice_number,@str_project,@int_project0, @int_project1, @int_project2, @dec_total,@dec_vat_amount,@str_currency_code,@str_invoice_date,@str_due_date,@str_auto_bgiro,@str_auto_pgiro, @str_organisation_number, @str_comments, @str_devoitdata, @int_workorder); select scope_identity();", tmpConn)
                            tmpCmd.Parameters.AddWithValue("@int_filesize", bytes.Length)
                            tmpCmd.Parameters.AddWithValue("@str_filename", trans_file)
                            tmpCmd.Parameters.AddWithValue("@str_ocrdata", "")
                            tmpCmd.Parameters.AddWithValue("@str_qrdata", "")
                            tmpCmd.Parameters.AddWithValue("@int_company", company)
                            tmpCmd.Parameters.AddWithValue("@int_status", 1)
                            tmpCmd.Parameters.AddWithValue("@int_exported", 0)
                            tmpCmd.Parameters.AddWithValue("@int_exclude_for_training", 0)
                            tmpCmd.Parameters.AddWithValue("@int_email", email)
                            tmpCmd.Parameters.AddWithValue("@time_created", Now())
                            tmpCmd.Parameters.AddWithValue("@str_type_of_invoice", invoicetype)
                            tmpCmd.Parameters.AddWithValue("@str_supplier_number", str_proposed_supplier_number)
                            tmpCmd.Parameters.AddWithValue("@str_supplier_name", str_proposed_supplier_name)
                            tmpCmd.Parameters.AddWithValue("@str_customer_number", "")
                            tmpCmd.Parameters.AddWithValue("@str_invoice_number", invoicenumber)
                            tmpCmd.Parameters.AddWithValue("@str_project", workorderprojectnumber)
                            tmpCmd.Parameters.AddWithValue("@int_project0", pro0)
                            tmpCmd.Parameters.AddWithValue("@int_project1", pro1)
                            tmpCmd.Parameters.AddWithValue("@int_project2", pro2)
                            tmpCmd.Parameters.AddWithValue("@int_workorder", IIf(workorderid = 0, DBNull.Value, workorderid))
                            tmpCmd.Parameters.AddWithValue("@dec_total", Math.Abs(totalinvoiceamount))
                            tmpCmd.Parameters.AddWithValue("@dec_vat_amount", Math.Abs(vatAmount))
                            tmpCmd.Parameters.AddWithValue("@str_currency_code", invoicecurency)
                            tmpCmd.Parameters.AddWithValue("@str_invoice_date", Left(str_invoicedate, 4) & "-" & Mid(str_invoicedate, 5, 2) & "-" & Mid(str_invoicedate, 7))
                            tmpCmd.Parameters.AddWithValue("@str_due_date", Left(paymentdate, 4) & "-" & Mid(paymentdate, 5, 2) & "-" & Mid(paymentdate, 7))
                            tmpCmd.Parameters.AddWithValue("@str_auto_bgiro", bgiro)
                            tmpCmd.Parameters.AddWithValue("@str_auto_pgiro", pgiro)
                            tmpCmd.Parameters.AddWithValue("@str_organisation_number", organisationnumber)
                            tmpCmd.Parameters.AddWithValue("@str_comments", "verifierad")
                            tmpCmd.Parameters.AddWithValue("@str_devoitdata", fileData)
                            Dim insertId As Object = tmpCmd.ExecuteScalar()
                            Dim blobParam As New SqlParameter("@invoiceblob", SqlDbType.Binary, bytes.Length, ParameterDirection.Input.ToString)
                            blobParam.Value = bytes
                            ' The PDF bytes are stored only when the blob table exists, and only
                            ' on this insert path.
                            If blobCheck Then
                                Dim blobCommand As New SqlCommand(String.Format("insert into supplierinvoice_blob (bin_invoice, int_supplierinvoice) values (@invoiceblob, {0})", insertId), tmpConn)
                                blobCommand.Parameters.Add(blobParam)
                                blobCommand.ExecuteNonQuery()
                            End If

                        Catch ex As Exception
                            Log.Error(ex, "LandeDor - Error on inserting supplierinvoice with error message: " & ex.Message)
                            tmpConn.Close()
                        Finally
                            tmpConn.Close()
                        End Try
                    End If
                    connection.Close()
                    Dim moveTransfile As String = Path.GetFileName(dataFile)
                    Log.Information($"Move the processed file: {moveTransfile}")
                    ' Old copies in processed\ are deleted first, because File.Move fails when the
                    ' target exists. A failed move is only logged.
                    If System.IO.File.Exists(processeddoc + moveTransfile) Then
                        File.Delete(processeddoc + moveTransfile)
                    End If
                    If System.IO.File.Exists(processeddoc + trans_file) Then
                        File.Delete(processeddoc + trans_file)
                    End If
                    Try
                        File.Move(dataFile, processeddoc + moveTransfile)
                        File.Move(share_folder + "/" + trans_file, processeddoc + trans_file)

                    Catch ex As Exception
                        Log.Error(ex, "Error LandeDor - Move: " & ex.Message)
                    End Try

                    ' The sync time is stamped once for each handled file, so a pass that handles
                    ' no file leaves it unchanged.
                    UpdateSyncTime(__global__externalSyncConfig.Id)
                End If
            Next
            connection.Close()

        ElseIf resourceType = 42 OrElse resourceType = 65 Then
            ' Without a system id the branch stops at once, because the file prefix and the
            ' central mail calls both need it.
            If systemid = "" Or systemid Is Nothing Then
                Log.Information("Error SYSTEM ID IS NOT SET")
                Throw New Exception("Error SYSTEM ID IS NOT SET")
            End If

            ' A trailing backslash is added to each folder path. Because of this, archiveFolder is
            ' never empty here, so GetFilterStringSharedFolder always builds its prefix.
            Dim sharedFolder As Object = __global__externalSyncConfig.Parameter1 & IIf(Right(__global__externalSyncConfig.Parameter1, 1) = "\", "", "\")
            Dim asSharedFolder As Object = __global__externalSyncConfig.Parameter2 & IIf(Right(__global__externalSyncConfig.Parameter2, 1) = "\", "", "\")
            Dim rootResponsibilityGroup As String = __global__externalSyncConfig.Parameter3
            Dim archiveFolder As Object = __global__externalSyncConfig.Parameter6 & IIf(Right(__global__externalSyncConfig.Parameter6, 1) = "\", "", "\")
            ' Parameter9 sets pdf2txt, Parameter11 and Parameter12 become parseDetails'
            ' verification and work-order flags, and Parameter10 is the contract type. Parameter13
            ' is the address that every fetched mail is forwarded to.
            Dim enablePdf2Txt As Boolean = Trim(__global__externalSyncConfig.Parameter9) = "1"
            Dim pdf2txt_cmd As String = Trim(__global__externalSyncConfig.Parameter11)
            Dim ftptxt2pdf_cmd As String = Trim(__global__externalSyncConfig.Parameter12)
            Dim download_cmd As String = __global__externalSyncConfig.Parameter10
            Dim email As String = __global__externalSyncConfig.Parameter13

            Dim connection As SqlConnection = New SqlConnection(dsn)

            If Not System.IO.Directory.Exists(sharedFolder) Then
                System.IO.Directory.CreateDirectory(sharedFolder)
            End If
            If Not System.IO.Directory.Exists(asSharedFolder) Then
                System.IO.Directory.CreateDirectory(asSharedFolder)
            End If

            Dim filterString = ""
            Try
                ' Moves the intake PDFs from Parameter2 to the archive folder and returns the
                ' prefix "systemid-company-configId-". Only files with that prefix are scanned in
                ' the shared folder below.
                filterString = GetFilterStringSharedFolder(company, asSharedFolder, archiveFolder, filterString)
            Catch ex As Exception
                Throw New Exception("Error: Filter string or move crashed during move to shared folder", ex)
            End Try

            Dim int_deleted As Integer = 0
            Dim int_quarantine As Integer = 0

            If enablePdf2Txt Then int_deleted = 1

            Dim firstRun As Boolean = True
            Try
                For Each filePath As String In System.IO.Directory.GetFiles(sharedFolder, filterString & "*")
                    Dim lcasefilename As String = LCase(Path.GetFileName(filePath))
                    Dim fileWithoutExtension As String = ""
                    Dim extension As String = ""
                    Try
                        ' The extension is everything after the last dot of the full path, and
                        ' only a lowercase "pdf" counts. Without a dot, the empty catch leaves the
                        ' extension empty, so the file is skipped.
                        fileWithoutExtension = Left(filePath, InStrRev(filePath, ".") - 1)
                        extension = Mid(filePath, InStrRev(filePath, ".") + 1)
                    Catch ex As Exception
                    End Try
                    Dim pathTextFile As String = fileWithoutExtension & ".txt"
                    Dim pathQrFile As String = fileWithoutExtension & ".qr"

                    ' A PDF is handled only once a text file of the same base name exists beside
                    ' it. The first one handled in a pass waits two seconds, once per pass.
                    If extension = "pdf" And System.IO.File.Exists(pathTextFile) Then
                        If firstRun Then
                            System.Threading.Thread.Sleep(2000)
                            firstRun = False
                        End If

                        Dim fileContent As String = ""
                        Dim fileQrContent As String = ""

                        int_quarantine = 0
                        ' Names starting with the prefix followed by "mail" set int_quarantine,
                        ' which is stored as the contract's int_email.
                        If Regex.IsMatch(System.IO.Path.GetFileName(lcasefilename), "^" & filterString & "mail.*") Then
                            int_quarantine = 1
                        End If

                        ' A read failure leaves an empty byte array, and the file is still
                        ' processed with size 0.
                        Dim binaryImageData As Byte() = New Byte() {}
                        Try
                            Dim fs As System.IO.FileStream = New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            Dim byteLen As Integer = Convert.ToInt32(fs.Length)
                            ReDim binaryImageData(byteLen - 1)
                            fs.Read(binaryImageData, 0, byteLen)
                            fs.Close()
                        Catch ex As Exception
                            Log.Error(ex, String.Format("Error on importsupplierinvoice : reading pdf filedata from file at path {0}", filePath))
                        End Try

                        Try
                            Dim readText As StreamReader = New StreamReader(pathTextFile, System.Text.Encoding.Default)
                            fileContent &= readText.ReadToEnd
                            readText.Close()
                        Catch ex As Exception
                            Log.Error(ex, String.Format("Error on importsupplierinvoice : reading text filedata from file at path {0}", pathTextFile))
                        End Try

                        If System.IO.File.Exists(pathQrFile) Then
                            Try
                                'Read from qr file
                                Dim reader As Encoding = System.Text.Encoding.GetEncoding(28591)
                                'Detect file encoding
                                Dim defaultEncoding = TryGettingFileEncoding(pathQrFile)
                                ' Read bytes from text file
                                Dim bytes As Byte() = System.IO.File.ReadAllBytes(pathQrFile)
                                'Convert encoding of pulled data
                                Dim encodedBytes = Encoding.Convert(defaultEncoding, reader, bytes)
                                ' Get string
                                fileQrContent &= reader.GetString(encodedBytes)

                                ' The QR text is converted from the detected encoding to code page
                                ' 28591. It is kept only when it contains "Split=1.", otherwise it
                                ' is cleared. An encoding error is rethrown, which ends the scan
                                ' of the remaining files.
                                If InStr(fileQrContent, "Split=1.") = 0 Then
                                    fileQrContent = ""
                                End If
                            Catch ex As Exception
                                Dim errorMessage = $"Error on qr encoding, {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}"
                                Log.Error(ex, errorMessage)
                                Throw
                            End Try
                        End If

                        connection.Open()

                        int_deleted = 0
                        If __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportSupplierinvoiceAutostore Then
                            Dim existing_id As Integer = 0
                            ' Finds the row that was inserted when the file was moved, under
                            ' either its own name or its name with "1.pdf" replaced by ".pdf", so
                            ' "scan1.pdf" also matches "scan.pdf".
                            Dim existingSupplierInvoice = New SqlCommand(String.Format(
                                "select top 1 id, int_status from supplierinvoice where int_company = {0} and (str_filename = '{1}' or str_filename = '{2}')",
                                toSQLint(company),
                                toSQLstr(lcasefilename),
                                toSQLstr(Replace(lcasefilename, "1.pdf", ".pdf"))
                            ), connection).ExecuteReader
                            If existingSupplierInvoice.Read() Then
                                existing_id = existingSupplierInvoice("id")
                                ' The variable named int_deleted holds the new status. A row at
                                ' 10, the value the move step writes, or at 0 goes to 0 so that
                                ' parseDetails reads it; any other status is kept.
                                If existingSupplierInvoice("int_status") <> 10 And existingSupplierInvoice("int_status") <> 0 Then
                                    int_deleted = existingSupplierInvoice("int_status")
                                End If
                            End If
                            existingSupplierInvoice.Close()

                            Dim blobCheckReader As SqlDataReader = New SqlCommand("select * from information_schema.tables where table_name = 'supplierinvoice_blob'", connection).ExecuteReader
                            Dim blobCheck As Boolean = blobCheckReader.Read()
                            blobCheckReader.Close()

                            Dim blobParam As New SqlParameter("@invoiceblob", SqlDbType.Binary, binaryImageData.Length, ParameterDirection.Input.ToString)
                            blobParam.Value = binaryImageData

                            ' A found row gets the file name, size, OCR and QR text and its
                            ' status. The timestamp column follows the status, so status 0 stamps
                            ' time_status0. When no row matches, nothing is written, yet the files
                            ' are still deleted below.
                            If existing_id <> Nothing Then
                                Dim updateSupplierinvoice = String.Format("update supplierinvoice set str_filename = '{0}', int_filesize = {1}, str_ocrdata = '{2}', str_qrdata = '{3}', int_status = {4}, time_status{5} = getdate() where id = {6}", toSQLstr(lcasefilename), binaryImageData.Length, toSQLstr(fileContent), toSQLstr(fileQrContent), toSQLint(int_deleted), toSQLint(int_deleted), existing_id)
                                Dim cmdDel As New SqlCommand(updateSupplierinvoice, connection)
                                cmdDel.ExecuteNonQuery()
                            End If

                            If existing_id > 0 Then
                                Dim INSERTCOMMENT_SQL As String = "insert into comment (int_salesman, int_reference, int_type, time_date, str_comment, int_system) values (0, " & toSQLint(existing_id) & ", " & 0 & ", " & "getdate(), " & "'Förbehandlad', " & "1 " & ")"
                                Dim cmdCmemt As New SqlCommand(INSERTCOMMENT_SQL, connection)
                            End If

                        ElseIf __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportContractAutostore Then
                            ' A name such as "id=12_update_doc.pdf" updates contract 12.
                            ' Regex.Split keeps the captured id, so the parts are "", "12" and
                            ' "doc.pdf", and part 2 is the remaining file name.
                            Dim contractMatch As Match = Regex.Match(lcasefilename, "id=(\d+)_update_.*\.pdf")
                            If contractMatch.Success = True AndAlso company = __global__externalSyncConfig.Company Then
                                Dim existing_id As String = contractMatch.Groups(1).Value
                                lcasefilename = Regex.Split(lcasefilename, "id=(\d+)_update_")(2)

                                Dim cmd As New SqlCommand("update contract set str_ocrdata = @str_ocrdata where id='" & existing_id & "'", connection)
                                cmd.Parameters.AddWithValue("@str_ocrdata", fileContent)
                                cmd.ExecuteNonQuery()
                            Else
                                Dim blobCheckReader As SqlDataReader = New SqlCommand("select * from information_schema.tables where table_name = 'contract_blob'", connection).ExecuteReader
                                Dim blobCheck As Boolean = blobCheckReader.Read()
                                blobCheckReader.Close()
                                ' Any other PDF becomes a new contract at status 0, with its type
                                ' taken from Parameter10. The bytes go to contract_blob when that
                                ' table exists, otherwise into the contract row itself, and the
                                ' new contract gets an 'Ankom' comment of type 7.
                                Dim insertId As Object = New SqlCommand(String.Format("insert into contract (int_filesize, str_filename, str_ocrdata, int_company, int_status, time_created, int_email, int_contracttype, int_deleted) values ({0}, '{1}','{2}', {3}, 0, getdate(), {4}, {5}, 0); select scope_identity();", binaryImageData.Length, toSQLstr(lcasefilename), toSQLstr(fileContent), company, int_quarantine, toSQLint(download_cmd)), connection).ExecuteScalar()
                                Dim blobParam As New SqlParameter("@contractblob", SqlDbType.Binary, binaryImageData.Length, ParameterDirection.Input.ToString)
                                blobParam.Value = binaryImageData
                                If blobCheck Then
                                    Dim blobCommand As New SqlCommand(String.Format("insert into contract_blob (bin_contract, int_contract) values (@contractblob, {0})", insertId), connection)
                                    blobCommand.Parameters.Add(blobParam)
                                    blobCommand.ExecuteNonQuery()
                                Else
                                    Dim blobCommand As New SqlCommand(String.Format("update contract set bin_contract = @contractblob where id = {0}", insertId), connection)
                                    blobCommand.Parameters.Add(blobParam)
                                    blobCommand.ExecuteNonQuery()
                                End If
                                Dim cmdContractCreated As New SqlCommand("insert into comment (int_salesman, int_reference, int_type, time_date, str_comment, int_system) values (0, " & toSQLint(insertId) & ", " & 7 & ", " & "getdate(), " & "'Ankom', " & "1 " & ")", connection)
                                cmdContractCreated.ExecuteNonQuery()
                            End If
                        End If

                        connection.Close()
                        ' File.Delete does nothing for a missing file, so a PDF without a .qr
                        ' still deletes cleanly.
                        System.IO.File.Delete(filePath)
                        System.IO.File.Delete(pathTextFile)
                        System.IO.File.Delete(pathQrFile)
                    End If
                Next
            Catch ex As Exception
                ' One failing file ends the scan, and the files after it wait for the next pass.
                Log.Error(ex, "CopyFiles: FEL: " & ex.Message)
            End Try


            ' Mail intake runs only when a responsibility group is set, and it uses the group name
            ' to fetch this system's mails from the central service.
            If Trim(rootResponsibilityGroup) <> "" Then

                Dim sharedFolderPath As String = asSharedFolder

                If Not System.IO.Directory.Exists(sharedFolderPath) Then
                    Directory.CreateDirectory(sharedFolderPath)
                End If

                Dim groupName = rootResponsibilityGroup

                Dim centralMailRepository = New CentralMailRepository(api_central, Nothing)
                Dim centralMailService = New CentralMailService(centralMailRepository)
                Dim mailIds As String() = centralMailService.GetAllMails(systemid, groupName)
                Dim smtpMailSender As SmtpMailSender = New SmtpMailSender(smtpserver, smtpserver_username, smtpserver_password)
                Dim mailAttachmentService As MailAttachmentService = New MailAttachmentService()

                ' The saver is given the intake folder, the file prefix and "mail-". The intake
                ' folder is the one GetFilterStringSharedFolder scans at the start of each pass.
                Dim autoStoreService = New AutoStoreService(sharedFolderPath, filterString, "mail-")

                Dim mailRejectionService As MailRejectionService = New MailRejectionService(smtpMailSender, String.Format("{0} <noreply@invoicemail.example>", system_name), system_name, AddressOf Log.Information)
                Dim forwardService = New ForwardMailService(smtpMailSender, String.Format("{0} <noreply@invoicemail.example>", system_name), AddressOf Log.Error)

                ' The rejection rules registered depend on whether this config imports supplier
                ' invoices or contracts.
                If __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportSupplierinvoiceAutostore Then
                    MailRejectionServiceUseSupplierInvoiceRejectionToSender.UseSupplierInvoiceRejectionToSender(mailRejectionService)
                    MailRejectionServiceUseSupplierInvoiceRejectionToSystemManager.UseSupplierInvoiceRejectionToSystemManager(mailRejectionService, adminEmailSystemManager)
                End If

                If __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportContractAutostore Then
                    MailRejectionServiceUseContractRejectionToSender.UseContractRejectionToSender(mailRejectionService)
                    MailRejectionServiceUseContractRejectionToSystemManager.UseContractRejectionToSystemManager(mailRejectionService, adminEmailSystemManager)
                End If

                For Each mailId As String In mailIds
                    Try
                        Dim returnData As Byte() = centralMailService.GetMailBlob(mailId)

                        ' Each PDF attachment is saved by its index. A result of zero or less
                        ' marks the mail as rejected and sends the rejection mails.
                        Dim rejected As Integer = mailAttachmentService.ForEachAttachments(returnData, Sub(filename, bytes, index) autoStoreService.Save(bytes, index), ".pdf")

                        ' A mail is marked processed and forwarded before the rejection check, so
                        ' rejected mails are forwarded as well.
                        centralMailService.SetMailAsProcessed(mailId)
                        forwardService.ForwardEmail(email, returnData)

                        If rejected <= 0 Then
                            centralMailService.SetMailAsRejected(mailId)
                            mailRejectionService.SendRejectionMails(returnData)
                        End If
                    Catch ex As Exception
                        Log.Error(ex, ex.Message)
                    End Try
                Next
            End If

            If __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportSupplierinvoiceAutostore Then
                ' Contracts are not parsed. For supplier invoices, Parameter11 = "1" turns on
                ' central verification with status 8, and Parameter12 = "1" turns on work-order
                ' mode.
                parseDetails(connection, company, pdf2txt_cmd = "1", ftptxt2pdf_cmd = "1")
            End If

            Dim cmdLsync1 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
            cmdLsync1.ExecuteNonQuery()
        ElseIf resourceType = 61 Then 'FTP upload Invoices
            Dim ftpaddress As String = __global__externalSyncConfig.Parameter1
            Dim ftplocation As String = __global__externalSyncConfig.Parameter2
            Dim ftpusername As String = __global__externalSyncConfig.Parameter3
            Dim ftppassword As String = __global__externalSyncConfig.Parameter4

            ' The outer loop repeats until no PDF is left, so files that arrive during an upload
            ' are sent too. A file is deleted only after its upload response arrives; a failure
            ' throws out of the handler and keeps the file.
            While System.IO.Directory.GetFiles(ftpaddress, "*.pdf").Length > 0
                For Each filePath In System.IO.Directory.GetFiles(ftpaddress, "*.pdf")
                    Dim request As System.Net.FtpWebRequest = System.Net.FtpWebRequest.Create(ftplocation & "/" & System.IO.Path.GetFileName(filePath))
                    request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                    request.Credentials = New System.Net.NetworkCredential(ftpusername, ftppassword)

                    Dim fileContents As Byte() = System.IO.File.ReadAllBytes(filePath)
                    request.ContentLength = fileContents.Length
                    Dim requestStream As System.IO.Stream = request.GetRequestStream()
                    requestStream.Write(fileContents, 0, fileContents.Length)
                    requestStream.Close()

                    Dim response As System.Net.FtpWebResponse = request.GetResponse()
                    Console.WriteLine("Upload File Complete, status {0}", response.StatusDescription)
                    response.Close()

                    System.IO.File.Delete(filePath)
                Next
            End While
        ElseIf resourceType = 62 Then 'schedule_autorun
            ' The script is called with a 300-second timeout. Its reply is logged against the
            ' config before time_sync is stamped.
            Dim strScriptURL As String = system_base_full_url & "schedule_autorun.asp?hash=" & system_hash
            Dim numSeconds As Integer = 300
            Dim response As HttpWebResponse = HttpRequest(strScriptURL, numSeconds * 1000)
            Dim responseStream As System.IO.Stream = response.GetResponseStream()
            Dim Reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            logWebRequest(Reader.ReadToEnd, __global__externalSyncConfig.Id)
            response.Close()
            Reader.Close()
            Dim cmdLsync1 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
            cmdLsync1.ExecuteNonQuery()
        ElseIf resourceType = 63 Then 'Mailreminder_autorun
            Dim strScriptURL As String = system_base_full_url & "mailreminder_autorun.asp?hash=" & system_hash
            Dim numSeconds As Integer = 300
            Dim response As HttpWebResponse = HttpRequest(strScriptURL, numSeconds * 1000)
            Dim responseStream As System.IO.Stream = response.GetResponseStream()
            Dim Reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            logWebRequest(Reader.ReadToEnd, __global__externalSyncConfig.Id)
            response.Close()
            Reader.Close()
            Dim cmdLsync1 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
            cmdLsync1.ExecuteNonQuery()
        ElseIf resourceType = 250 Then 'contract_mailreminder
            ' Parameter1 and Parameter2 are passed to the script as daysuntildue and
            ' daysuntilnotice.
            Dim strScriptURL As String = system_base_full_url & "contract_mailreminder.asp?hash=" & system_hash & "&daysuntildue=" & __global__externalSyncConfig.Parameter1 & "&daysuntilnotice=" & __global__externalSyncConfig.Parameter2
            Dim numSeconds As Integer = 300
            Dim response As HttpWebResponse = HttpRequest(strScriptURL, numSeconds * 1000)
            Dim responseStream As System.IO.Stream = response.GetResponseStream()
            Dim Reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            logWebRequest(Reader.ReadToEnd, __global__externalSyncConfig.Id)
            response.Close()
            Reader.Close()
            Dim cmdLsync1 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
            cmdLsync1.ExecuteNonQuery()
        ElseIf resourceType = 64 Then 'auto_script_generell
            ' Parameter1 names the script. A non-empty Parameter2 is appended as extra query text,
            ' so "x.asp" with "a=1" calls x.asp?hash=...&a=1.
            Dim strScriptURL As String = system_base_full_url & __global__externalSyncConfig.Parameter1 & "?hash=" & system_hash
            If __global__externalSyncConfig.Parameter2 <> "" Then
                strScriptURL = strScriptURL & "&" & __global__externalSyncConfig.Parameter2
            End If
            Dim numSeconds As Integer = 300
            Log.Information(String.Format("externalSyncGeneralScript URL : {0}", strScriptURL))
            Dim response As HttpWebResponse = HttpRequest(strScriptURL, numSeconds * 1000)
            Dim responseStream As System.IO.Stream = response.GetResponseStream()
            Dim Reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            logWebRequest(Reader.ReadToEnd, __global__externalSyncConfig.Id)
            response.Close()
            Reader.Close()
            Dim cmdLsync1 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
            cmdLsync1.ExecuteNonQuery()
        ElseIf resourceType = 100 Then 'auto_script_generell
            ' Parameter1 is called as a complete URL, with no hash added.
            Dim strScriptURL As String = __global__externalSyncConfig.Parameter1
            Dim numSeconds As Integer = 300
            Dim response As HttpWebResponse = HttpRequest(strScriptURL, numSeconds * 1000)
            Dim responseStream As System.IO.Stream = response.GetResponseStream()
            Dim Reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            logWebRequest(Reader.ReadToEnd, __global__externalSyncConfig.Id)
            response.Close()
            Reader.Close()
            Dim cmdLsync1 As New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
            cmdLsync1.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Tries strict UTF-8, then UTF-16 (Encoding.Unicode), then Encoding.Default, and returns the
    ''' first that decodes every byte without error. If none does, it returns UTF-8.
    ''' </summary>
    Public Function TryGettingFileEncoding(ByVal pathToFile As String) As Encoding
        Dim allBytes As Byte() = File.ReadAllBytes(pathToFile)
        Dim decoder = System.Text.Encoding.UTF8.GetDecoder()

        decoder.Fallback = New DecoderExceptionFallback()

        Try
            decoder.GetCharCount(allBytes, 0, allBytes.Length, True)
            Return Encoding.UTF8
        Catch e As DecoderFallbackException
            ' The UTF-16 decoder only fails on an odd byte count or broken surrogates, so most
            ' even-length files that are not valid UTF-8 come back as UTF-16.
            decoder = Encoding.Unicode.GetDecoder()
            decoder.Fallback = New DecoderExceptionFallback()

            Try
                decoder.GetCharCount(allBytes, 0, allBytes.Length, True)
                Return Encoding.Unicode
            Catch error1 As DecoderFallbackException
                decoder = Encoding.Default.GetDecoder()
                decoder.Fallback = New DecoderExceptionFallback()

                Try
                    decoder.GetCharCount(allBytes, 0, allBytes.Length, True)
                    Return Encoding.Default
                Catch error2 As DecoderFallbackException
                End Try
            End Try
        End Try

        Return Encoding.UTF8
    End Function

    ''' <summary>
    ''' Returns the prefix "systemid-company-configId-" after moving every intake PDF into the
    ''' archive folder under that prefix. When the archive path is empty, nothing is moved and the
    ''' given filterString is returned unchanged.
    ''' </summary>
    Private Function GetFilterStringSharedFolder(int_company As Object, str_invoicepath_in As Object, str_invoicepath_in_shared As Object, ByVal filterString As String) As String
        If (str_invoicepath_in_shared <> "") Then
            If Not System.IO.Directory.Exists(str_invoicepath_in_shared) Then
                System.IO.Directory.CreateDirectory(str_invoicepath_in_shared)
            End If
            filterString = systemid & "-" & int_company & "-" & __global__externalSyncConfig.Id & "-"
            Dim enablePdf2Txt As Boolean = Trim(__global__externalSyncConfig.Parameter9) = "1"
            Dim int_status As Integer = 0
            Dim int_exported As Integer = 0
            Dim str_type_of_invoice As String = ""
            Dim int_email As Integer = 0

            ' With pdf2txt on, new rows are marked exported with type F. The status is overwritten
            ' with 10 before each insert, so the row status is 10 either way.
            If enablePdf2Txt Then
                int_status = 1
                int_exported = 1
                str_type_of_invoice = "F"
            End If

            Dim connection = New SqlConnection(dsn)

            For Each pdfFile As String In System.IO.Directory.GetFiles(str_invoicepath_in, "*.pdf")
                Dim lcasefilename As String = LCase(Path.GetFileName(pdfFile))
                Dim byteArray As Byte()
                int_email = 0
                ' A name starting with the prefix followed by "mail" sets int_email on the new
                ' row.
                If Regex.IsMatch(System.IO.Path.GetFileName(lcasefilename), "^" & filterString & "mail.*") Then
                    int_email = 1
                End If
                byteArray = New Byte() {}
                ' The PDF bytes are read only for supplier-invoice imports, and before the move,
                ' because the file leaves the intake folder after that.
                If __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportSupplierinvoiceAutostore Then
                    Try
                        Dim fs As System.IO.FileStream = New System.IO.FileStream(pdfFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        Dim byteLen As Integer = Convert.ToInt32(fs.Length)
                        ReDim byteArray(byteLen - 1)
                        fs.Read(byteArray, 0, byteLen)
                        fs.Close()

                    Catch ex As Exception
                        Log.Error(ex, String.Format("Error on importsupplierinvoice : reading pdf filedata from file at path {0}", pdfFile))
                    End Try
                End If

                ' The returned path is where the file now lies, and the name after its last
                ' backslash is stored as str_filename.
                Dim fullFilePath As String = MoveWithLoadBalancer(pdfFile, str_invoicepath_in_shared, filterString)

                If __global__externalSyncConfig.ResourceType = ExternalSyncType.ImportSupplierinvoiceAutostore Then
                    connection.Open()
                    ' Status 10 parks the row until the main scan finds the file again with its
                    ' text and resets the status to 0 for parsing.
                    int_status = 10
                    Dim str_supplier_number = ""
                    Dim str_supplier_name = ""
                    Dim blobCheckReader As SqlDataReader = New SqlCommand("select * from information_schema.tables where table_name = 'supplierinvoice_blob'", connection).ExecuteReader
                    Dim blobCheck As Boolean = blobCheckReader.Read()
                    blobCheckReader.Close()
                    ' The OCR and QR columns start as empty strings.
                    Dim insertId As Object = New SqlCommand(String.Format("insert into supplierinvoice (int_filesize, str_filename, str_type_of_invoice, str_ocrdata, str_qrdata, int_company, int_status, int_exported, time_created, int_exclude_for_training, int_email) values ({0}, '{1}', '{2}', '{3}', '{4}', {5}, {6}, {7}, getdate(), 0, {8}); select scope_identity();", byteArray.Length, toSQLstr(Mid(fullFilePath, InStrRev(fullFilePath, "\") + 1)), toSQLstr(str_type_of_invoice), toSQLstr(str_supplier_name), toSQLstr(str_supplier_number), toSQLint(int_company), toSQLint(int_status), toSQLint(int_exported), toSQLint(int_email)), connection).ExecuteScalar()

                    Dim blobParam As New SqlParameter("@invoiceblob", SqlDbType.Binary, byteArray.Length, ParameterDirection.Input.ToString)
                    blobParam.Value = byteArray
                    If blobCheck Then
                        Dim blobCommand As New SqlCommand(String.Format("insert into supplierinvoice_blob (bin_invoice, int_supplierinvoice) values (@invoiceblob, {0})", insertId), connection)
                        blobCommand.Parameters.Add(blobParam)
                        blobCommand.ExecuteNonQuery()
                    End If
                    connection.Close()
                End If
            Next
        End If

        Return filterString
    End Function

    ''' <summary>
    ''' Moves the file into the least-loaded subfolder when the target has any, or else into the
    ''' target itself, which must then end with a backslash. The prefix is added unless the name
    ''' already starts with it.
    ''' </summary>
    Private Function MoveWithLoadBalancer(filePath As String, str_invoicepath_in_shared As String, filterString As String) As String
        Dim rndm = New Random()
        Dim fullFilePath As String

        If System.IO.Directory.GetDirectories(str_invoicepath_in_shared).Any Then
            Dim workDirectory As String = GetTargetWorkFolder(str_invoicepath_in_shared) & "\"
            fullFilePath = workDirectory & IIf(System.IO.Path.GetFileName(filePath).StartsWith(filterString), "", filterString) & System.IO.Path.GetFileName(filePath)
            If System.IO.File.Exists(fullFilePath) Then
                ' When that name is taken, a random non-negative integer goes between the prefix
                ' and the name. "inv.pdf" under prefix "s-7-3-" becomes "s-7-3-" followed by the
                ' number and "inv.pdf".
                fullFilePath = workDirectory & IIf(System.IO.Path.GetFileName(filePath).StartsWith(filterString), "", filterString) & rndm.Next.ToString() & System.IO.Path.GetFileName(filePath)
            End If
            Log.Information("Flyttar fil: " & filePath & " till " & fullFilePath)
            System.IO.File.Move(filePath, fullFilePath)
        Else
            fullFilePath = str_invoicepath_in_shared & IIf(System.IO.Path.GetFileName(filePath).StartsWith(filterString), "", filterString) & System.IO.Path.GetFileName(filePath)
            If System.IO.File.Exists(fullFilePath) Then
                fullFilePath = str_invoicepath_in_shared & IIf(System.IO.Path.GetFileName(filePath).StartsWith(filterString), "", filterString) & rndm.Next.ToString() & System.IO.Path.GetFileName(filePath)
            End If
            Log.Information("Flyttar fil: " & filePath & " till " & fullFilePath)
            System.IO.File.Move(filePath, fullFilePath)
        End If

        Return fullFilePath
    End Function

    Private Function GetTargetWorkFolder(sharedFolder As String) As String
        ' Sorts the subfolders by name, pairs each with its top-level file count and picks the
        ' folder with the fewest files. The stable sort breaks ties by name, so A(5), B(2) and
        ' C(2) gives B.
        Return CStr(System.IO.Directory.GetDirectories(sharedFolder).OrderBy(Function(folder) folder).[Select](Function(folder) New Object(1) {folder, System.IO.Directory.GetFiles(folder).Count()}).ToList().OrderBy(Function(element) element(1)).ToList().First().First())
    End Function
End Module
