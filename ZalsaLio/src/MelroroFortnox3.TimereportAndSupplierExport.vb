' Exports the current external_sync record, held in the shared reader rs2 whose str_data column
' carries the entity's fields as XML, to Fortnox. Time reports become balanced vouchers, suppliers
' become supplier records, and accrual data is parsed into element collections. Each export first
' sets the connection credentials from the shared global config, then builds the entity and sends
' it through an API connector. Failures are passed to HandleSynkException and rethrown. Time
' report and supplier exports then write the resulting number back to the same external_sync row
' over the shared connection conn3.
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Models.Entry
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports Serilog

Partial Module MelroroFortnox3
    ''' <summary>
    ''' Returns the accumulated debug text, and the last created voucher number through
    ''' writebackvalue. writebackvalue stays 0 when no voucher is created, and that 0 is still
    ''' written back to external_sync.
    ''' </summary>
    Private Function ExportTimereport(externalSyncConfig As ExternalSyncConfig, str_debugdata As String, ByRef writebackvalue As Integer) As String

        writebackvalue = 0

        Call SetConnectionCredentials(__global__externalSyncConfig)

        Dim voucherConnector As New VoucherConnector
        voucherConnector.RequestXml = True
        voucherConnector.ResponseXml = True

        If sync_debug Then Log.Information("Entry type is TIMEREPORT")

        Dim postsDictionary As New Dictionary(Of Integer, String)
        ' Posts are made only when the status or the project changed. Key -1 reverses an earlier
        ' posting and key 1 makes a new one. For status 1→1 with project A→B, this gives -1 on A
        ' and 1 on B. For 0→1 it gives only 1 on the current project, and for 1→0 only -1 on the
        ' previous one. With no change the dictionary stays empty, no voucher is sent, and only
        ' the write-back runs.
        If toSQLint(nodeContent(rs2("str_data"), "int_status_previous", "")) <> toSQLint(nodeContent(rs2("str_data"), "int_status", "")) _
           Or nodeContent(rs2("str_data"), "str_project_previous", "") <> nodeContent(rs2("str_data"), "str_project", "") Then

            ' Status moved away from 1, so the earlier posting is reversed against the previous
            ' project, which carried it.
            If toSQLint(nodeContent(rs2("str_data"), "int_status_previous", "")) = 1 _
                And toSQLint(nodeContent(rs2("str_data"), "int_status", "")) <> 1 Then

                postsDictionary(-1) = nodeContent(rs2("str_data"), "str_project_previous", "")

            ElseIf toSQLint(nodeContent(rs2("str_data"), "int_status_previous", "")) = 1 _
                And toSQLint(nodeContent(rs2("str_data"), "int_status", "")) = 1 Then

                postsDictionary(-1) = nodeContent(rs2("str_data"), "str_project_previous", "")

            End If

            If toSQLint(nodeContent(rs2("str_data"), "int_status", "")) = 1 Then

                postsDictionary(1) = nodeContent(rs2("str_data"), "str_project", "")

            End If

        End If

        ' Each post builds and sends its own voucher. When both posts create one, writebackvalue
        ' ends up holding whichever voucher was created last.
        For Each p As KeyValuePair(Of Integer, String) In postsDictionary

            Dim logs As New List(Of String)

            Dim postNumber = p.Key
            logs.Add(IIf(postNumber = 1, "PLUS POST", "MINUS POST"))


            Dim projectNumber = p.Value

            Dim voucher As New Voucher()

            voucher.Description = "Tidrapport " & nodeContent(rs2("str_data"), "id", "") & ", " & nodeContent(rs2("str_data"), "str_salesman", "")
            logs.Add("Description: " & voucher.Description)

            voucher.TransactionDate = nodeContent(rs2("str_data"), "time_date", "")
            logs.Add("TransactionDate: " & voucher.TransactionDate)
            voucher.VoucherSeries = __global__externalSyncConfig.Parameter11
            logs.Add("VoucherSeries: " & voucher.VoucherSeries)
            Dim voucherRows As New List(Of VoucherRow)

            ' toSQLint values are concatenated into the SQL text. With no matching rule, rs.Read
            ' is false and the voucher gets no rows.
            Dim rs As SqlDataReader
            ' Rule lookup: a null column in timereportvoucher_condition matches any value. The
            ' order by puts null columns last, so TOP 1 prefers a rule that matches a column over
            ' one with a null there.
            rs = New SqlCommand("select top 1 str_profitcentre_debit, str_profitcentre_credit " & vbCrLf & _
                                    "from timereportvoucher_condition with(nolock) " & vbCrLf & _
                                    "where (" & vbCrLf & _
                                    "int_workorder_office = " & toSQLint(nodeContent(rs2("str_data"), "int_office", "")) & " " & vbCrLf & _
                                    "or int_workorder_office is null " & vbCrLf & _
                                    ") and (" & vbCrLf & _
                                    "int_workorder_project1 = " & toSQLint(nodeContent(rs2("str_data"), "int_project1", "")) & " " & vbCrLf & _
                                    "or int_workorder_project1 is null " & vbCrLf & _
                                    ") and (" & vbCrLf & _
                                    "int_workorder_ordertype = " & toSQLint(nodeContent(rs2("str_data"), "int_ordertype", "")) & " " & vbCrLf & _
                                    "or int_workorder_ordertype is null " & vbCrLf & _
                                    ") and (" & vbCrLf & _
                                    "int_salesman_office = " & toSQLint(nodeContent(rs2("str_data"), "int_salesman_office", "")) & " " & vbCrLf & _
                                    "or int_salesman_office is null " & vbCrLf & _
                                    ") and (" & vbCrLf & _
                                    "int_salesman_category = " & toSQLint(nodeContent(rs2("str_data"), "int_salesman_category", "")) & " " & vbCrLf & _
                                    "or int_salesman_category is null " & vbCrLf & _
                                    ") " & vbCrLf & _
                                    "order by case when int_workorder_office is null then 1 else 0 end, case when int_workorder_project1 is null then 1 else 0 end, case when int_workorder_ordertype is null then 1 else 0 end, case when int_salesman_office is null then 1 else 0 end, case when int_salesman_category is null then 1 else 0 end", conn3).ExecuteReader

            If rs.Read Then
                ' Only rows that have both an account and a counteraccount and a nonzero quantity
                ' × cost produce voucher lines. Each qualifying row yields exactly one debit-side
                ' line and one credit-side line.
                For i = 0 To occurrences(rs2("str_data"), "<row>") - 1
                    If _
                        nodeContent(rs2("str_data"), "row[" & i & "]/str_voucher_account", "") <> "" _
                        And nodeContent(rs2("str_data"), "row[" & i & "]/str_voucher_counteraccount", "") <> "" _
                    Then

                        ' The period is swapped for a comma before parsing, so the value is parsed
                        ' as a comma-decimal number under the current culture. For example, "12.5"
                        ' becomes "12,5".
                        Dim cost As Double = Double.Parse(Replace(nodeContent(rs2("str_data"), "row[" & i & "]/dec_pricebuy", ""), ".", ","))
                        Dim quantity As Double = Double.Parse(Replace(nodeContent(rs2("str_data"), "row[" & i & "]/dec_quantity", ""), ".", ","))
                        If quantity * cost <> 0 Then
                            For Each postType As String In {"debit", "credit"}
                                logs.Add("ROW START")

                                Dim voucherRow As New VoucherRow()

                                voucherRow.Account = nodeContent(rs2("str_data"), "row[" & i & "]/" & IIf(postType = "debit", "str_voucher_account", "str_voucher_counteraccount"), "")
                                logs.Add("Account: " & voucherRow.Account)

                                voucherRow.TransactionInformation = nodeContent(rs2("str_data"), "row[" & i & "]/str_name", "")
                                logs.Add("TransactionInformation: " & voucherRow.TransactionInformation)

                                ' The sign comes from the post direction times the side. For a
                                ' plus post with quantity 2 and cost 100, the account line gets
                                ' Debit 200 and the counteraccount line gets Credit 200. A minus
                                ' post mirrors this, with Credit 200 on the account and Debit 200
                                ' on the counteraccount, so every pair balances to zero.
                                Dim debitCredit = postNumber * IIf(postType = "debit", 1, -1) * quantity * cost
                                If debitCredit > 0 Then
                                    ' The absolute amount is turned into text with any comma
                                    ' replaced by a period, reversing the parse-side swap.
                                    voucherRow.Debit = Replace(Math.Abs(debitCredit), ",", ".")
                                    voucherRow.Credit = 0
                                Else
                                    voucherRow.Debit = 0
                                    voucherRow.Credit = Replace(Math.Abs(debitCredit), ",", ".")
                                End If

                                logs.Add("Debit: " & voucherRow.Debit)
                                logs.Add("Credit: " & voucherRow.Credit)

                                ' Only the account-side line carries the project, either the
                                ' current or the previous one depending on the post. Both lines
                                ' take their cost centre from the matched rule.
                                If postType = "debit" Then
                                    voucherRow.CostCenter = rs.Item("str_profitcentre_debit")
                                    logs.Add("CostCenter: " & voucherRow.CostCenter)
                                    voucherRow.Project = projectNumber
                                    logs.Add("Project: " & voucherRow.Project)
                                Else
                                    voucherRow.CostCenter = rs.Item("str_profitcentre_credit")
                                    logs.Add("CostCenter: " & voucherRow.CostCenter)
                                End If

                                voucherRows.Add(voucherRow)

                                logs.Add("ROW END")
                            Next
                        End If
                    End If
                Next
            End If

            ' The reader is closed on each pass because conn3 is reused for the next post's rule
            ' lookup and for the final update.
            rs.Close()

            ' str_debugdata is passed by value. The logs collected here reach the caller only
            ' through the function's return value.
            str_debugdata &= Join(logs.ToArray, vbCrLf)

            If voucherRows.Count > 0 Then

                voucher.VoucherRows = voucherRows

                Dim voucherCreated As Voucher
                Try
                    voucherCreated = voucherConnector.Create(voucher)

                Catch ex As Exception

                    ' Any exception from Create is recorded through HandleSynkException and
                    ' rethrown with the same message. This ends the export before the write-back
                    ' update.
                    Dim str_errmsg As String = String.Format("ERROR on Fortnox 3 externalSyncObjecttypeTimereport with error: {0}, {1} {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                    HandleSynkException(externalSyncConfig, str_errmsg)
                    Throw New Exception(str_errmsg)

                End Try

                ' The connector can also report an error without throwing. That case is handled
                ' the same way, with the collected debug text added to the message.
                If voucherConnector.HasError Then
                    Dim str_errmsg As String = String.Format("ERROR FN3 voucher export {0} : {1} : {2}", voucherConnector.Error.[Code].ToString(), voucherConnector.Error.Message.ToString(), str_debugdata)
                    HandleSynkException(externalSyncConfig, str_errmsg)
                    Throw New Exception(str_errmsg)
                Else
                    writebackvalue = voucherCreated.VoucherNumber
                End If

            Else
                str_debugdata &= vbCrLf & "NO LINES WITH COST OR NO MATCHING RULES, SKIPPING"
            End If

        Next

        ' The update runs after the loop whatever was created, so external_sync.str_updateid
        ' receives the last voucher number or 0.
        query = New SqlCommand("update external_sync " & _
                                "set str_updateid = " & writebackvalue & " " & _
                                "where id = " & rs2("id"), conn3)
        query.ExecuteNonQuery()

        Return str_debugdata

    End Function

    ''' <summary>
    ''' Creates a supplier in Fortnox from the current record and returns the supplier number, which
    ''' is also written to external_sync.int_writebackid.
    ''' </summary>
    Private Function ExportSupplier(externalSyncConfig As ExternalSyncConfig, str_debugdata As String) As Integer

        Dim writebackvalue As Integer

        Call SetConnectionCredentials(__global__externalSyncConfig)

        Dim supplierConnector As New SupplierConnector()
        supplierConnector.RequestXml = True
        supplierConnector.ResponseXml = True

        '' spara den nya supplier
        Dim supplierNumber As String = nodeContent(rs2("str_data"), "str_number", "")

        Dim supplier As New Supplier()
        supplier.SupplierNumber = supplierNumber
        supplier.Name = nodeContent(rs2("str_data"), "str_name", "")
        supplier.BG = nodeContent(rs2("str_data"), "str_bgiro", "")
        supplier.PG = nodeContent(rs2("str_data"), "str_pgiro", "")
        supplier.Phone1 = nodeContent(rs2("str_data"), "str_telephone", "")
        supplier.Phone2 = nodeContent(rs2("str_data"), "str_telephone2", "")
        ' str_number supplies both the supplier number and the organisation number.
        supplier.OrganisationNumber = nodeContent(rs2("str_data"), "str_number", "")
        supplier.VisitingAddress = nodeContent(rs2("str_data"), "str_mailing_address", "")
        supplier.ZipCode = nodeContent(rs2("str_data"), "str_zipcode", "")
        supplier.City = nodeContent(rs2("str_data"), "str_city", "")
        supplier.WWW = nodeContent(rs2("str_data"), "str_www", "")
        supplier.Email = nodeContent(rs2("str_data"), "str_email", "")

        Dim supplierCreated As Supplier
        Try

            supplierCreated = supplierConnector.Create(supplier)

        Catch ex As Exception

            ' The message in this branch is taken from the connector's Error object, not from the
            ' caught exception.
            Dim str_errmsg As String = "ERROR/WARNING with code " & supplierConnector.[Error].[Code] & " (type response) Fortnox 3 export externalSyncObjecttypeSupplier: " & supplierConnector.[Error].Message

            HandleSynkException(externalSyncConfig, str_errmsg)
            Throw New Exception(str_errmsg)

        End Try

        '' om inget fel
        If supplierConnector.HasError Then
            Dim str_errmsg As String = String.Format("ERROR FN3 supplier insert/update {0} : {1} : {2}", supplierConnector.[Error].[Code].ToString(), supplierConnector.[Error].Message.ToString(), str_debugdata)
            Call HandleSynkException(externalSyncConfig, str_errmsg)
            Throw New Exception(str_errmsg)
        Else
            ' The trimmed SupplierNumber string is implicitly converted to Integer, so it must be
            ' numeric. The number returned by Fortnox, not the one that was sent, is what gets
            ' written back.
            writebackvalue = supplierCreated.SupplierNumber.Trim()
        End If

        query = New SqlCommand("update external_sync " & _
                                "set int_writebackid = " & writebackvalue & " " & _
                                "where id = " & rs2("id"), conn3)
        query.ExecuteNonQuery()

        Return writebackvalue

    End Function

    ''' <summary>
    ''' Reads the accrual fields from the current record into element collections; nothing is sent
    ''' to Fortnox here.
    ''' </summary>
    Private Sub ExportAccrual()

        Log.Information("Enter Accrual export")

        Call SetConnectionCredentials(__global__externalSyncConfig)

        Dim syncdata As Object = rs2("str_data")
        ' str_data is wrapped in a single syncdata root so that several top-level elements can be
        ' parsed as one XML document.
        Dim syncDoc As XDocument = XDocument.Parse(String.Format("<syncdata>{0}</syncdata>", syncdata))

        ' Descendants collects matching elements at any depth, in document order. This means the
        ' nth element of each collection comes from the same position in the data only if every
        ' row carries all five fields.
        Dim timeAcrualStartDates As IEnumerable(Of XElement) = syncDoc.Descendants(XName.[Get]("time_acrual_start_date", ""))
        Dim intAcrualMonthss As IEnumerable(Of XElement) = syncDoc.Descendants(XName.[Get]("int_accrual_months", ""))
        Dim strAcrualCounterAccounts As IEnumerable(Of XElement) = syncDoc.Descendants(XName.[Get]("str_accrual_counter_account", ""))
        Dim intRownumbers As IEnumerable(Of XElement) = syncDoc.Descendants(XName.[Get]("int_rownumber", ""))
        Dim strInvoiceNumbers As IEnumerable(Of XElement) = syncDoc.Descendants(XName.[Get]("str_invoice_number", ""))

    End Sub

End Module
