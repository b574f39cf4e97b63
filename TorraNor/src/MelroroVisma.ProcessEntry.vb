' Exports one queued external_sync entry, read from the shared record rs2, into the accounting
' system through the ADK wrapper. processEntryVisma picks a branch from int_objecttype and fills
' an ADK struct from tags that nodeContent reads out of str_data. It then adds or updates that
' struct according to int_task, where 0 is insert and 1 is update. The handle pData, the command
' query and the connection conn3 are module state that the branches reuse; pData is freed at the
' end for every type except 6. The text returned by each setAdkField call is collected in
' internal_exporterror, and both the success path and the Catch save that trace to
' external_sync.str_debugdata; syncStatus is set True on both paths.
Imports AdkNetWrapper.Api
Imports TorraNor.RekylCommon
Imports System.Data.SqlClient

Partial Module MelroroVisma

    ''' <summary>
    ''' Takes no arguments: the entry comes from rs2, and the final external_sync updates use the
    ''' module's id, so both must refer to the same row before the call. Failures inside the
    ''' branches are caught by the outer Catch below rather than passed to the caller.
    ''' </summary>
    Public Sub processEntryVisma()
        ' Debug trace for the entry: every setAdkField return, row separators and notes are
        ' appended here. It is saved to str_debugdata on both success and failure, and the type 6
        ' branch puts it into its wrapped exception message.
        Dim internal_exporterror As String = ""
        ' Stays empty unless the invoice branch could not attach every file. Whatever it holds,
        ' cut to 255 characters, replaces preinvoice.str_exporterror after a successful invoice
        ' export, so an empty value clears an earlier error there.
        Dim prepaymentWarning As String = ""

        Try

            If sync_debug Then Serilog.Log.Information("Entering processEntryVisma")

            Dim adkerror As AdkNetWrapper.Api.ADKERROR
            Dim fields As New Dictionary(Of String, AdkNetWrapper.Api.ADKERROR)
            fields.Add("accrual", Nothing)

            ' Branches, as their log lines name them: 0 customer, 1 project, 2 invoice, 3 supplier
            ' invoice, 6 accrual and 4 supplier. Any other value reaches the write-back and
            ' completion steps with no ADK work done, and those steps still call AdkDeleteStruct
            ' on pData.
            Select Case rs2("int_objecttype")
                Case 0
                    If sync_debug Then Serilog.Log.Information("Entry type is CUSTOMER")
                    If sync_debug Then Serilog.Log.Information("Creating pData")
                    ' Struct type 0 is the customer record; the same number is passed as the
                    ' second argument of every setAdkField call in this branch.
                    pData = AdkCreateData(0)

                    ' An update first loads the stored customer: sort order 0, key field 0 set to
                    ' str_updateid, then AdkFind. The field writes below then change that found
                    ' record instead of a fresh one. An insert skips the lookup.
                    If rs2("int_task") = 1 Then
                        If sync_debug Then Serilog.Log.Information("Entry action is UPDATE")
                        adkerror = AdkSetSortOrder(pData, CType(0, ADK_SORT_ORDER))
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                        adkerror = AdkSetStr(pData, 0, rs2("str_updateid"))
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                        If sync_debug Then Serilog.Log.Information("Running AdkFind")
                        adkerror = AdkFind(pData)
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                    ElseIf rs2("int_task") = 0 Then
                        If sync_debug Then Serilog.Log.Information("Entry action is INSERT")
                    End If

                    If sync_debug Then Serilog.Log.Information("Setting fields")

                    Dim inserted_to_crm As Boolean = False
                    ' A non-empty int_crm tag marks the entry for linking back to the CRM side
                    ' once the customer has been saved; customer_no keeps the value for that call.
                    Dim customer_no As String = nodeContent(rs2("str_data"), "int_crm", "")
                    If Not String.IsNullOrEmpty(customer_no) Then
                        inserted_to_crm = True
                    End If


                    ' Each optional field is looked up twice: once with an empty default to decide
                    ' whether to write, and once with Chr(0) as default for the value itself. A
                    ' tag whose first lookup returns "" leaves the field as it is, which on update
                    ' keeps the stored value.
                    If nodeContent(rs2("str_data"), "str_no", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 0, nodeContent(rs2("str_data"), "str_no", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_assigner", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 1, nodeContent(rs2("str_data"), "str_assigner", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_invoice_name", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 22, nodeContent(rs2("str_data"), "str_invoice_name", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_invoice_address1", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 3, nodeContent(rs2("str_data"), "str_invoice_address1", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_invoice_address2", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 4, nodeContent(rs2("str_data"), "str_invoice_address2", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_invoice_postcode", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 6, nodeContent(rs2("str_data"), "str_invoice_postcode", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_invoice_city", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 7, nodeContent(rs2("str_data"), "str_invoice_city", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_invoice_email", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 62, nodeContent(rs2("str_data"), "str_invoice_email", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_invoice_phone", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 9, nodeContent(rs2("str_data"), "str_invoice_phone", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_invoice_mobile", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 88, nodeContent(rs2("str_data"), "str_invoice_mobile", Chr(0)))

                    If nodeContent(rs2("str_data"), "str_pricelist", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 43, nodeContent(rs2("str_data"), "str_pricelist", Chr(0)))

                    ' The same str_corporateno value also drives the VAT number written further
                    ' down.
                    If nodeContent(rs2("str_data"), "str_corporateno", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 25, nodeContent(rs2("str_data"), "str_corporateno", Chr(0)))
                    If nodeContent(rs2("str_data"), "int_buildservice", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 78, nodeContent(rs2("str_data"), "int_buildservice", Chr(0)))

                    ' On this customer struct the two tax-reduction tags go to fields 135 and 134;
                    ' the invoice branch maps the same tags to 134 and 133 on struct 6.
                    If nodeContent(rs2("str_data"), "str_tax_reduction_description_or_property", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 135, nodeContent(rs2("str_data"), "str_tax_reduction_description_or_property", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_tax_reduction_housing_cooperative_identity_number", "") <> "" Then internal_exporterror &= setAdkField(pData, 0, 134, nodeContent(rs2("str_data"), "str_tax_reduction_housing_cooperative_identity_number", Chr(0)))

                    ' Field 59 is set only when numbers() of the corporate number is exactly 10
                    ' characters long. For example, a result of 5566778899 gives SE556677889901.
                    ' Any other length leaves field 59 as it is.
                    If CInt(Len(numbers(nodeContent(rs2("str_data"), "str_corporateno", "")))) = 10 Then
                        Dim vatnumber As Object = "SE" & numbers(nodeContent(rs2("str_data"), "str_corporateno", "")) & "01"
                        internal_exporterror &= setAdkField(pData, 0, 59, vatnumber)
                    End If


                    ' int_task picks AdkAdd or AdkUpdate. A value other than 0 or 1 calls neither,
                    ' and the check below then sees adkerror as it was left by earlier calls.
                    Select Case rs2("int_task")
                        Case 0
                            adkerror = AdkAdd(pData)
                        Case 1
                            adkerror = AdkUpdate(pData)
                    End Select
                    If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                    Dim customerId As String = ""
                    ' Field 0 is read back after the save, so it holds the customer number as the
                    ' ADK stored it, including on insert.
                    customerId = getAdkValue(pData, 0, False, False)

                    ' The saved number is written both as the write-back id and as str_updateid,
                    ' the key that the update path above looks up with AdkFind.
                    query = New SqlCommand("update external_sync set int_writebackid = @writebackid, str_updateid = @updateid where id = @id", conn3)
                    query.Parameters.AddWithValue("@writebackid", customerId)
                    query.Parameters.AddWithValue("@updateid", customerId)
                    query.Parameters.AddWithValue("@id", rs2("id"))
                    query.ExecuteNonQuery()

                    If inserted_to_crm Then
                        ' The link is created only for customers that had int_crm. A True return
                        ' adds a line to the debug trace, and a False return adds nothing.
                        If AddEconomyCustomerConnectionToCrm(customer_no, customerId) Then
                            internal_exporterror &= String.Format("{0} Connection added to crm : {1}", vbCrLf, customer_no)
                        End If
                    End If

                Case 1
                    If sync_debug Then Serilog.Log.Information("Entry type is PROJECT")
                    ' Struct type 10 is the project record.
                    pData = AdkCreateData(10)

                    ' An update locates the stored project with sort order 23 and key field 0 set
                    ' to str_updateid before any field is written.
                    If rs2("int_task") = 1 Then
                        If sync_debug Then Serilog.Log.Information("Entry action is UPDATE")
                        adkerror = AdkSetSortOrder(pData, CType(23, ADK_SORT_ORDER))
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                        adkerror = AdkSetStr(pData, 0, rs2("str_updateid"))
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                        If sync_debug Then Serilog.Log.Information("Running AdkFind")
                        adkerror = AdkFind(pData)
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                    End If

                    If sync_debug Then Serilog.Log.Information("Setting fields")
                    ' On update, field 20 is set to 0 and the record is saved at once, before any
                    ' other field changes. Its final value is written near the end of this branch.
                    ' On insert, nothing is saved here.
                    internal_exporterror &= setAdkField(pData, 10, 20, 0)
                    If rs2("int_task") = 1 Then
                        adkerror = AdkUpdate(pData)
                    End If
                    If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                    Dim completedProject As Integer = 0
                    ' An int_status of 4 is the only value that marks the project completed.
                    ' completedProject becomes 1, and that value is later written to field 20.
                    If (nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(4)) Then
                        completedProject = 1
                    End If

                    ' Field 4 gets the current time, and only for completed projects.
                    If completedProject = 1 Then internal_exporterror &= setAdkField(pData, 10, 4, Date.Now)
                    Dim completedate As String = ""
                    completedate = nodeContent(rs2("str_data"), "time_end", "")
                    ' With no time_end, field 3 falls back to the last day of the start year: a
                    ' time_start beginning with YYYY gives YYYY-12-31. With no time_start either,
                    ' the first four characters of Date.Now.ToString are used instead.
                    If completedate = "" Then
                        completedate = Left(nodeContent(rs2("str_data"), "time_start", Date.Now.ToString), 4) & "-12-31"
                    End If
                    internal_exporterror &= setAdkField(pData, 10, 3, completedate)

                    ' Read with an empty default so that the insert check below can detect a
                    ' missing project number. The field write on the next line uses the Chr(0)
                    ' default instead.
                    Dim _internal_no As Object = nodeContent(rs2("str_data"), "str_project", "")
                    internal_exporterror &= setAdkField(pData, 10, 0, nodeContent(rs2("str_data"), "str_project", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 10, 1, nodeContent(rs2("str_data"), "str_workingsite", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 10, 7, nodeContent(rs2("str_data"), "str_assigner", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 10, 10, nodeContent(rs2("str_data"), "str_invoice_name", Chr(0)))
                    ' The manager is cut to its first 20 characters, so a 25-character value loses
                    ' its last 5.
                    internal_exporterror &= setAdkField(pData, 10, 5, Left(nodeContent(rs2("str_data"), "str_manager", Chr(0)), 20))
                    internal_exporterror &= setAdkField(pData, 10, 2, nodeContent(rs2("str_data"), "time_start", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 10, 15, nodeContent(rs2("str_data"), "str_comment", Chr(0)))

                    ' Three outcomes for field 6. An absent tag returns Chr(0) and writes nothing.
                    ' An empty tag is replaced by the configured trash customer. Any other value
                    ' is written as it is.
                    Dim customerno As String = nodeContent(rs2("str_data"), "str_no", Chr(0))
                    If customerno = "" Then
                        customerno = __global__externalSyncConfig.TrashCustomerNo
                    End If
                    ' The trash customer number is written only if it is itself non-empty.
                    If customerno <> Chr(0) And customerno <> "" Then
                        internal_exporterror &= setAdkField(pData, 10, 6, customerno)
                    End If

                    ' Written after all other fields, so field 20 ends as 1 for status 4 and 0
                    ' otherwise.
                    internal_exporterror &= setAdkField(pData, 10, 20, completedProject)

                    Select Case rs2("int_task")
                        Case 0
                            ' An insert refuses an empty str_project. The thrown message says the
                            ' project needs a number before export, and the entry ends in the
                            ' outer Catch with that text as its error.
                            If _internal_no = "" Then Throw New Exception("Projekt måsta ha ett projectnummer innan man kan exportera det")
                            adkerror = AdkAdd(pData)
                        Case 1
                            adkerror = AdkUpdate(pData)
                    End Select
                    If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                Case 2
                    If sync_debug Then Serilog.Log.Information("Entry type is INVOICE")
                    Dim buildservice As Boolean = False

                    ' The company's BUILDSERVICE setting is read before any field is set, so field
                    ' 119 is written only when that setting is on.
                    adkerror = AdkGetCompanySetting("BUILDSERVICE", buildservice)
                    If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                    If sync_debug Then Serilog.Log.Information("Setting fields")
                    ' Struct type 6 is the customer invoice head. This branch never looks at
                    ' int_task and always ends in AdkAdd, so it only ever creates new invoices.
                    pData = AdkCreateData(6)
                    ' Payment condition used when the str_paycond lookup returns an empty string.
                    Dim syncer As String = "30"
                    internal_exporterror &= setAdkField(pData, 6, 15, nodeContent(rs2("str_data"), "str_assigner", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 6, 16, nodeContent(rs2("str_data"), "str_invoice_address1", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 6, 17, nodeContent(rs2("str_data"), "str_invoice_address2", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 6, 18, nodeContent(rs2("str_data"), "str_invoice_postcode", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 6, 19, nodeContent(rs2("str_data"), "str_invoice_city", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 6, 27, nodeContent(rs2("str_data"), "str_invoice_name", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 6, 28, nodeContent(rs2("str_data"), "str_invoicemarking", Chr(0)))
                    internal_exporterror &= setAdkField(pData, 6, 30, nodeContent(rs2("str_data"), "str_manager", Chr(0)))
                    If buildservice Then
                        internal_exporterror &= setAdkField(pData, 6, 119, nodeContent(rs2("str_data"), "int_buildservice", Chr(0)))
                    End If

                    If nodeContent(rs2("str_data"), "time_date", "") <> "" Then internal_exporterror &= setAdkField(pData, 6, 8, nodeContent(rs2("str_data"), "time_date", Chr(0)))

                    If nodeContent(rs2("str_data"), "str_electronic_reference", "") <> "" Then internal_exporterror &= setAdkField(pData, 6, 142, nodeContent(rs2("str_data"), "str_electronic_reference", Chr(0)))
                    If nodeContent(rs2("str_data"), "str_paycond", "") = "" Then
                        internal_exporterror &= setAdkField(pData, 6, 46, syncer)
                    Else
                        internal_exporterror &= setAdkField(pData, 6, 46, nodeContent(rs2("str_data"), "str_paycond", Chr(0)))
                    End If


                    Dim profitcentre As Object = nodeContent(rs2("str_data"), "str_profitcentre", "")
                    ' Profit centre and project are written only when they are non-empty, using
                    ' the values already read.
                    If profitcentre <> "" Then internal_exporterror &= setAdkField(pData, 6, 64, profitcentre)

                    Dim project As Object = nodeContent(rs2("str_data"), "str_project", "")
                    If project <> "" Then internal_exporterror &= setAdkField(pData, 6, 63, project)

                    ' The price list goes into field 43 only when there is no discount agreement;
                    ' with an agreement, field 43 is left alone.
                    If nodeContent(rs2("str_data"), "str_discount_agreement", "") = "" Then
                        internal_exporterror &= setAdkField(pData, 6, 43, nodeContent(rs2("str_data"), "str_pricelist", Chr(0)))
                    End If

                    ' Unlike the project branch, the default here is "", so the Chr(0) case can't
                    ' arise: the trash customer covers the empty case, and field 14 is written
                    ' every time.
                    Dim customerno As String = nodeContent(rs2("str_data"), "str_no", "")
                    If customerno = "" Then
                        customerno = __global__externalSyncConfig.TrashCustomerNo
                    End If
                    internal_exporterror &= setAdkField(pData, 6, 14, customerno)

                    ' Integer.Parse throws on any value that is not an integer, and the whole
                    ' entry then ends in the outer Catch before the invoice is added.
                    Dim int_tax_type As Integer = Integer.Parse(nodeContent(rs2("str_data"), "int_taxreductiontype", Chr(0)))
                    ' Tax-reduction types 1 and 2 both set field 127. Only type 1 adds field 132
                    ' and the two tax-reduction identifiers.
                    If int_tax_type = 1 OrElse int_tax_type = 2 Then
                        internal_exporterror &= setAdkField(pData, 6, 127, 1)
                        If int_tax_type = 1 Then 'INVOICE COO IS RECIPIENT OF A TAX REDUCTION
                            internal_exporterror &= setAdkField(pData, 6, 132, 1)
                            internal_exporterror &= setAdkField(pData, 6, 134, nodeContent(rs2("str_data"), "str_tax_reduction_description_or_property", Chr(0)))
                            internal_exporterror &= setAdkField(pData, 6, 133, nodeContent(rs2("str_data"), "str_tax_reduction_housing_cooperative_identity_number", Chr(0)))

                        End If

                    End If
                    ' Type 3 uses field 150 as its flag instead of 127, with the same two
                    ' identifier fields. Types other than 1, 2 and 3 set no tax-reduction fields.
                    If int_tax_type = 3 Then
                        internal_exporterror &= setAdkField(pData, 6, 150, 1)
                        internal_exporterror &= setAdkField(pData, 6, 133, nodeContent(rs2("str_data"), "str_tax_reduction_housing_cooperative_identity_number", Chr(0)))
                        internal_exporterror &= setAdkField(pData, 6, 134, nodeContent(rs2("str_data"), "str_tax_reduction_description_or_property", Chr(0)))
                    End If

                    ' The number of <row> tags fixes both the row array size and the loop count,
                    ' so it must match the row[n] entries in str_data. With 0 rows, the loop body
                    ' never runs.
                    Dim maximumrows As Object = occurrences(rs2("str_data"), "<row>")
                    If sync_debug Then Serilog.Log.Information("Creating rRowData")
                    ' Struct type 7 is the invoice row. Each pass gets the handle of row
                    ' rowcounter and reads the matching row[rowcounter] paths, starting at row[0].
                    Dim rRowData As Integer = AdkCreateDataRow(7, maximumrows)
                    internal_exporterror &= vbCrLf
                    Dim rowcounter As Object
                    Dim rData As Integer
                    If sync_debug Then Serilog.Log.Information("Running AdkGetDataRow")
                    For rowcounter = 0 To maximumrows - 1
                        rData = AdkGetDataRow(rRowData, rowcounter)
                        Dim typeOfRow As String = nodeContent(rs2("str_data"), "row[" & rowcounter & "]/str_type_of_row", Chr(0))
                        ' The row type is written only when the tag exists, and it also controls
                        ' the text-only check below.
                        If typeOfRow <> Chr(0) Then internal_exporterror &= setAdkField(rData, 7, 19, typeOfRow)
                        Dim article As Object = nodeContent(rs2("str_data"), "row[" & rowcounter & "]/str_imported_articleno", Chr(0))

                        ' The row text from str_name is written when the row has no article tag or
                        ' carries force_text. This runs for every row type, including T rows.
                        If article = Chr(0) Or nodeContent(rs2("str_data"), "row[" & rowcounter & "]/force_text", Chr(0)) <> Chr(0) Then internal_exporterror &= setAdkField(rData, 7, 14, nodeContent(rs2("str_data"), "row[" & rowcounter & "]/str_name", Chr(0)))

                        ' Rows of type T carry only text. Article, quantity, unit, price and
                        ' discount are skipped for them.
                        If typeOfRow <> "T" Then
                            ' The article is written even when it is Chr(0), because absence was
                            ' only tested for the text field above.
                            internal_exporterror &= setAdkField(rData, 7, 0, article)
                            ' The same quantity value goes into both field 2 and field 3.
                            internal_exporterror &= setAdkField(rData, 7, 2, nodeContent(rs2("str_data"), "row[" & rowcounter & "]/dec_quantity", Chr(0)))
                            internal_exporterror &= setAdkField(rData, 7, 3, nodeContent(rs2("str_data"), "row[" & rowcounter & "]/dec_quantity", Chr(0)))

                            ' The unit is written only when the row has no article (Chr(0) or
                            ' empty) or has force_text set; an ordinary article row gets no unit
                            ' from here.
                            If nodeContent(rs2("str_data"), "row[" & rowcounter & "]/str_unit", Chr(0)) <> "" And
                               (article = Chr(0) Or article = "" Or nodeContent(rs2("str_data"), "row[" & rowcounter & "]/force_text", Chr(0)) <> Chr(0)) Then
                                internal_exporterror &= setAdkField(rData, 7, 15, nodeContent(rs2("str_data"), "row[" & rowcounter & "]/str_unit", Chr(0)))
                            End If
                            ' The price is range-checked before it is written. For example,
                            ' 10000000 or -1000000 throws and aborts the whole entry, while
                            ' -999999 and 9999999 themselves pass.
                            If nodeContent(rs2("str_data"), "row[" & rowcounter & "]/dec_price", Chr(0)) <> Chr(0) Then
                                Dim price As Decimal = Decimal.Parse(nodeContent(rs2("str_data"), "row[" & rowcounter & "]/dec_price", Chr(0)))
                                If (price < -999999 Or price > 9999999) Then
                                    Throw New Exception("ADK: Price per unit can not be less than -999999 or more than 9999999")
                                End If
                            End If

                            internal_exporterror &= setAdkField(rData, 7, 5, nodeContent(rs2("str_data"), "row[" & rowcounter & "]/dec_price", Chr(0)))
                            internal_exporterror &= setAdkField(rData, 7, 7, nodeContent(rs2("str_data"), "row[" & rowcounter & "]/dec_discount", Chr(0)))
                        End If
                        internal_exporterror &= vbCrLf
                    Next
                    ' Adds a trailer line such as OOI_HEAD_NROWS=3 to the debug trace after the
                    ' per-row lines.
                    internal_exporterror &= "OOI_HEAD_NROWS=" & maximumrows & vbCrLf

                    ' The head gets the row count in field 104 and the filled row array in field
                    ' 103. Only then does the single AdkAdd save head and rows together.
                    adkerror = AdkSetDouble(pData, 104, maximumrows)
                    If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                    If sync_debug Then Serilog.Log.Information("Running SetData")
                    adkerror = AdkSetData(pData, 103, rRowData)
                    If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                    If sync_debug Then Serilog.Log.Information("Running AdkAdd")
                    adkerror = AdkAdd(pData)
                    If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                    ' Read after AdkAdd, so it is the number of the saved invoice. It names the
                    ' attachment subfolder and appears in every attachment warning.
                    Dim vismaInvoiceNumber As Integer = getDoubleAsInteger(pData, 0)
                    'Starts attachment upload here
                    If __global__externalSyncConfig.Parameter10 = "1" Then
                        ' Parameter9 is the base folder; each invoice gets its own subfolder under
                        ' it.
                        Dim attachmentsDir As String = __global__externalSyncConfig.Parameter9
                        Dim supplierInvoiceIncludedIdsCount As Object = occurrences(rs2("str_data"), "<int_supplierinvoice_included_id>")
                        Dim manualAttachmentIdsCount As Object = occurrences(rs2("str_data"), "<int_attachment>")
                        ' Supplier-invoice ids and manual attachment ids are counted separately
                        ' but reported together. For example, 2 supplier ids plus 1 manual id give
                        ' a total of 3.
                        Dim totalAttachmentsOccurrences As Object = supplierInvoiceIncludedIdsCount + manualAttachmentIdsCount

                        ' With no folder configured, the warning counts every attachment as
                        ' failed, for example 3 of 3. Unlike the warning further down, this one is
                        ' not added to the debug trace; it only goes to
                        ' preinvoice.str_exporterror.
                        If attachmentsDir = vbNullString Or attachmentsDir = "" Then
                            Serilog.Log.Error("Visma Attachments Folder (Parameter9) is not defined in external_sync_config")
                            If totalAttachmentsOccurrences > 0 Then
                                prepaymentWarning = $"Fakturan exporterades till Visma (nr {vismaInvoiceNumber}) men {totalAttachmentsOccurrences} av {totalAttachmentsOccurrences} bilagor kunde inte bifogas: bilagemapp (Parameter9) saknas i integrationsinställningarna"
                            End If
                        Else
                            ' Nothing is created when str_data lists no attachments, so no folder
                            ' is made.
                            If totalAttachmentsOccurrences = 0 Then
                                If sync_debug Then Serilog.Log.Information("No attachments to add.")
                            Else
                                Dim attachmentWarnings As New List(Of String)
                                Dim createdAttachmentsCount As Integer = 0
                                Try
                                    ' Both folders are created on demand. For invoice 1234, files
                                    ' go to Parameter9 combined with 1234.
                                    If Not IO.Directory.Exists(attachmentsDir) Then
                                        IO.Directory.CreateDirectory(attachmentsDir)
                                    End If

                                    Dim invoiceAttachmentsDir As String = IO.Path.Combine(attachmentsDir, vismaInvoiceNumber.ToString())
                                    If Not IO.Directory.Exists(invoiceAttachmentsDir) Then
                                        IO.Directory.CreateDirectory(invoiceAttachmentsDir)
                                    End If

                                    ' A separate connection opened from dsn serves both lookup
                                    ' loops, and Using closes it; conn3 is not involved here.
                                    Using connection As New SqlConnection(dsn)
                                        connection.Open()

                                        If sync_debug Then Serilog.Log.Information("Creating supplier attachments, count = " & supplierInvoiceIncludedIdsCount)

                                        ' Indexes start at 0, so
                                        ' int_supplierinvoice_included_id[0] is the first tag
                                        ' counted above.
                                        For supplierInvoiceIncludedIdIndex = 0 To supplierInvoiceIncludedIdsCount - 1
                                            Dim supplierInvoiceIncludedId As Integer = 0
                                            Dim supplierInvoiceAttachmentFileName As String = Nothing
                                            Try
                                                supplierInvoiceIncludedId = nodeContent(rs2("str_data"), "int_supplierinvoice_included_id[" & supplierInvoiceIncludedIdIndex & "]", Chr(0))


                                                ' The file name variable goes into the lookup
                                                ' together with the id, and the same variable is
                                                ' then used by createAttachment and by the error log
                                                ' below.
                                                Dim buffer As Byte() = getSupplierInvoiceAttachment(connection, supplierInvoiceIncludedId, supplierInvoiceAttachmentFileName)
                                                createAttachment(vismaInvoiceNumber, invoiceAttachmentsDir, supplierInvoiceAttachmentFileName, buffer, internal_exporterror)
                                                ' Counted only after createAttachment returns, so a
                                                ' file that fails partway counts as missing in the
                                                ' warning.
                                                createdAttachmentsCount += 1

                                            Catch attachmentEx As Exception When Not TypeOf attachmentEx Is ZalsaLio.Core.SharedKernel.Exceptions.CriticalApplicationException
                                                ' A CriticalApplicationException is not handled
                                                ' here. It ends both loops and is caught by the
                                                ' outer Catch below, which records its message as
                                                ' one warning. Any other error skips only this file.
                                                Serilog.Log.Error(attachmentEx, "Error while creating supplier invoice attachment {AttachmentId} ({FileName}) for Visma invoice {VismaDocumentNumber}", supplierInvoiceIncludedId, supplierInvoiceAttachmentFileName, vismaInvoiceNumber)
                                                attachmentWarnings.Add($"leverantörsfaktura {supplierInvoiceIncludedId} ({attachmentEx.Message})")
                                            End Try
                                        Next

                                        If sync_debug Then Serilog.Log.Information("Creating manual attachments, count = " & manualAttachmentIdsCount)
                                        ' Same pattern as the supplier loop, reading
                                        ' int_attachment[0] upward.
                                        For manualAttachmentIdIndex = 0 To manualAttachmentIdsCount - 1
                                            Dim manualAttachmentId As Integer = 0
                                            Dim manualAttachmentFileName As String = Nothing
                                            Try
                                                manualAttachmentId = nodeContent(rs2("str_data"), "int_attachment[" & manualAttachmentIdIndex & "]", Chr(0))
                                                ' On failure the warning names the attachment id and
                                                ' the exception message, and the loop moves on to
                                                ' the next id.
                                                Dim fileBuffer As Byte() = getManualAttachment(connection, manualAttachmentId, manualAttachmentFileName)
                                                createAttachment(vismaInvoiceNumber, invoiceAttachmentsDir, manualAttachmentFileName, fileBuffer, internal_exporterror)
                                                createdAttachmentsCount += 1
                                            Catch attachmentEx As Exception When Not TypeOf attachmentEx Is ZalsaLio.Core.SharedKernel.Exceptions.CriticalApplicationException
                                                Serilog.Log.Error(attachmentEx, "Error while creating manual attachment {AttachmentId} ({FileName}) for Visma invoice {VismaDocumentNumber}", manualAttachmentId, manualAttachmentFileName, vismaInvoiceNumber)
                                                attachmentWarnings.Add($"bilaga {manualAttachmentId} ({attachmentEx.Message})")
                                            End Try
                                        Next
                                    End Using
                                Catch attachmentsEx As Exception
                                    ' Errors outside the per-file handlers, such as folder
                                    ' creation or opening the connection, stop all remaining
                                    ' files. createdAttachmentsCount keeps whatever had been
                                    ' reached.
                                    Serilog.Log.Error(attachmentsEx, $"Error while creating attachments for Visma invoice {vismaInvoiceNumber}")
                                    attachmentWarnings.Add(attachmentsEx.Message)
                                End Try

                                ' The warning gives missing versus total. For example, 3
                                ' attachments with 1 created reports 2 av 3 followed by the joined
                                ' per-file reasons. It is logged, added to the debug trace, and
                                ' kept for the preinvoice write-back.
                                If createdAttachmentsCount < totalAttachmentsOccurrences Then
                                    prepaymentWarning = $"Fakturan exporterades till Visma (nr {vismaInvoiceNumber}) men {totalAttachmentsOccurrences - createdAttachmentsCount} av {totalAttachmentsOccurrences} bilagor kunde inte bifogas: {String.Join("; ", attachmentWarnings)}"
                                    Serilog.Log.Warning(prepaymentWarning)
                                    internal_exporterror &= vbCrLf & prepaymentWarning & vbCrLf
                                End If
                            End If
                        End If

                    Else
                        If sync_debug Then Serilog.Log.Information("Attachment support (Parameter10) is disabled.")
                    End If
                Case 3
                    If sync_debug Then Serilog.Log.Information("Entry type is SUPPLIERINVOICE")
                    ' Struct type 8 is the supplier invoice.
                    pData = AdkCreateData(8)

                    ' Parameter3 and Parameter4 equal to 1 turn on these two flags, which choose
                    ' among the three save paths below when status is not 3.
                    Dim SupplierInvoiceFullBalance As Boolean = __global__externalSyncConfig.Parameter3 = "1"
                    Dim SupplierInvoiceAgainstAccount As Boolean = __global__externalSyncConfig.Parameter4 = "1"
                    Dim vismanametitle As String
                    ' An update finds the stored invoice with sort order 14 and key field 0 given
                    ' as a number, so str_updateid must convert to a Double.
                    If rs2("int_task") = 1 Then
                        If sync_debug Then Serilog.Log.Information("Entry action is UPDATE")
                        adkerror = AdkSetSortOrder(pData, CType(14, ADK_SORT_ORDER))
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                        adkerror = AdkSetDouble(pData, 0, rs2("str_updateid"))
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                        If sync_debug Then Serilog.Log.Information("Running AdkFind")
                        adkerror = AdkFind(pData)
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                        Dim VismanamesString As String
                        ' Every field of the found record is logged before its rows are removed.
                        Dim pdatafields As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                        VismanamesString = String.Join(", ", pdatafields.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                        Serilog.Log.Information(String.Format("Pdata before removal rows:  {0}", VismanamesString))
                        ' Field 37 holds the row count. The existing rows are removed last first;
                        ' with 3 rows the calls are AdkDeleteRow(pData, 3), then 2, then 1. A
                        ' count of 0 deletes nothing.
                        Dim supplierinvoiceRowsCount As Integer = getDoubleAsInteger(pData, 37)
                        Dim removecounter As Integer = 0
                        For removecounter = supplierinvoiceRowsCount To 1 Step -1
                            adkerror = AdkDeleteRow(pData, removecounter)
                        Next
                    End If
                    Dim pdatafieldv As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                    vismanametitle = String.Join(", ", pdatafieldv.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                    Serilog.Log.Information(String.Format("Pdata before setting fields:  {0}", vismanametitle))

                    If sync_debug Then Serilog.Log.Information("Setting fields")

                    ' A credit number sets field 39 to 1 and field 38 to the number. Without it,
                    ' both fields are left as they are.
                    If nodeContent(rs2("str_data"), "str_credit_number", "") <> "" Then
                        internal_exporterror &= setAdkField(pData, 8, 39, 1)
                        internal_exporterror &= setAdkField(pData, 8, 38, nodeContent(rs2("str_data"), "str_credit_number", Chr(0)))
                    End If

                    ' Status 4 saves only field 20 set to 1, plus any credit fields from above,
                    ' and writes none of the other header fields or rows.
                    If nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(4) Then
                        internal_exporterror &= setAdkField(pData, 8, 20, 1)
                        Select Case rs2("int_task")
                            Case 0
                                adkerror = AdkAdd(pData)
                            Case 1
                                adkerror = AdkUpdate(pData)
                        End Select
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                    Else
                        ' Only an insert sets the invoice type in field 12.
                        If rs2("int_task") = 0 Then internal_exporterror &= setAdkField(pData, 8, 12, nodeContent(rs2("str_data"), "str_type_of_invoice", Chr(0)))
                        ' An update first saves the found invoice with field 41 set to 1, fields
                        ' 13 and 16 set to 0 and field 6 emptied. All four fields get their final
                        ' values in the writes below.
                        If rs2("int_task") = 1 Then
                            internal_exporterror &= setAdkField(pData, 8, 41, 1)
                            internal_exporterror &= setAdkField(pData, 8, 13, 0)
                            internal_exporterror &= setAdkField(pData, 8, 16, 0)
                            internal_exporterror &= setAdkField(pData, 8, 6, "")
                            adkerror = AdkUpdate(pData)
                            If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                            Dim supplierinvoiceRowsCount As Integer = getDoubleAsInteger(pData, 37)
                        End If
                        internal_exporterror &= setAdkField(pData, 8, 1, nodeContent(rs2("str_data"), "str_supplier_number", Chr(0)))
                        internal_exporterror &= setAdkField(pData, 8, 2, nodeContent(rs2("str_data"), "str_supplier_name", Chr(0)))
                        ' The customer number is written only when it is non-empty.
                        Dim customer_number As Object = nodeContent(rs2("str_data"), "str_customer_number", "")
                        If customer_number <> "" Then
                            internal_exporterror &= setAdkField(pData, 8, 7, customer_number)
                        End If
                        ' This overwrites the 1 that the update path put in field 41, using the
                        ' entry's own value.
                        internal_exporterror &= setAdkField(pData, 8, 41, nodeContent(rs2("str_data"), "int_ignore_check_invnr", Chr(0)))
                        internal_exporterror &= setAdkField(pData, 8, 6, nodeContent(rs2("str_data"), "str_invoice_number", Chr(0)))
                        internal_exporterror &= setAdkField(pData, 8, 4, nodeContent(rs2("str_data"), "str_organisation_number", Chr(0)))
                        internal_exporterror &= setAdkField(pData, 8, 8, nodeContent(rs2("str_data"), "str_invoice_date", Chr(0)))
                        internal_exporterror &= setAdkField(pData, 8, 9, nodeContent(rs2("str_data"), "str_due_date", Chr(0)))

                        ' The currency code goes into field 10 only when the company variant from
                        ' Parameter1 is not 4 and the entry has a currency code.
                        Dim companyCurrencyVersion As Object = getVismaVariant(__global__externalSyncConfig.Parameter1)
                        Dim currency_code As Object = nodeContent(rs2("str_data"), "str_currency_code", "")
                        If companyCurrencyVersion <> 4S AndAlso currency_code <> "" Then
                            internal_exporterror &= setAdkField(pData, 8, 10, nodeContent(rs2("str_data"), "str_currency_code", Chr(0)))
                        End If
                        ' The total and the VAT amount default to 0 when their tags return the
                        ' default.
                        internal_exporterror &= setAdkField(pData, 8, 13, nodeContent(rs2("str_data"), "dec_total", "0"))
                        internal_exporterror &= setAdkField(pData, 8, 16, nodeContent(rs2("str_data"), "dec_vat_amount", "0"))
                        internal_exporterror &= setAdkField(pData, 8, 20, 0)
                        internal_exporterror &= setAdkField(pData, 8, 42, nodeContent(rs2("str_data"), "document", Chr(0)))

                        Dim VismanamesString As String
                        Dim pdatafields As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                        VismanamesString = String.Join(", ", pdatafields.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                        Serilog.Log.Information(String.Format("Invoice so far:  {0}", VismanamesString))

                        ' Status 3 is the path that books rows and sets field 19 to 1. The other
                        ' paths below set field 19 to 0.
                        If nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(3) Then
                            Dim str_profitcentre As Object = nodeContent(rs2("str_data"), "str_profit_centre", "")
                            If str_profitcentre <> "" Then internal_exporterror &= setAdkField(pData, 8, 22, str_profitcentre)
                            Dim str_project As Object = nodeContent(rs2("str_data"), "str_project", "")
                            If str_project <> "" Then internal_exporterror &= setAdkField(pData, 8, 21, str_project)

                            Dim pdatafielda As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                            vismanametitle = String.Join(", ", pdatafielda.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                            Serilog.Log.Information(String.Format("Invoice so far, after defbokning:  {0}", vismanametitle))

                            ' On update the head is saved before the rows are rebuilt. On insert
                            ' nothing is saved until after the rows.
                            If rs2("int_task") = 1 Then
                                adkerror = AdkUpdate(pData)
                            End If
                            If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                            Dim supplierinvoiceRowsCount As Integer = getDoubleAsInteger(pData, 37)
                            Dim occurrencesFound As Object = occurrences(rs2("str_data"), "<row>")
                            If rs2("int_task") = 1 Then
                                ' When the found invoice's row count in field 37 differs from the
                                ' number of <row> tags, AdkResetStruct is called on pData before
                                ' the rows are rebuilt. With equal counts, pData is passed on as
                                ' it is.
                                If supplierinvoiceRowsCount <> occurrencesFound Then
                                    adkerror = AdkResetStruct(pData)
                                    If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                                    Dim prepaydictionaryd As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                                    Serilog.Log.Information(String.Format("Invoice defbokning before handled rows :  {0}", String.Join(", ", prepaydictionaryd.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())))
                                End If
                                If sync_debug Then Serilog.Log.Information("Setting fields")
                            End If

                            ' A row array of struct type 9 is sized from the <row> count and
                            ' handed to handleRowsOnSupplierInvoice along with the profit centre,
                            ' project and currency values.
                            Dim rowData As Integer = AdkCreateDataRow(9, occurrencesFound)

                            handleRowsOnSupplierInvoice(pData, occurrencesFound, internal_exporterror, str_profitcentre, str_project, companyCurrencyVersion, currency_code, rowData)

                            ' Field 19 is set to 1 only on this path, and the attester in field 18
                            ' is written after the rows.
                            internal_exporterror &= setAdkField(pData, 8, 19, 1)
                            internal_exporterror &= setAdkField(pData, 8, 18, nodeContent(rs2("str_data"), "str_attester", Chr(0)))
                            internal_exporterror &= vbCrLf

                            Dim prepaydictionary As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                            Serilog.Log.Information(String.Format("Invoice defbokning after handled rows :  {0}", String.Join(", ", prepaydictionary.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())))
                            Select Case rs2("int_task")
                                Case 0
                                    adkerror = AdkAdd(pData)
                                Case 1
                                    adkerror = AdkUpdate(pData)
                            End Select
                            If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                            Dim pdata3 As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                            Serilog.Log.Information(String.Format("invoice after update containing rows and certifiers: {0}", String.Join(", ", pdata3.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())))
                            ' The number the saved invoice carries is used as field 17 of each
                            ' accrual below.
                            Dim supplierInvoiceNo As Integer = getDoubleAsInteger(pData, 0)

                            Dim rowParsecounter As Integer = 0
                            ' Saved rows are paired with str_data rows by position: saved row n
                            ' reads row[n] tags. The accrual settings therefore depend on the ADK
                            ' keeping the order in which the rows were given.
                            Dim noofProcessedRows As Integer = getDoubleAsInteger(pData, 37)
                            For rowParsecounter = 0 To noofProcessedRows - 1

                                Dim processRowData As Integer
                                adkerror = AdkGetRowData(pData, rowParsecounter, processRowData)
                                If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                                Dim pdata2 As Dictionary(Of Integer, Object) = getAllAdkFieldValues(processRowData)
                                Dim VismarowString As String = String.Join(", ", pdata2.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                                Serilog.Log.Information(String.Format("invoicerow after update: rdata {0} row {1} content {2}", processRowData, rowParsecounter, VismarowString))
                                'INSERT SUPPLIERINVOICEACCRUAL BEGIN
                                If (nodeContent(rs2("str_data"), "row[" & rowParsecounter & "]/int_insertspcs", "") = "1") Then

                                    ' Only rows with int_insertspcs equal to 1 and a non-empty
                                    ' accrual start date get an accrual record.
                                    Dim time_accrual_start_date As Object = nodeContent(rs2("str_data"), "row[" & rowParsecounter & "]/time_accrual_start_date", "")
                                    Dim accrual_months As Object = nodeContent(rs2("str_data"), "row[" & rowParsecounter & "]/int_accrual_months", "")
                                    Dim accrual_counter_account As Object = nodeContent(rs2("str_data"), "row[" & rowParsecounter & "]/str_accrual_counter_account", "")
                                    ' Used only in the error text if adding the accrual fails.
                                    Dim internal_no As Object = toSQLstr(nodeContent(rs2("str_data"), "str_invoice_number", ""))

                                    If time_accrual_start_date <> "" Then

                                        ' Struct type 80 holds a single accrual. It is created and
                                        ' freed inside this row pass, once for each qualifying
                                        ' row.
                                        Dim pData_accrual As Integer = AdkCreateData(80)
                                        Dim accrualAdkError As AdkNetWrapper.Api.ADKERROR
                                        ' Field 31 of the saved row becomes field 21 of the
                                        ' accrual, tying the accrual to that row.
                                        Dim row_status As Object = getAdkValue(processRowData, 31, False, False)
                                        ' Commas are turned into dots before toSQLint, so a value
                                        ' written as 3,5 reaches it as 3.5.
                                        Dim int_rownumber As Integer = toSQLint(Replace(accrual_months, ",", "."))
                                        accrual_counter_account = toSQLstr(accrual_counter_account)
                                        internal_exporterror &= setAdkField(pData_accrual, 80, 2, accrual_counter_account)
                                        internal_exporterror &= setAdkField(pData_accrual, 80, 6, time_accrual_start_date)
                                        internal_exporterror &= setAdkField(pData_accrual, 80, 12, int_rownumber)
                                        ' The period type is fixed to value 6 of ADK_PERIOD_TYPE
                                        ' for every accrual, the same value used in the type 6
                                        ' branch.
                                        internal_exporterror &= setAdkField(pData_accrual, 80, 16, CType(6, ADK_PERIOD_TYPE))
                                        internal_exporterror &= setAdkField(pData_accrual, 80, 17, supplierInvoiceNo)
                                        internal_exporterror &= setAdkField(pData_accrual, 80, 21, row_status)
                                        ' The verification series comes from the invoice-level
                                        ' tag, not from the row.
                                        internal_exporterror &= setAdkField(pData_accrual, 80, 15, nodeContent(rs2("str_data"), "str_accrual_verification_series", ""))
                                        internal_exporterror &= vbCrLf
                                        Dim accrualFields As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData_accrual)
                                        Dim accrualFieldsString As String = String.Join(", ", accrualFields.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                                        Serilog.Log.Information(String.Format("Try inserting accrual row: {0} with fields: {1}", rowParsecounter, accrualFieldsString))
                                        accrualAdkError = AdkAdd(pData_accrual)
                                        If accrualAdkError.lRc Then
                                            handleAdkError(accrualAdkError, CType(0, ADK_ERROR_TEXT_TYPE), $"Error on adding row for periodic adjustment on supplierinvoice having rekyl invoice number {internal_no} and visma given number {supplierInvoiceNo}")
                                        End If

                                        'Clean it up
                                        AdkDeleteStruct(pData_accrual)
                                    End If
                                End If
                                'INSERT SUPPLIERINVOICEACCRUAL END

                            Next
                        ElseIf SupplierInvoiceFullBalance = False AndAlso SupplierInvoiceAgainstAccount = True Then
                            ' The account-booking path runs only for statuses 2, 5, 6 and 7. For
                            ' any other status nothing more is saved here, so an insert never
                            ' reaches AdkAdd.
                            If (nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(2) Or nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(6) Or nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(5) Or nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(7)) Then
                                Dim str_profitcentre As Object = nodeContent(rs2("str_data"), "str_profit_centre", "")
                                If str_profitcentre <> "" Then internal_exporterror &= setAdkField(pData, 8, 22, str_profitcentre)
                                Dim str_project As Object = nodeContent(rs2("str_data"), "str_project", "")
                                If str_project <> "" Then internal_exporterror &= setAdkField(pData, 8, 21, str_project)


                                Dim pdatafielda As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                                vismanametitle = String.Join(", ", pdatafielda.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                                Serilog.Log.Information(String.Format("Invoice so far, after add accounting not defbooked:  {0}", vismanametitle))

                                ' As on the status 3 path, an update saves the head before the
                                ' rows are rebuilt.
                                If rs2("int_task") = 1 Then
                                    adkerror = AdkUpdate(pData)
                                End If
                                If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                                Dim occurrencesFound As Object = occurrences(rs2("str_data"), "<row>")

                                Dim rowData As Integer = AdkCreateDataRow(9, occurrencesFound)
                                Dim dicRows As New Dictionary(Of String, Dictionary(Of String, String))
                                ' The same count comparison as on the status 3 path decides
                                ' whether pData is reset before the rows are handled.
                                Dim supplierinvoiceRowsCount As Integer = getDoubleAsInteger(pData, 37)

                                If rs2("int_task") = 1 Then
                                    If supplierinvoiceRowsCount <> occurrencesFound Then
                                        adkerror = AdkResetStruct(pData)
                                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                                    End If

                                End If
                                Dim pdataFieldsRows As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                                Dim namestring As String = String.Join(", ", pdataFieldsRows.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                                Serilog.Log.Information(String.Format("Invoice not defbooked before handeling rows :  {0}", namestring))

                                ' Same row handling as the status 3 path, but field 19 is set to 0
                                ' afterwards instead of 1.
                                handleRowsOnSupplierInvoice(pData, occurrencesFound, internal_exporterror, str_profitcentre, str_project, companyCurrencyVersion, currency_code, rowData)

                                internal_exporterror &= setAdkField(pData, 8, 19, 0)
                                internal_exporterror &= setAdkField(pData, 8, 18, nodeContent(rs2("str_data"), "str_attester", Chr(0)))

                                Select Case rs2("int_task")
                                    Case 0
                                        adkerror = AdkAdd(pData)
                                    Case 1
                                        adkerror = AdkUpdate(pData)
                                End Select
                                If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), $"Error on inserting / updating supplierinvoice with rekyl invoice number {nodeContent(rs2("str_data"), "str_invoice_number", Chr(0))}")

                            End If
                        Else
                            ' Reached when Parameter3 is 1, or when Parameter4 is not 1. Field 19
                            ' is set to 0 and no rows are written.
                            internal_exporterror &= setAdkField(pData, 8, 19, 0)

                            Dim pdatafielda As Dictionary(Of Integer, Object) = getAllAdkFieldValues(pData)
                            vismanametitle = String.Join(", ", pdatafielda.Select(Function(r) String.Format("{0} = {1}", r.Key, r.Value)).ToArray())
                            Serilog.Log.Information(String.Format("Invoice so far, invoice to update/insert:  {0}", vismanametitle))

                            ' With Parameter3 equal to 1 nothing is saved on this path. An update
                            ' then keeps only the header save made before the header fields were
                            ' rewritten.
                            If SupplierInvoiceFullBalance = False Then
                                Select Case rs2("int_task")
                                    Case 0
                                        adkerror = AdkAdd(pData)
                                    Case 1
                                        adkerror = AdkUpdate(pData)
                                End Select
                                If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), $"Error on inserting / updating supplierinvoice with rekyl invoice number {nodeContent(rs2("str_data"), "str_invoice_number", Chr(0))}")
                            End If
                        End If

                    End If


                Case 6
                    Serilog.Log.Information("Enter Accrual export")

                    ' The accrual entry refers to a supplier invoice through int_writebackid and
                    ' to one of its rows through int_rownumber.
                    Dim accrual_start_date As Object = nodeContent(rs2("str_data"), "time_accrual_start_date", Chr(0))
                    Dim accrual_months As Object = nodeContent(rs2("str_data"), "int_accrual_months", Chr(0))
                    Dim accrual_counter_account As Object = nodeContent(rs2("str_data"), "str_accrual_counter_account", Chr(0))
                    Dim internal_no As Object = toSQLint(nodeContent(rs2("str_data"), "int_rownumber", Chr(0)))
                    Dim rekyl_invoice_number As Object = nodeContent(rs2("str_data"), "str_invoice_number", Chr(0))
                    ' The series is fixed to A. AdkFind2 on struct type 78 with sort order 222
                    ' looks it up, and field 0 of the found record becomes field 15 of the new
                    ' accrual.
                    Dim accrual_verification_series As String = "A"
                    Dim accrual_pData As Integer = AdkCreateData(78)
                    AdkSetSortOrder(accrual_pData, CType(222, ADK_SORT_ORDER))
                    AdkSetStr(accrual_pData, 0, accrual_verification_series)
                    AdkFind2(accrual_pData, True)
                    Dim accrual_verification_no As String = ""
                    accrual_verification_no = getAdkValue(accrual_pData, 0, False, False)
                    AdkDeleteStruct(accrual_pData)
                    ' The document number is read from the local supplierinvoice row. If several
                    ' rows match, the loop keeps the last value, and with none invoicenumber stays
                    ' 0. The reader is closed in Finally before conn3 is used again.
                    Dim sqlstr As String = "select int_documentno from supplierinvoice where id = @writebackid"
                    Dim sqlsearch As New SqlClient.SqlCommand(sqlstr, conn3)
                    sqlsearch.Parameters.AddWithValue("@writebackid", rs2("int_writebackid"))
                    Dim sqlsearchreader As SqlClient.SqlDataReader = sqlsearch.ExecuteReader
                    Dim invoicenumber As Double = 0

                    Try
                        While sqlsearchreader.Read
                            invoicenumber = CDbl(sqlsearchreader("int_documentno"))
                        End While
                    Finally
                        sqlsearchreader.Close()
                    End Try
                    Dim rowSourceNumber As Object = Nothing
                    Dim pData_Supplierinvoice As Integer = AdkCreateData(8)
                    Try
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                        ' The saved supplier invoice is looked up with the same sort order 14 and
                        ' numeric key field 0 as the type 3 update path.
                        adkerror = AdkSetSortOrder(pData_Supplierinvoice, CType(14, ADK_SORT_ORDER))

                        'Get sourcerownumber from updated supplierinvoice
                        If adkerror.lRc = 0 Then
                            adkerror = AdkSetDouble(pData_Supplierinvoice, 0, invoicenumber)
                            If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                            'Find sourcerownumber from updated supplierinvoice
                            adkerror = AdkFind2(pData_Supplierinvoice, True)
                            If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                            Dim noOfRows As Integer = getDoubleAsInteger(pData_Supplierinvoice, 37)
                            Dim rData As Integer

                            ' Rows are walked with a zero-based n, and only the row whose position
                            ' equals int_rownumber supplies field 31. For example, int_rownumber 2
                            ' picks the third row. When no row matches, rowSourceNumber stays
                            ' Nothing.
                            For n = 0 To noOfRows - 1
                                adkerror = AdkGetRowData(pData_Supplierinvoice, n, rData)
                                If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
                                If n = internal_no Then
                                    Try
                                        rowSourceNumber = getAdkValue(rData, 31, True, False)
                                        Serilog.Log.Information(String.Format("Rownumber fetched {0}", rowSourceNumber))
                                    Catch ex As Exception
                                        ' A failure reading field 31 is only logged, and the loop
                                        ' goes on.
                                        Serilog.Log.Error(ex, String.Format("Error on fetching rownumber: {0}", ex.Message))
                                    End Try
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' Any failure while looking up the invoice is only logged, and the accrual
                        ' is still created below. The lookup struct is freed in Finally either
                        ' way.
                        Serilog.Log.Error(ex, String.Format("Error on fetching reference supplierinvoice for accrual {0}", ex.Message))
                    Finally
                        AdkDeleteStruct(pData_Supplierinvoice)
                    End Try
                    Try
                        ' A fresh struct of type 80 holds the accrual to add.
                        Dim accrual_pData_ins As Integer = AdkCreateData(80)

                        ' Field 17 gets the document number read from supplierinvoice, and
                        ' field 21 gets the source row number looked up above, or the
                        ' int_rownumber value when none was found.
                        rekyl_invoice_number = invoicenumber
                        If rowSourceNumber Is Nothing Then rowSourceNumber = internal_no
                        ' The start date, counter account and month count are written as they came
                        ' from str_data, with no comma conversion here.
                        internal_exporterror &= setAdkField(accrual_pData_ins, 80, 6, accrual_start_date)
                        internal_exporterror &= setAdkField(accrual_pData_ins, 80, 2, accrual_counter_account)
                        internal_exporterror &= setAdkField(accrual_pData_ins, 80, 12, accrual_months)
                        internal_exporterror &= setAdkField(accrual_pData_ins, 80, 16, CType(6, ADK_PERIOD_TYPE))
                        internal_exporterror &= setAdkField(accrual_pData_ins, 80, 17, rekyl_invoice_number)
                        internal_exporterror &= setAdkField(accrual_pData_ins, 80, 21, rowSourceNumber)
                        internal_exporterror &= setAdkField(accrual_pData_ins, 80, 15, accrual_verification_no)
                        adkerror = AdkAdd(accrual_pData_ins)
                        If adkerror.lRc Then
                            handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "Supplierinvoice Accrual - Error adding accrual")
                        End If
                    Catch ex As Exception
                        ' Any failure while building or adding the accrual is rethrown with the
                        ' debug trace in its message. The outer Catch then stores that text as
                        ' str_error.
                        Throw New Exception("Error on Accruel insert - externalSyncObjecttypeAccrual: " & internal_exporterror, ex)
                    End Try

                Case 4
                    If sync_debug Then Serilog.Log.Information("Entry type is SUPPLIER")
                    If sync_debug Then Serilog.Log.Information("Setting fields")
                    ' Struct type 12 is the supplier record.
                    pData = AdkCreateData(12)
                    ' Only inserts are handled. Any other int_task only logs an error line, and
                    ' the entry is still marked completed below.
                    If rs2("int_task") = 0 Then
                        If sync_debug Then Serilog.Log.Information("Task insert")

                        If sync_debug Then Serilog.Log.Information("Setting fields")
                        internal_exporterror &= setAdkField(pData, 12, 0, nodeContent(rs2("str_data"), "str_number", Chr(0)))
                        Dim str_organisation_number As Object = nodeContent(rs2("str_data"), "str_organisation_number", Chr(0))
                        ' Each value is read with Chr(0) as its default and written only when it
                        ' is not an empty string.
                        If str_organisation_number <> "" Then internal_exporterror &= setAdkField(pData, 12, 14, str_organisation_number)
                        Dim str_name As Object = nodeContent(rs2("str_data"), "str_name", Chr(0))
                        If str_name <> "" Then internal_exporterror &= setAdkField(pData, 12, 1, str_name)
                        Dim str_mailing_address As Object = nodeContent(rs2("str_data"), "str_mailing_address", Chr(0))
                        If str_mailing_address <> "" Then internal_exporterror &= setAdkField(pData, 12, 3, str_mailing_address)
                        Dim str_mailing_address2 As Object = nodeContent(rs2("str_data"), "str_mailing_address2", Chr(0))
                        If str_mailing_address2 <> "" Then internal_exporterror &= setAdkField(pData, 12, 4, str_mailing_address2)

                        Dim str_zipcode As Object = nodeContent(rs2("str_data"), "str_zipcode", Chr(0))
                        If str_zipcode <> "" Then internal_exporterror &= setAdkField(pData, 12, 6, str_zipcode)
                        Dim str_city As Object = nodeContent(rs2("str_data"), "str_city", Chr(0))
                        If str_city <> "" Then internal_exporterror &= setAdkField(pData, 12, 7, str_city)
                        Dim str_telephone As Object = nodeContent(rs2("str_data"), "str_telephone", Chr(0))
                        If str_telephone <> "" Then internal_exporterror &= setAdkField(pData, 12, 9, str_telephone)
                        Dim str_telephone2 As Object = nodeContent(rs2("str_data"), "str_telephone2", Chr(0))
                        If str_telephone2 <> "" Then internal_exporterror &= setAdkField(pData, 12, 10, str_telephone2)

                        Dim str_email As Object = nodeContent(rs2("str_data"), "str_email", Chr(0))
                        If str_email <> "" Then internal_exporterror &= setAdkField(pData, 12, 43, str_email)

                        Dim str_bgiro As Object = nodeContent(rs2("str_data"), "str_bgiro", Chr(0))
                        If str_bgiro <> "" Then internal_exporterror &= setAdkField(pData, 12, 17, str_bgiro)
                        Dim str_pgiro As Object = nodeContent(rs2("str_data"), "str_pgiro", Chr(0))
                        If str_pgiro <> "" Then internal_exporterror &= setAdkField(pData, 12, 18, str_pgiro)

                        Dim str_code_of_terms_of_payment As Object = nodeContent(rs2("str_data"), "str_code_of_terms_of_payment", Chr(0))
                        If str_code_of_terms_of_payment <> "" Then internal_exporterror &= setAdkField(pData, 12, 26, str_code_of_terms_of_payment)

                        Dim str_our_customer_number As Object = nodeContent(rs2("str_data"), "str_our_customer_number", Chr(0))
                        If str_our_customer_number <> "" Then internal_exporterror &= setAdkField(pData, 12, 19, str_our_customer_number)

                        adkerror = AdkAdd(pData)
                        If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")

                        ' Field 0 of the saved supplier goes back to external_sync as
                        ' int_writebackid. Unlike the customer branch, str_updateid is not
                        ' written.
                        Dim vismaid As String = getAdkValue(pData, 0, False, False)

                        query = New SqlCommand("update external_sync set int_writebackid = @writebackid where id = @id", conn3)
                        query.Parameters.AddWithValue("@writebackid", vismaid)
                        query.Parameters.AddWithValue("@id", rs2("id"))
                        query.ExecuteNonQuery()
                    Else
                        Serilog.Log.Information("ERROR: Insert is currently the only task supported")
                    End If

            End Select

            ' The number write-back applies only to entries linked to a local preinvoice (type 2)
            ' or supplierinvoice (type 3) through int_writebackid. Other types skip it.
            If Not IsDBNull(rs2("int_writebackid")) Then
                Select Case rs2("int_objecttype")
                    Case 2
                        ' Field 0 of pData is read again, so this is the same invoice number the
                        ' attachment code used.
                        Dim vismanumber As Integer = getDoubleAsInteger(pData, 0)
                        If prepaymentWarning = "" Then
                            Serilog.Log.Information("Setting invoice number " & vismanumber & ", empty error on preinvoice with id " & rs2("int_writebackid"))
                        Else
                            Serilog.Log.Information("Setting invoice number " & vismanumber & ", attachment warning as error on preinvoice with id " & rs2("int_writebackid"))
                        End If
                        ' The integer invoice number is joined into the SQL text. str_exporterror
                        ' gets the first 255 characters of prepaymentWarning, which is an empty
                        ' string when every attachment was copied.
                        query = New SqlCommand("update preinvoice set int_documentno = " & vismanumber & ", str_exporterror = @exporterror where id = @id", conn3)
                        query.Parameters.AddWithValue("@exporterror", Left(prepaymentWarning, 255))
                        query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                        query.ExecuteNonQuery()

                    Case 3
                        Dim vismanumber As Integer = getDoubleAsInteger(pData, 0)
                        Serilog.Log.Information("Setting document number " & vismanumber & ", " & "empty error" & " on supplierinvoice with id " & rs2("int_writebackid"))
                        Dim queryString As String = ""

                        ' The local status is set to 3 only when the exported status was 3. Both
                        ' forms of the query clear str_exporterror.
                        If (nodeContent(rs2("str_data"), "int_status", Chr(0)) = CStr(3)) Then
                            queryString = "update supplierinvoice set int_status = " & 3 & ", int_documentno = " & vismanumber & ", " &
                                        "str_exporterror = '' where id = @id"
                        Else
                            queryString = "update supplierinvoice set int_documentno = " & vismanumber & ", str_exporterror = '' where id = @id"
                        End If

                        query = New SqlCommand(queryString, conn3)
                        query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                        query.ExecuteNonQuery()

                        ' write outstanding, sum only
                        If nodeContent(rs2("str_data"), "int_status", Chr(0)) <> CStr(4) AndAlso vismanumber > 0 Then
                            ' For statuses other than 4, and only when the document number is
                            ' positive, the local sum is stored, and its returned text is added to
                            ' the debug trace.
                            internal_exporterror &= StoreSupplierinvoiceLocalSum(vismanumber, rs2("int_writebackid"), nodeContent(rs2("str_data"), "str_currency_code", ""))
                        End If


                End Select

            End If
            ' Type 6 works only on its own local structs and never assigns pData, so the shared
            ' handle is freed only for the other types.
            If rs2("int_objecttype") <> 6 Then
                adkerror = AdkDeleteStruct(pData)
                If adkerror.lRc Then handleAdkError(adkerror, CType(0, ADK_ERROR_TEXT_TYPE), "")
            End If
            Serilog.Log.Information("Completed processing external_sync.id: " & id)

            ' Sets the completion time and the debug trace on the entry. This runs only when
            ' nothing above threw.
            Dim update_status As String = "update external_sync set time_completed = getdate(), str_debugdata = @debugdata where id = @id"
            query = New SqlCommand(update_status, conn3)
            query.Parameters.AddWithValue("@debugdata", internal_exporterror)
            query.Parameters.AddWithValue("@id", id)
            query.ExecuteNonQuery()

            If sync_debug Then Serilog.Log.Information("Completed processEntry")

        Catch ex As Exception
            ' Every exception raised in the branches, the write-back or the completion update ends
            ' here, and the entry gets an error instead of a completion time.
            Serilog.Log.Error(ex, "Aborted processing external_sync.id: " & id)
            Serilog.Log.Information(ex.ToString)
            Try
                Dim update_status As String = "update external_sync set str_error = @error, str_debugdata = @debugdata where id = @id"
                query = New SqlCommand(update_status, conn3)
                ' Err.Description holds the message of the exception caught here, so str_error and
                ' the document error fields carry the same text. The debug trace collected so far
                ' is saved along with it.
                query.Parameters.AddWithValue("@error", Err.Description)
                query.Parameters.AddWithValue("@debugdata", internal_exporterror)
                query.Parameters.AddWithValue("@id", id)
                query.ExecuteNonQuery()
                ' A failed invoice export puts the first 255 characters of the error on the linked
                ' preinvoice.
                If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 2 Then
                    Serilog.Log.Information("Setting exporterror on preinvoice with id " & rs2("int_writebackid"))
                    query = New SqlCommand("update preinvoice set str_exporterror = @exporterror where id = @id", conn3)
                    query.Parameters.AddWithValue("@exporterror", Left(Err.Description, 255))
                    query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                    query.ExecuteNonQuery()
                End If
                If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 3 Then
                    Serilog.Log.Information("Setting exporterror and status on supplierinvoice with id " & rs2("int_writebackid"))
                    ' The status is rolled back by rule. Status 2 with no document number goes
                    ' back to 1, and status 3 becomes 6. Any other status, including 2 with a
                    ' document number, stays as it is.
                    query = New SqlCommand("update supplierinvoice set str_exporterror = @exporterror, int_status = " &
                                           "(case when int_status = " & 2 & " and isnull(int_documentno, 0) = 0 then " & 1 & " when int_status = " & 3 & " then " & 6 & " else int_status end) where id = @id", conn3)
                    query.Parameters.AddWithValue("@exporterror", Left(Err.Description, 255))
                    query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                    query.ExecuteNonQuery()
                End If
            Catch ex3 As Exception
                ' An error while recording the failure is only logged, so the entry may keep
                ' neither a completion time nor an error.
                Serilog.Log.Error(ex3, ex3.ToString)

            End Try

        End Try
        ' Set after both success and a handled failure, so syncStatus alone does not tell the two
        ' apart; the outcome is recorded only in external_sync.
        syncStatus = True
    End Sub


End Module
