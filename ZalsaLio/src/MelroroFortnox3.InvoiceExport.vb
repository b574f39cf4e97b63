' Builds one Fortnox invoice from the current sync record's XML (rs2("str_data")), sends it
' through the Fortnox API and returns a text log of every field it sent. The header is filled
' first, then one invoice row per <row> element, and then a single Create call posts the whole
' invoice. Credentials must be set before any connector is used, and the Fortnox price lists are
' fetched before the header so that only known price list codes are assigned. rowLog collects the
' header and row values across all steps and is put into every error message. On success the
' document number and net total go back to the caller through the ByRef parameters.
Imports EdiLibrary.Edi
Imports EdiLibrary.Formatters

Imports itextsharp.text
Imports itextsharp.text.pdf

Imports System.Text.RegularExpressions

Imports ZalsaLio.Core.Services
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.Enums
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Edi
Imports ZalsaLio.ExternalSync.Edi.FileReceiver
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export

Imports Serilog

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Returns str_debugdata with the field log appended. writebackvalue receives the created
    ''' DocumentNumber and invoiceTotalExclVat receives the invoice Net; neither is set if any step
    ''' throws.
    ''' </summary>
    Private Function ExportInvoice(ByVal externalSyncConfig As ExternalSyncConfig, ByVal str_debugdata As String, ByRef writebackvalue As Integer, ByRef invoiceTotalExclVat As String) As String
        ' currentDataXml is only used later to build the invoice comments.
        Dim currentDataXml As XElement = ParseSyncData()
        ' Credentials come from the module-level config, not from the externalSyncConfig
        ' parameter.
        SetConnectionCredentials(__global__externalSyncConfig)

        If (sync_debug) Then Log.Information("Entry type is INVOICE")

        If (sync_debug) Then Log.Information("Setting fields")
        Dim rowLog As New List(Of String)
        ' This default of 30 days is used both for the due date and for TermsOfPayment when the
        ' record has no str_paycond.
        Dim payterms_days = "30"


        If nodeContent(rs2("str_data"), "str_paycond", "") <> "" Then payterms_days = CStr(nodeContent(rs2("str_data"), "str_paycond", ""))
        Dim INV_timeDate As Date = Nothing
        Dim INV_dateString = ""
        ' An explicit time_date is preferred; otherwise the first 10 characters of time_created
        ' are used, so that column's text must begin with a date the invariant culture can parse.
        If nodeContent(rs2("str_data"), "time_date", "") <> "" Then
            INV_dateString = CStr(nodeContent(rs2("str_data"), "time_date", ""))
            INV_timeDate = Date.Parse(CStr(nodeContent(rs2("str_data"), "time_date", "")), Globalization.CultureInfo.InvariantCulture)

        Else
            INV_dateString = Left(CStr(rs2("time_created")), 10)
            INV_timeDate = Date.Parse(Left(CStr(rs2("time_created")), 10), Globalization.CultureInfo.InvariantCulture)
        End If
        ' The due date is the invoice date plus the payment days, e.g. str_paycond "10" gives a
        ' due date ten days after the invoice date.
        Dim INV_dueDate As Date = INV_timeDate.AddDays(Int32.Parse(payterms_days))

        Dim INV_dueDateString As String = INV_dueDate.ToString("yyyy-MM-dd")

        Dim INV_constructionVat = toSQLint(nodeContent(rs2("str_data"), "int_constructionvat", ""))

        If INV_constructionVat = 1 Then
        End If
        Dim str_organisation_number = nodeContent(rs2("str_data"), "str_organisation_number", "")

        Dim fortnoxPriceListValidator As PriceListConnector = New PriceListConnector
        fortnoxPriceListValidator.RequestXml = True
        fortnoxPriceListValidator.ResponseXml = True

        Dim priceLists As List(Of PriceListSubset) = fortnoxPriceListValidator.Find.PriceListSubset
        Dim fortnoxPriceLists As String() = priceLists.Select(Function(item) item.Code).ToArray()

        Dim fortnoxInvoiceConnector As InvoiceConnector = New InvoiceConnector()
        fortnoxInvoiceConnector.RequestXml = True
        fortnoxInvoiceConnector.ResponseXml = True
        Dim newInvoice As New Invoice
        Dim resultingInvoice As Invoice

        ' Maps the numeric int_taxreductiontype (default "0") to its key name; the value "none"
        ' later turns off housework on every row.
        Dim reductiontype As String = TaxReductionTypeExtension.GetKeyName(Of String)(nodeContent(rs2("str_data"), "int_taxreductiontype", "0"))

        ' Any failure while filling the header is rethrown with the fields logged so far, after
        ' HandleSynkException has been called.
        Try
            ' Prices are sent exclusive of VAT, which matches reading the Net total back after
            ' Create.
            newInvoice.VATIncluded = False
            newInvoice.OurReference = toSQLstr(nodeContent(rs2("str_data"), "str_manager", ""))
            rowLog.Add("OurReference: " & toSQLstr(nodeContent(rs2("str_data"), "str_manager", "")))
            newInvoice.InvoiceDate = INV_dateString
            rowLog.Add("InvoiceDate: " & INV_dateString)
            newInvoice.DueDate = toSQLstr(INV_dueDateString)
            rowLog.Add("DueDate: " & toSQLstr(INV_dueDateString))
            newInvoice.Freight = "0"
            rowLog.Add("Freight: 0")
            newInvoice.RoundOff = "0"
            rowLog.Add("RoundOff: 0")
            newInvoice.TaxReductionType = reductiontype
            rowLog.Add("TaxReductionType: " & newInvoice.TaxReductionType)
            newInvoice.InvoiceType = InvoiceConnector.InvoiceType.INVOICE
            rowLog.Add("InvoiceType: " & CStr(InvoiceConnector.InvoiceType.INVOICE))

            ' Type "K" marks a credit invoice; the row loop also negates delivered quantities when
            ' Credit is set.
            If (nodeContent(rs2("str_data"), "str_type_of_invoice", "") = "K") Then
                newInvoice.Credit = True
                rowLog.Add("Credit: " & CStr(True))
            Else
                newInvoice.Credit = False
                rowLog.Add("Credit: " & CStr(False))
            End If
            ' Without str_paycond the default day count is sent as the terms code; otherwise the
            ' raw str_paycond value is sent.
            If nodeContent(rs2("str_data"), "str_paycond", "") = "" Then
                newInvoice.TermsOfPayment = CStr(payterms_days)
                rowLog.Add("TermsOfPayment: " & CStr(payterms_days))
            Else
                newInvoice.TermsOfPayment = toSQLstr(nodeContent(rs2("str_data"), "str_paycond", vbNullChar))
                rowLog.Add("TermsOfPayment: " & toSQLstr(nodeContent(rs2("str_data"), "str_paycond", "")))
            End If
            newInvoice.Project = toSQLstr(nodeContent(rs2("str_data"), "str_project", ""))
            rowLog.Add("Project: " & toSQLstr(nodeContent(rs2("str_data"), "str_project", "")))
            newInvoice.Address1 = toSQLstr(nodeContent(rs2("str_data"), "str_invoice_address1", ""))
            rowLog.Add("Address1: " & toSQLstr(nodeContent(rs2("str_data"), "str_invoice_address1", "")))
            newInvoice.Address2 = toSQLstr(nodeContent(rs2("str_data"), "str_invoice_address2", ""))
            rowLog.Add("Address2: " & toSQLstr(nodeContent(rs2("str_data"), "str_invoice_address2", "")))
            ' A record without a customer number is booked on the TrashCustomerNo from the
            ' module-level config.
            If nodeContent(rs2("str_data"), "str_no", "") = "" Then
                newInvoice.CustomerNumber = __global__externalSyncConfig.TrashCustomerNo
                rowLog.Add("CustomerNumber: " & toSQLstr(__global__externalSyncConfig.TrashCustomerNo))

            Else
                newInvoice.CustomerNumber = toSQLstr(nodeContent(rs2("str_data"), "str_no", ""))
                rowLog.Add("CustomerNumber: " & toSQLstr(nodeContent(rs2("str_data"), "str_no", "")))
            End If

            newInvoice.CustomerName = toSQLstr(nodeContent(rs2("str_data"), "str_assigner", ""))
            rowLog.Add("CustomerName: " & toSQLstr(nodeContent(rs2("str_data"), "str_assigner", "")))
            newInvoice.City = toSQLstr(nodeContent(rs2("str_data"), "str_invoice_city", ""))
            rowLog.Add("City: " & toSQLstr(nodeContent(rs2("str_data"), "str_invoice_city", "")))

            ' An unknown or empty price list code leaves PriceList unset and adds nothing to the
            ' log.
            If fortnoxPriceLists.Contains(toSQLstr(nodeContent(rs2("str_data"), "str_pricelist", ""))) Then
                newInvoice.PriceList = toSQLstr(nodeContent(rs2("str_data"), "str_pricelist", ""))
                rowLog.Add("PriceList: " & toSQLstr(nodeContent(rs2("str_data"), "str_pricelist", "")))
            End If

            newInvoice.YourReference = toSQLstr(nodeContent(rs2("str_data"), "str_invoice_name", ""))
            rowLog.Add("YourReference: " & toSQLstr(nodeContent(rs2("str_data"), "str_invoice_name", "")))
            newInvoice.ZipCode = toSQLstr(nodeContent(rs2("str_data"), "str_invoice_postcode", ""))
            rowLog.Add("ZipCode: " & toSQLstr(nodeContent(rs2("str_data"), "str_invoice_postcode", "")))

            ' str_invoicemarking is sent as YourOrderNumber, although it is logged under
            ' "Remarks".
            Dim YourOrderNumber As String = toSQLstr(nodeContent(rs2("str_data"), "str_invoicemarking", ""))

            rowLog.Add("Remarks: " & toSQLstr(nodeContent(rs2("str_data"), "str_invoicemarking", "")))

            ' A value that is only whitespace is sent as an empty string.
            If Regex.IsMatch(YourOrderNumber, "^\s*$") Then
                YourOrderNumber = ""
            End If

            newInvoice.YourOrderNumber = YourOrderNumber

            ' Parameter16 = "1" turns off the comments built from currentDataXml.
            If externalSyncConfig.Parameter16 <> "1" Then

                Dim comments = currentDataXml.FormatComments
                newInvoice.Comments = comments
                rowLog.Add($"Comments: {comments}")

            End If

            ' The EDI references repeat the same values as YourReference and OurReference.
            Dim edi As New InvoiceEDIInformation
            edi.EDIYourElectronicReference = toSQLstr(nodeContent(rs2("str_data"), "str_invoice_name", ""))
            rowLog.Add("EDIInformation.EDIYourElectronicReference: " & toSQLstr(nodeContent(rs2("str_data"), "str_invoice_name", "")))
            edi.EDIOurElectronicReference = toSQLstr(nodeContent(rs2("str_data"), "str_manager", ""))
            rowLog.Add("EDIInformation.EDIOurElectronicReference: " & toSQLstr(nodeContent(rs2("str_data"), "str_manager", "")))
            newInvoice.EDIInformation = edi


        Catch ex As Exception
            ' The message holds every header field logged before the failure.
            Dim errorValue As String = "Error on setting head data - externalSyncObjecttypeInvoice: " & Join(rowLog.ToArray, vbCrLf)
            HandleSynkException(externalSyncConfig, errorValue)
            Throw New Exception(errorValue, ex)
        End Try

        'Rows
        Dim number_of_rows = occurrences(rs2("str_data"), "<row>")
        ' Set on each row to the header str_profitcentre, so after the loop it is either that
        ' value or "" when there are no rows.
        Dim speciallager = ""

        ' The row count comes from counting "<row>" in the raw text, and rows are read as row[0]
        ' to row[count-1]; when the count is zero the invoice is sent with no rows.
        For i = 0 To number_of_rows - 1


            Dim nextRow As New InvoiceRow
            Dim nextRowLog As New List(Of String)
            Try
                If nodeContent(rs2("str_data"), "row[" & i & "]/str_imported_articleno", "") <> "" Then
                    nextRow.ArticleNumber = toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/str_imported_articleno", ""))
                    nextRowLog.Add("ArticleNumber: " & toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/str_imported_articleno", "")))
                End If


                ' A free-text description is sent when there is no article number or when
                ' force_text is set; line breaks are removed so it stays on one line.
                If (nodeContent(rs2("str_data"), "row[" & i & "]/str_imported_articleno", "") = "") Or (nodeContent(rs2("str_data"), "row[" & i & "]/force_text", "") <> "") Then
                    Dim rad As String = toSQLstr(Replace(Replace(CStr(nodeContent(rs2("str_data"), "row[" & i & "]/str_name", "")), vbCrLf, ""), vbLf, ""))

                    ' Both checks reduce a missing value to "", and the regex then clears a value
                    ' that is only whitespace.
                    If rad Is Nothing Then rad = ""
                    If String.IsNullOrEmpty(rad) Then rad = ""

                    If Regex.IsMatch(rad, "^\s*$") Then
                        rad = ""
                    End If
                    nextRow.Description = rad
                    nextRowLog.Add("Description: " & rad)
                End If


                If nodeContent(rs2("str_data"), "row[" & i & "]/str_unit", "") <> "" Then
                    nextRow.Unit = toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/str_unit", ""))
                    nextRowLog.Add("Unit: " & toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/str_unit", "")))
                End If
                ' For credit invoices the quantity is negated, e.g. dec_quantity "3" becomes -3.
                If nodeContent(rs2("str_data"), "row[" & i & "]/dec_quantity", "") <> "" Then
                    If (CBool(newInvoice.Credit)) Then
                        nextRow.DeliveredQuantity = toSQLdec(Val(toSQLdec(nodeContent(rs2("str_data"), "row[" & i & "]/dec_quantity", ""))) * -1)
                        nextRowLog.Add("DeliveredQuantity: " & nextRow.DeliveredQuantity)
                    Else
                        nextRow.DeliveredQuantity = toSQLdec(nodeContent(rs2("str_data"), "row[" & i & "]/dec_quantity", ""))
                        nextRowLog.Add("DeliveredQuantity: " & toSQLdec(nodeContent(rs2("str_data"), "row[" & i & "]/dec_quantity", "")))
                    End If

                End If
                If nodeContent(rs2("str_data"), "row[" & i & "]/dec_price", "") <> "" Then
                    ' A comma decimal separator is replaced with a dot, e.g. "12,50" is sent as
                    ' "12.50".
                    nextRow.Price = Replace(CStr(toSQLdec(nodeContent(rs2("str_data"), "row[" & i & "]/dec_price", ""))), ",", ".")
                    nextRowLog.Add("Price: " & toSQLdec(nodeContent(rs2("str_data"), "row[" & i & "]/dec_price", "")))
                End If

                If nodeContent(rs2("str_data"), "row[" & i & "]/dec_discount", "") <> "" Then
                    ' The discount is sent as given, with DiscountType 1, which the log labels as
                    ' a percent.
                    nextRow.Discount = Replace(CStr(toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/dec_discount", ""))), ",", ".")
                    nextRowLog.Add("Discount: " & toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/dec_discount", "")))
                    nextRow.DiscountType = 1
                    nextRowLog.Add("DiscountType: " & CStr(1) & " (Percent)")
                End If


                ' Rows that are not of type "T" get a cost center and project, using the row value
                ' first and the header value when the row has none.
                If nodeContent(rs2("str_data"), "row[" & i & "]/str_type_of_row", "") <> "T" Then
                    nextRow.CostCenter = toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/str_profitcentre", nodeContent(rs2("str_data"), "str_profitcentre", "")))
                    nextRowLog.Add("CostCenter: " & toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/str_profitcentre", nodeContent(rs2("str_data"), "str_profitcentre", ""))))

                    nextRow.Project = toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/str_project", nodeContent(rs2("str_data"), "str_project", "")))
                    nextRowLog.Add("Project: " & toSQLstr(nodeContent(rs2("str_data"), "row[" & i & "]/str_project", nodeContent(rs2("str_data"), "str_project", ""))))
                End If
                ' The header profit centre is stored here and applied once to the whole invoice
                ' after the loop.
                speciallager = nodeContent(rs2("str_data"), "str_profitcentre", "")

                ' "T" rows are sent with account number 0.
                If nodeContent(rs2("str_data"), "row[" & i & "]/str_type_of_row", "") = "T" Then
                    nextRow.AccountNumber = CStr(0)
                    nextRowLog.Add("AccountNumber: 0 ")
                End If


                Dim housework_type As String = nodeContent(rs2("str_data"), "row[" & i & "]/int_houseworktype", "")
                Dim unit = nodeContent(rs2("str_data"), "row[" & i & "]/str_unit", "")

                ' Housework fields are set only on rows that have an article number or a price;
                ' plain text rows get none.
                If Not String.IsNullOrEmpty(nextRow.ArticleNumber) Or Not String.IsNullOrEmpty(nextRow.Price) Then

                    Dim tax_reduction_type = CStr(reductiontype)
                    ' With no tax reduction, the row is marked as not housework and its type is
                    ' "API_BLANK".
                    If tax_reduction_type = "none" Then
                        nextRow.HouseWork = False
                        nextRow.HouseWorkType = "API_BLANK"
                        nextRowLog.Add("Housework: " & nextRow.HouseWork)
                        ' We should not have house work types
                        nextRowLog.Add("HouseworkType: " & nextRow.HouseWorkType)
                    Else


                        If housework_type <> "0" AndAlso housework_type <> "" AndAlso reductiontype <> "none" Then
                            nextRow.HouseWork = True
                            nextRow.HouseWorkType = FortnoxHouseWorkTypeExtension.GetKeyName(Of String)(housework_type)


                            ' Hour units report the quantity rounded away from zero, e.g. 2.5
                            ' gives 3, or -3 on a credit. If the row has no quantity,
                            ' Decimal.Parse gets Nothing and the row fails.
                            If unit = "h" Or unit = "Tim" Or unit = "Timmar" Then
                                'Check if we have hours, then report to houseworksystem
                                Dim hours = CInt(Math.Round(Decimal.Parse(nextRow.DeliveredQuantity, Globalization.CultureInfo.InvariantCulture), MidpointRounding.AwayFromZero))
                                nextRow.HouseWorkHoursToReport = CStr(hours)
                            End If


                            nextRowLog.Add("Housework: " & nextRow.HouseWork)
                            nextRowLog.Add("HouseworkType: " & nextRow.HouseWorkType)
                            nextRowLog.Add("HouseworkHoursToReport: " & nextRow.HouseWorkHoursToReport)
                        Else
                            ' A row under a tax reduction but without a housework type is sent as
                            ' "OTHERCOSTS".
                            nextRow.HouseWork = False
                            nextRow.HouseWorkType = "OTHERCOSTS"
                            nextRowLog.Add("Housework: " & nextRow.HouseWork)
                            nextRowLog.Add("HouseworkType: " & nextRow.HouseWorkType)
                        End If
                    End If
                End If
                ' The row's log is added to rowLog only after the row succeeds, so a row error
                ' lists the previous rows but not the failing one.
                newInvoice.InvoiceRows.Add(nextRow)
                rowLog.Add(Join(nextRowLog.ToArray, vbCrLf))
            Catch ex As Exception
                ' The exception is wrapped after HandleSynkException so the caller sees the row
                ' failure together with the log.
                Dim errorValue As String = $"Error on adding rows - externalSyncObjecttypeInvoice: {Join(rowLog.ToArray, vbCrLf)}"
                HandleSynkException(externalSyncConfig, errorValue)
                Throw New Exception(errorValue, ex)
            End Try
        Next

        ' The cost center is set on the header only when the record has a profit centre.
        If (speciallager <> "") Then
            newInvoice.CostCenter = speciallager
        End If

        Try
            ' One Create call sends the header and all rows; Net is returned as the total
            ' excluding VAT.
            resultingInvoice = fortnoxInvoiceConnector.Create(newInvoice)
            invoiceTotalExclVat = resultingInvoice.Net
        Catch ex As Exception
            Dim errorValue As String = "Error on Create - externalSyncObjecttypeInvoice: " & Join(rowLog.ToArray, vbCrLf)
            HandleSynkException(externalSyncConfig, errorValue)
            Throw New Exception(errorValue, ex)
        End Try


        ' The connector can report an error without throwing, so HasError is checked after Create
        ' as well.
        If fortnoxInvoiceConnector.HasError Then
            Dim errorValue As String = $"ERROR FN3 invoice insert/update {fortnoxInvoiceConnector.[Error].Code.ToString()} : {fortnoxInvoiceConnector.[Error].Message.ToString()} : {Join(rowLog.ToArray, vbCrLf)}"
            HandleSynkException(externalSyncConfig, errorValue)
            Throw New Exception(errorValue)
        Else
            ' str_debugdata is passed ByVal, so the appended log reaches the caller only through
            ' the return value.
            str_debugdata += Join(rowLog.ToArray, vbCrLf)
            ' DocumentNumber is assigned to an Integer, so a non-numeric value would fail the
            ' conversion.
            writebackvalue = resultingInvoice.DocumentNumber

        End If


        Return str_debugdata
    End Function
End Module
