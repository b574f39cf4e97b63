' Turns a vehicle time report, stored as XML in the shared rs2 record, into Fortnox vouchers when
' its status or project has changed. It reverses the earlier post under the previous project and
' posts anew under the current one. Each voucher gets a debit and credit row pair for every priced
' vehicle row and is passed to ExportVehicleVoucher. Afterwards the write-back value is stored on
' the external_sync record through conn3.
Imports Serilog

Partial Module MelroroFortnox3

    Private Function CreateVehicleVoucher(externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig, str_debugdata As String, ByRef writebackvalue As Integer) As String
        ' Reset so that a report yielding no voucher writes 0 to str_updateid.
        writebackvalue = 0
        If MelroroCommon.sync_debug Then Log.Information("Entry type is TIMEREPORT_Vehicle")
        ' Key -1 marks a reversing post and key 1 a new post, each mapped to its project. If
        ' neither status nor project changed, this stays empty and nothing is exported.
        Dim debitCredit As New Dictionary(Of Integer, String)
        If toSQLint(nodeContent(rs2("str_data"), "int_status_previous", "")) <> toSQLint(nodeContent(rs2("str_data"), "int_status", "")) Or nodeContent(rs2("str_data"), "str_project_previous", "") <> nodeContent(rs2("str_data"), "str_project", "") Then
            ' If the old status was 1, the earlier post is reversed. It goes under the previous
            ' project, which carried the original post, whether the status left 1 or only the
            ' project changed.
            If toSQLint(nodeContent(rs2("str_data"), "int_status_previous", "")) = 1 And toSQLint(nodeContent(rs2("str_data"), "int_status", "")) <> 1 Then
                debitCredit(-1) = nodeContent(rs2("str_data"), "str_project_previous", "")
            ElseIf toSQLint(nodeContent(rs2("str_data"), "int_status_previous", "")) = 1 And toSQLint(nodeContent(rs2("str_data"), "int_status", "")) = 1 Then
                debitCredit(-1) = nodeContent(rs2("str_data"), "str_project_previous", "")
            End If
            ' With both a reversal and status 1, a project change yields two vouchers, one per
            ' project.
            If toSQLint(nodeContent(rs2("str_data"), "int_status", "")) = 1 Then debitCredit(1) = nodeContent(rs2("str_data"), "str_project", "")
        End If

        Dim debugText As New List(Of String)
        For Each dc In debitCredit
            Dim type = dc.Key
            debugText.Add(IIf(type = 1, "PLUS POST", "MINUS POST"))
            Dim projectKey = dc.Value

            Dim voucher = New ExternalSync.Fortnox.APILibrary.Entities.Voucher
            voucher.Description = "TimeReport_Vehicle " & nodeContent(rs2("str_data"), "id", "") & ", " & projectKey & ", " & nodeContent(rs2("str_data"), "str_salesman", "")
            debugText.Add("Description: " & voucher.Description)
            voucher.TransactionDate = nodeContent(rs2("str_data"), "time_date", "")
            debugText.Add("TransactionDate: " & voucher.TransactionDate)
            ' The series is read from __global__externalSyncConfig, not from the
            ' externalSyncConfig argument.
            voucher.VoucherSeries = __global__externalSyncConfig.Parameter11
            debugText.Add("VoucherSeries: " & voucher.VoucherSeries)

            Dim rows As New List(Of ExternalSync.Fortnox.APILibrary.Entities.VoucherRow)
            For i As Object = 0 To occurrences(rs2("str_data"), "<row>") - 1
                ' Rows without a vehicle, or missing either account, produce nothing.
                If toSQLint(nodeContent(rs2("str_data"), "row[" & i & "]/int_vehicle", "")) <> 0 Then
                    If nodeContent(rs2("str_data"), "row[" & i & "]/str_voucher_account", "") <> "" And nodeContent(rs2("str_data"), "row[" & i & "]/str_voucher_counteraccount", "") <> "" Then
                        ' Dots become commas before parsing, so this relies on a culture that uses
                        ' a comma as the decimal separator. An empty or non-numeric value throws.
                        Dim price As Double = Double.Parse(Replace(nodeContent(rs2("str_data"), "row[" & i & "]/dec_price", ""), ".", ","))
                        Dim qty As Double = Double.Parse(Replace(nodeContent(rs2("str_data"), "row[" & i & "]/dec_quantity", ""), ".", ","))

                        If qty * price <> 0 Then
                            ' Each vehicle row gives a balanced pair. The debit pass uses
                            ' str_voucher_account and the credit pass uses
                            ' str_voucher_counteraccount.
                            For Each item In {"debit", "credit"}
                                debugText.Add("ROW START")
                                Dim row As New ExternalSync.Fortnox.APILibrary.Entities.VoucherRow
                                row.Account = nodeContent(rs2("str_data"), "row[" & i & "]/" & IIf(item = "debit", "str_voucher_account", "str_voucher_counteraccount"), "")
                                debugText.Add("Account: " & row.Account)
                                row.TransactionInformation = nodeContent(rs2("str_data"), "row[" & i & "]/str_name", "") & ", " & nodeContent(rs2("str_data"), "id", "") & ", " & projectKey & ", " & nodeContent(rs2("str_data"), "str_salesman", "") & ", " & nodeContent(rs2("str_data"), "row[" & i & "]/str_licenseplate_vehicle", "")
                                debugText.Add("TransactionInformation: " & row.TransactionInformation)
                                ' The sign picks the side. For qty 2 and price 50 on a new post,
                                ' the debit pass gives 100 to Debit on the account, and the credit
                                ' pass gives -100, so Credit is 100 on the counteraccount. A
                                ' reversal (type -1) swaps both sides.
                                Dim OutputValue As Object = type * IIf(item = "debit", 1, -1) * qty * price
                                If OutputValue > 0 Then
                                    ' The amount is turned back into text with a dot as the
                                    ' decimal mark.
                                    row.Debit = Replace(Math.Abs(OutputValue), ",", ".")
                                    row.Credit = 0
                                Else
                                    row.Debit = 0
                                    row.Credit = Replace(Math.Abs(OutputValue), ",", ".")
                                End If

                                debugText.Add("Debit: " & row.Debit)
                                debugText.Add("Credit: " & row.Credit)
                                ' Only the counteraccount row carries the vehicle's own project.
                                If item = "credit" Then
                                    row.Project = nodeContent(rs2("str_data"), "row[" & i & "]/str_project_vehicle", "")
                                    debugText.Add("Project: " & row.Project)
                                End If

                                rows.Add(row)
                                debugText.Add("ROW END")
                            Next
                        End If
                    End If
                End If
            Next

            ' This voucher's debug lines are appended, then cleared so the next voucher starts
            ' empty.
            str_debugdata = str_debugdata & Join(debugText.ToArray, vbNewLine)
            debugText.Clear()
            ' ExportVehicleVoucher receives writebackvalue and returns the extended debug text,
            ' which replaces the running copy.
            str_debugdata = ExportVehicleVoucher(rows, voucher, externalSyncConfig, writebackvalue, str_debugdata)
        Next

        'This will run last
        query = New SqlClient.SqlCommand("update external_sync set str_updateid = @updateid where id = @id", conn3)
        ' Runs once after every voucher, storing the final write-back value against this record's
        ' id.
        query.Parameters.AddWithValue("@updateid", writebackvalue)
        query.Parameters.AddWithValue("@id", rs2("id"))
        query.ExecuteNonQuery()

        Return str_debugdata
    End Function

End Module
