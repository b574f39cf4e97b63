' Builds one invoice from the current record in MelroroCommon.rs2 and creates it in Fortnox
' through the Fortnox API library connectors, so rs2 must already hold the record to export.
' Header fields come first, then one InvoiceRow per row element in the record's str_data, then a
' single Create call. Every value that is set is also logged as a "Name: value" line in a shared
' list, and that list is joined into every error message and into the returned debug text. Each
' failing stage reports through MelroroCommon.HandleSynkException and then rethrows with the
' collected values. On success, the Fortnox document number and net total are returned through the
' ByRef parameters.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Web
Imports Melroro.Tools.Pdf
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.DataModel
Imports Serilog

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Credentials are taken from MelroroCommon.externalSyncConfig, while the externalSyncConfig
    ''' parameter drives error reporting and the Parameter16 switch. writebackvalue receives the
    ''' created invoice's DocumentNumber and invoiceTotalExclVat receives its Net. The return value
    ''' is str_debugdata with the logged field values appended; the caller's own string is left
    ''' unchanged because it is passed ByVal.
    ''' </summary>
    Private Function ExportInvoice(externalSyncConfig As ExternalSyncConfig, str_debugdata As String, ByRef writebackvalue As Integer, ByRef invoiceTotalExclVat As String) As String

            ' The parsed XElement is only used later by FormatComments to build the invoice
            ' comments.
            Dim xdoc As System.Xml.Linq.XElement = ParseSyncData()

            ' The connection credentials are set before any connector is created, because the
            ' price-list lookup below already calls Fortnox.
            SetConnectionCredentials(MelroroCommon.externalSyncConfig)

            If MelroroCommon.sync_debug Then
                Log.Information("Entry type is INVOICE")
            End If

            If MelroroCommon.sync_debug Then
                Log.Information("Setting fields")
            End If
            ' This list collects one line per field that has been set, and each row's lines are
            ' added as a single joined entry. The header, row, Create and HasError failures all
            ' join it into their messages, so it shows how far the build got before the failure.
            Dim dataValuesAdded As List(Of String) = New List(Of String)()
            ' The payment terms default to 30 days when str_paycond is empty. A non-empty
            ' str_paycond must be an integer for the Integer.Parse on the due date to succeed, and
            ' that parse happens outside any Try, so a failure there is not reported through
            ' HandleSynkException.
            Dim factoringdays As String = "30"
            If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_paycond") <> "" Then factoringdays = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_paycond")
            Dim postingdate As Date = Date.MinValue

            ' An explicit time_date wins, and otherwise the first ten characters of time_created
            ' are used. In both cases the same text becomes InvoiceDate as-is and is also parsed
            ' with the invariant culture to give the base for the due date.
            Dim invoiceDate As String = ""
            If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "time_date") <> "" Then
                invoiceDate = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "time_date")
                postingdate = Date.Parse(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "time_date"), System.Globalization.CultureInfo.InvariantCulture)
            Else
                invoiceDate = Left(MelroroCommon.rs2("time_created"), 10)
                postingdate = Date.Parse(Left(MelroroCommon.rs2("time_created"), 10), System.Globalization.CultureInfo.InvariantCulture)
            End If

            ' The due date is the posting date plus the payment-term days, formatted as
            ' yyyy-MM-dd. For example, a str_paycond of "10" gives a due date 10 days after the
            ' invoice date.
            Dim Expirationdate As Date = postingdate.AddDays(Integer.Parse(factoringdays))
            Dim expirationdateSwe As String = Expirationdate.ToString("yyyy-MM-dd")
            Dim construction As String = "false"
            If MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_constructionvat")) = 1 Then construction = "true"
            Dim organisationNumber = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_organisation_number") 'CustomerSEOrgNo - Only needed when kind of VAT is "RC Construction" and using EDI.

            Dim priceListConnector As PriceListConnector = New PriceListConnector()
            priceListConnector.RequestXml = True
            priceListConnector.ResponseXml = True

            ' All price-list codes in Fortnox are fetched up front, so the invoice only gets a
            ' PriceList that Fortnox already has.
            Dim priceList = priceListConnector.Find().PriceListSubset
            Dim priceListCodes = priceList.Select(Function(item) item.Code).ToArray()

            Dim ic As InvoiceConnector = New InvoiceConnector()
            ic.RequestXml = True
            ic.ResponseXml = True
            Dim externalSyncObjectv31 As Invoice = New Invoice()

            'Set TaxReductionType

            Dim trt As String = ZalsaLio.Core.Types.Enums.TaxReductionTypeExtension.GetKeyName(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_taxreductiontype", "0"))
            Dim externalSyncObjecttypeInvoice As Invoice
            ' Any exception while filling the header is reported together with the fields set so
            ' far, then rethrown with the original exception kept as the inner exception.
            Try
                externalSyncObjectv31.VATIncluded = False
                externalSyncObjectv31.OurReference = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_manager")) 'Max 40 characters.
                dataValuesAdded.Add("OurReference: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_manager")))

                externalSyncObjectv31.InvoiceDate = invoiceDate
                dataValuesAdded.Add("InvoiceDate: " & invoiceDate)

                externalSyncObjectv31.DueDate = MelroroCommon.toSQLstr(expirationdateSwe)
                dataValuesAdded.Add("DueDate: " & MelroroCommon.toSQLstr(expirationdateSwe))

                externalSyncObjectv31.Freight = "0"
                dataValuesAdded.Add("Freight: 0")

                externalSyncObjectv31.RoundOff = "0"
                dataValuesAdded.Add("RoundOff: 0")

                externalSyncObjectv31.TaxReductionType = trt
                dataValuesAdded.Add("TaxReductionType: " & externalSyncObjectv31.TaxReductionType)

                'Type of invoice :
                'Invoice = 0
                externalSyncObjectv31.InvoiceType = InvoiceConnector.InvoiceType.Invoice
                dataValuesAdded.Add("InvoiceType: " & CStr(InvoiceConnector.InvoiceType.Invoice))

                ' Only "K" marks a credit invoice. The flag is read again in the row loop to
                ' negate the quantities.
                If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_type_of_invoice") = "K" Then
                    externalSyncObjectv31.Credit = True
                    dataValuesAdded.Add("Credit: " & True)
                Else
                    externalSyncObjectv31.Credit = False 'amount will automatically be negated by request handler object.
                    dataValuesAdded.Add("Credit: " & False)
                End If

                ' With no str_paycond, TermsOfPayment gets the default "30". Otherwise it gets the
                ' raw str_paycond text, which is the same value that was parsed for the due date.
                If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_paycond") = "" Then
                    externalSyncObjectv31.TermsOfPayment = factoringdays
                    dataValuesAdded.Add("TermsOfPayment: " & factoringdays)

                Else
                    externalSyncObjectv31.TermsOfPayment = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_paycond", vbNullChar))
                    dataValuesAdded.Add("TermsOfPayment: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_paycond")))
                End If

                externalSyncObjectv31.Project = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project")) 'Reference to any project existing in Fortnox.
                dataValuesAdded.Add("Project: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project")))

                externalSyncObjectv31.Address1 = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_address1"))
                dataValuesAdded.Add("Address1: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_address1")))
                externalSyncObjectv31.Address2 = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_address2"))

                dataValuesAdded.Add("Address2: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_address2")))

                ' An empty customer number falls back to the configured TrashCustomerNo, so the
                ' invoice is never sent without a customer.
                If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_no") = "" Then
                    externalSyncObjectv31.CustomerNumber = MelroroCommon.externalSyncConfig.TrashCustomerNo
                    dataValuesAdded.Add("CustomerNumber: " & MelroroCommon.toSQLstr(MelroroCommon.externalSyncConfig.TrashCustomerNo))
                Else
                    externalSyncObjectv31.CustomerNumber = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_no"))
                    dataValuesAdded.Add("CustomerNumber: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_no")))
                End If
                externalSyncObjectv31.CustomerName = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_assigner"))
                dataValuesAdded.Add("CustomerName: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_assigner")))

                externalSyncObjectv31.City = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_city")) 'Max 20 characters.
                dataValuesAdded.Add("City: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_city")))
                ' The price-list code is compared after the same toSQLstr conversion that is used
                ' for the assigned value. A code unknown to Fortnox leaves PriceList unset, and
                ' nothing is logged for it.
                If priceListCodes.Contains(MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_pricelist"))) Then
                    externalSyncObjectv31.PriceList = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_pricelist")) 'Max 10 characters. Reference id to a price list existing in Fortnox.
                    dataValuesAdded.Add("PriceList: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_pricelist")))
                End If
                externalSyncObjectv31.YourReference = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_name")) 'Max 40 characters.
                dataValuesAdded.Add("YourReference: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_name")))

                externalSyncObjectv31.ZipCode = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_postcode")) 'Max 10 characters.
                dataValuesAdded.Add("ZipCode: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_postcode")))

                Dim invoiceRemark As String = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoicemarking"))
                dataValuesAdded.Add("Remarks: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoicemarking")))

                ' A remark made up only of whitespace, matched by ^\s*$, is sent as an empty
                ' YourOrderNumber.
                If Regex.IsMatch(invoiceRemark, "^\s*$") = True Then invoiceRemark = ""
                externalSyncObjectv31.YourOrderNumber = invoiceRemark


                ' Setting Parameter16 to "1" leaves Comments unset. Any other value sends the text
                ' that FormatComments builds from the parsed sync data.
                If Not externalSyncConfig.Parameter16 = "1" Then
                    Dim comments = ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export.Extensions.FormatComments(xdoc)
                    externalSyncObjectv31.Comments = comments
                    dataValuesAdded.Add(String.Format("Comments: {0}", comments))
                End If


                'Fortnox EDI info, set YourelectronicReference = invoices EDI ref and OurElectronicReference = projectleader on project.

                Dim invoiceEDIInfo = New InvoiceEDIInformation()
                ' str_invoice_name and str_manager are reused here, so the EDI references always
                ' equal YourReference and OurReference.
                invoiceEDIInfo.EDIYourElectronicReference = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_name")) ' Our buyers reference is set in YourReference field.
                dataValuesAdded.Add("EDIInformation.EDIYourElectronicReference: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_invoice_name")))
                invoiceEDIInfo.EDIOurElectronicReference = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_manager")) ' Our seller.
                dataValuesAdded.Add("EDIInformation.EDIOurElectronicReference: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_manager")))

                externalSyncObjectv31.EDIInformation = invoiceEDIInfo
            Catch ex As Exception
                ' Each header value is on its own line, so the message shows the last field that
                ' was set before the failure.
                Dim errmsg As String = "Error on setting head data - externalSyncObjecttypeInvoice: " & Join(dataValuesAdded.ToArray(), vbNewLine)
                MelroroCommon.HandleSynkException(externalSyncConfig, errmsg)
                Throw New Exception(errmsg, ex)
            End Try

            'External sync object type invoice complete

            'Set invoice rows

            Dim rowCount = MelroroCommon.occurrences(MelroroCommon.rs2("str_data"), "<row>")

            Dim br As InvoiceRow
            Dim i As Object
            Dim profitcentre As String = ""
            ' rowCount is the number of "<row>" occurrences in the raw str_data text, and i is put
            ' into each row path as row[i]. With zero rows the loop does not run, and profitcentre
            ' stays empty.
            For i = 0 To rowCount - 1
                br = New InvoiceRow()

                Dim dataRowValuesAdded As List(Of String) = New List(Of String)()

                Try

                    ' The article number is only set when an imported article number is present.
                    ' Its presence also decides whether a description is sent and whether the
                    ' housework rules apply.
                    If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_imported_articleno") <> "" Then
                        br.ArticleNumber = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_imported_articleno"))
                        dataRowValuesAdded.Add("ArticleNumber: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_imported_articleno")))
                    End If

                    ' A row without an article number always gets a description, and force_text
                    ' makes an article row send one as well.
                    If (MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_imported_articleno") = "" Or MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/force_text") <> "") Then
                        ' CRLF pairs are removed first and then any remaining LF, so a multi-line
                        ' name becomes one line with the parts joined directly and no space
                        ' between them. After that, an empty or whitespace-only result becomes "".
                        Dim rowDescriptiondata = MelroroCommon.toSQLstr(Replace(Replace(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_name"), vbCrLf, ""), vbLf, ""))
                        If rowDescriptiondata Is Nothing OrElse String.IsNullOrEmpty(rowDescriptiondata) Then
                            rowDescriptiondata = ""
                        End If
                        If Regex.IsMatch(rowDescriptiondata, "^\s*$") = True Then rowDescriptiondata = ""
                        br.Description = rowDescriptiondata
                        dataRowValuesAdded.Add("Description: " & rowDescriptiondata)
                    End If

                    If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_unit") <> "" Then
                        br.Unit = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_unit"))
                        dataRowValuesAdded.Add("Unit: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_unit")))
                    End If

                    ' Rows without dec_quantity leave DeliveredQuantity unset.
                    If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_quantity") <> "" Then
                        If externalSyncObjectv31.Credit Then
                            ' For credit invoices the quantity is converted, read with Val,
                            ' negated and converted again. For example, a quantity of 2.5 is sent
                            ' as -2.5.
                            br.DeliveredQuantity = MelroroCommon.toSQLdec(Val(MelroroCommon.toSQLdec(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_quantity"))) * -1)
                            dataRowValuesAdded.Add("DeliveredQuantity: " & br.DeliveredQuantity)
                        Else
                            br.DeliveredQuantity = MelroroCommon.toSQLdec(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_quantity"))
                            dataRowValuesAdded.Add("DeliveredQuantity: " & MelroroCommon.toSQLdec(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_quantity")))
                        End If
                    End If

                    ' Decimal commas are replaced with points for the API. For example, "123,50"
                    ' is sent as "123.50", while the log line keeps the value before the
                    ' replacement.
                    If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_price") <> "" Then
                        br.Price = Replace(MelroroCommon.toSQLdec(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_price")), ",", ".")
                        dataRowValuesAdded.Add("Price: " & MelroroCommon.toSQLdec(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_price")))
                    End If

                    ' The discount text gets the same comma-to-point replacement and is always
                    ' sent as a percentage.
                    If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_discount") <> "" Then

                        br.Discount = Replace(MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_discount")), ",", ".")
                        dataRowValuesAdded.Add("Discount: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/dec_discount")))
                        br.DiscountType = InvoiceConnector.DiscountType.Percent
                        dataRowValuesAdded.Add("DiscountType: " & CStr(InvoiceConnector.DiscountType.Percent) & " (Percent)")
                    End If

                    ' Rows other than "T" rows get a cost centre and a project, with the header's
                    ' str_profitcentre and str_project passed as the extra argument to the row
                    ' lookup.
                    If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_type_of_row") <> "T" Then
                        br.CostCenter = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_profitcentre", MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_profitcentre")))
                        dataRowValuesAdded.Add("CostCenter: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_profitcentre", MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_profitcentre"))))
                        br.Project = MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_project", MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project")))
                        dataRowValuesAdded.Add("Project: " & MelroroCommon.toSQLstr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_project", MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project"))))
                    End If
                    ' The header profit centre is read on every row but is the same each time.
                    ' After the loop it becomes the invoice-level CostCenter if it is not empty.
                    profitcentre = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_profitcentre")

                    'if row is a textrow, set account number = 0
                    If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_type_of_row") = "T" Then
                        ' Text rows ("T") get account number 0, and they also skip the cost centre
                        ' and project above.
                        br.AccountNumber = 0
                        dataRowValuesAdded.Add("AccountNumber: 0 ")
                    End If
                    Dim housework As String = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/int_houseworktype")
                    Dim houseunit = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & i & "]/str_unit")


                    ' The housework fields are only set on rows that carry an article number or a
                    ' price, so plain text rows never get them.
                    If Not String.IsNullOrEmpty(br.ArticleNumber) Or Not String.IsNullOrEmpty(br.Price) Then
                        ' With no tax reduction type ("none"), priced rows are marked as
                        ' non-housework with the type "API_BLANK".
                        If trt = "none" Then
                            br.HouseWork = False
                            br.HouseWorkType = "API_BLANK"
                            dataRowValuesAdded.Add("Housework: " & br.HouseWork)
                            dataRowValuesAdded.Add("HouseworkType: " & br.HouseWorkType)
                        Else
                            ' A row with a non-zero housework type is marked as housework, and its
                            ' type key comes from FortnoxHouseWorkTypeExtension.
                            If Not housework = "0" AndAlso Not housework = "" AndAlso Not trt = "none" Then 'override setting in Fortnox, if tax reduction = hsh, rot, rut, lmh
                                br.HouseWork = True
                                br.HouseWorkType = ZalsaLio.Core.Types.Enums.FortnoxHouseWorkTypeExtension.GetKeyName(housework)
                                If houseunit = "h" Or houseunit = "Tim" Or houseunit = "Timmar" Then
                                    ' Hours are reported only for the units "h", "Tim" and
                                    ' "Timmar". They come from DeliveredQuantity, parsed with the
                                    ' invariant culture and rounded away from zero, so 2.5 becomes
                                    ' 3 and a credited -2.5 becomes -3.
                                    Dim hworkhours As Integer = Convert.ToInt32(Math.Round(Decimal.Parse(br.DeliveredQuantity, System.Globalization.CultureInfo.InvariantCulture), MidpointRounding.AwayFromZero))
                                    br.HouseWorkHoursToReport = hworkhours
                                End If
                                dataRowValuesAdded.Add("Housework: " & br.HouseWork)
                                dataRowValuesAdded.Add("HouseworkType: " & br.HouseWorkType)
                                dataRowValuesAdded.Add("HouseworkHoursToReport: " & br.HouseWorkHoursToReport)
                            Else
                                ' When a tax reduction is set but the row has no housework type,
                                ' or has type "0", the row is marked "OTHERCOSTS".
                                br.HouseWork = False
                                br.HouseWorkType = "OTHERCOSTS"
                                dataRowValuesAdded.Add("Housework: " & br.HouseWork)
                                dataRowValuesAdded.Add("HouseworkType: " & br.HouseWorkType)
                            End If
                        End If

                    End If

                    ' The row's logged values are only added to the shared list after the row is
                    ' on the invoice, as one multi-line entry.
                    externalSyncObjectv31.InvoiceRows.Add(br)
                    dataValuesAdded.Add(Join(dataRowValuesAdded.ToArray(), vbNewLine))

                Catch ex As Exception
                ' The message carries the header values and every row added before this one, and
                ' the original exception is kept as the inner exception.
                Dim errmsg As String = $"Error on adding rows - externalSyncObjecttypeInvoice: {Join(dataValuesAdded.ToArray(), vbNewLine)}"
                MelroroCommon.HandleSynkException(externalSyncConfig, errmsg)
                Throw New Exception(errmsg, ex)
                End Try
            Next


            'Update profitcentre in header
            If Not profitcentre = "" Then externalSyncObjectv31.CostCenter = profitcentre

            'push to external system
            Try
                'https://www.fortnox.se/api/v3/invoices
                externalSyncObjecttypeInvoice = ic.Create(externalSyncObjectv31)
                ' Net is read from the invoice that Fortnox returns, not from the object that was
                ' sent, so it reflects the totals Fortnox calculated.
                invoiceTotalExclVat = externalSyncObjecttypeInvoice.Net
            Catch ex As Exception
            Dim errmsg As String = "Error on Create - externalSyncObjecttypeInvoice: " & Join(dataValuesAdded.ToArray(), vbNewLine)
            MelroroCommon.HandleSynkException(externalSyncConfig, errmsg)
            Throw New Exception(errmsg, ex)
            End Try
            ' This check covers API errors that the connector records in HasError instead of
            ' throwing. It reports the Fortnox error code and message together with all the sent
            ' values.
            If ic.HasError Then
                Dim errorString As String = String.Format("ERROR FN3 invoice insert/update {0} : {1} : {2}", ic.Error.Code.ToString(), ic.Error.Message.ToString(), Join(dataValuesAdded.ToArray(), vbNewLine))
                MelroroCommon.HandleSynkException(externalSyncConfig, errorString)
                Throw New Exception(errorString)
            End If


            ' Every logged header and row value is appended, so a successful export returns the
            ' full list of what was sent.
            str_debugdata += Join(dataValuesAdded.ToArray(), vbNewLine)

            ' The Fortnox document number goes back through writebackvalue, so the caller can link
            ' its record to the created invoice.
            writebackvalue = externalSyncObjecttypeInvoice.DocumentNumber
            Return str_debugdata
        End Function
End Module
