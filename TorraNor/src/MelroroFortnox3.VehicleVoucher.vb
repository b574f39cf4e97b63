' Builds accounting vouchers for one vehicle time report, held as XML in the current record's
' str_data field, and passes each voucher to ExportVehicleVoucher. A change of status or project
' decides which postings exist: a minus posting against the previous project when the previous
' status was 1, and a plus posting against the current project when the current status is 1. Each
' posting becomes one voucher whose rows come in debit/credit pairs. Debug text is gathered in
' forlist and str_debugdata, and writebackvalue, after passing through the export calls, is stored
' on the external_sync row.
Imports System.Runtime.InteropServices
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Partial Module MelroroFortnox3
#Region "Private Methods"
    Private Function CreateVehicleVoucher(
                ByVal externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig,
                ByVal str_debugdata As String,
                ByRef writebackvalue As Integer) As String

        ' Starts at 0, and the update at the end runs even when no voucher is exported.
        writebackvalue = 0
        If MelroroCommon.sync_debug = True Then
            Serilog.Log.Information("Entry type is TIMEREPORT_Vehicle")
        End If
        ' Key is the posting polarity: -1 reverses the previous project and 1 posts the current
        ' one, so there is at most one voucher of each kind.
        Dim myDictionary = New Dictionary(Of Integer, String)()

        ' Only a change in status or project produces postings. An unchanged record leaves the
        ' dictionary empty, and only the write-back runs.
        If MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_status_previous")) <> MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_status")) Or MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project_previous") <> MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project") Then
            ' A previous status of 1 leads to a reversal against the previous project in both
            ' branches, whatever the current status.
            If MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_status_previous")) = 1 And MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_status")) <> 1 Then
                myDictionary(-1) = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project_previous")
            ElseIf MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_status_previous")) = 1 And MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_status")) = 1 Then
                myDictionary(-1) = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project_previous")
            End If
            ' For example, a project change with status 1 both before and after gives two
            ' vouchers: -1 on the old project and 1 on the new one.
            If MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_status")) = 1 Then
                myDictionary(1) = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project")
            End If
        End If

        Dim forlist = New List(Of String)

        For Each kvp As KeyValuePair(Of Integer, String) In myDictionary
            Dim postpolarity As Integer = kvp.Key
            forlist.Add(IIf(postpolarity = 1, "PLUS POST", "MINUS POST"))

            Dim project As String = kvp.Value

            Dim node As Entities.Voucher = New Entities.Voucher()
            node.Description = "TimeReport_Vehicle " & MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "id") & ", " & project & ", " & MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_salesman")
            forlist.Add("Description: " + node.Description)
            node.TransactionDate = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "time_date")
            forlist.Add("TransactionDate: " + node.TransactionDate)
            node.VoucherSeries = MelroroCommon.externalSyncConfig.Parameter11
            forlist.Add("VoucherSeries: " + node.VoucherSeries)

            Dim listrows As List(Of Entities.VoucherRow) = New List(Of Entities.VoucherRow)()

            ' The number of rows comes from counting "<row>" occurrences in the raw text.
            For j As Object = 0 To MelroroCommon.occurrences(MelroroCommon.rs2("str_data"), "<row>") - 1

                ' Rows with no vehicle, or with either account empty, add nothing.
                If MelroroCommon.toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/int_vehicle")) <> 0 Then
                    If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/str_voucher_account") <> "" And MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/str_voucher_counteraccount") <> "" Then

                        ' Points are turned into commas before parsing, so "12.5" becomes "12,5".
                        ' The parse therefore depends on a culture whose decimal separator is a
                        ' comma.
                        Dim dec_price As Double = Double.Parse(Replace(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/dec_price"), ".", ","))
                        Dim dec_quantity As Double = Double.Parse(Replace(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/dec_quantity"), ".", ","))

                        ' Rows whose amount is zero produce no voucher rows.
                        If dec_quantity * dec_price <> 0 Then
                            For Each by As String In New String() {"debit", "credit"}

                                forlist.Add("ROW START")
                                Dim rownode As Entities.VoucherRow = New Entities.VoucherRow()
                                rownode.Account = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/" & IIf(by = "debit", "str_voucher_account", "str_voucher_counteraccount"))
                                forlist.Add("Account: " + rownode.Account)


                                rownode.TransactionInformation = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/str_name") & ", " & MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "id") & ", " & project & ", " & MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_salesman") & ", " & MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/str_licenseplate_vehicle")
                                forlist.Add("TransactionInformation: " + rownode.TransactionInformation)


                                ' For example, with quantity 2 and price 150, a plus posting
                                ' debits 300 to the account and credits 300 to the counteraccount.
                                ' A minus posting turns both signs around, so the account gets the
                                ' credit and the counteraccount the debit.
                                Dim value As Object = postpolarity * IIf(by = "debit", 1, -1) * dec_quantity * dec_price

                                If value > 0 Then
                                    ' The amount is turned back to use a point for the export.
                                    rownode.Debit = Replace(Math.Abs(value), ",", ".")
                                    rownode.Credit = CStr(0)
                                Else
                                    rownode.Debit = CStr(0)
                                    rownode.Credit = Replace(Math.Abs(value), ",", ".")
                                End If
                                forlist.Add("Debit: " + rownode.Debit)
                                forlist.Add("Credit: " + rownode.Credit)

                                ' Only the counteraccount row carries the vehicle's own project.
                                If by = "credit" Then
                                    rownode.Project = MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "row[" & j & "]/str_project_vehicle")
                                    forlist.Add("Project: " + rownode.Project)
                                End If

                                listrows.Add(rownode)
                                forlist.Add("ROW END")
                            Next
                        End If
                    End If
                End If
            Next

            ' Each voucher's debug lines are appended and then cleared, so the next voucher starts
            ' with an empty list.
            str_debugdata += Join(forlist.ToArray, vbNewLine)
            forlist.Clear()
            ' The export returns the extended debug text, which replaces str_debugdata.
            str_debugdata = ExportVehicleVoucher(listrows, node, externalSyncConfig, writebackvalue, str_debugdata)
        Next

        ' Stores writebackvalue against the external_sync row whose id is the current record's,
        ' using conn3.
        MelroroCommon.query = New SqlClient.SqlCommand("update external_sync set str_updateid = @updateid where id = @id", MelroroCommon.conn3)
        MelroroCommon.query.Parameters.AddWithValue("@updateid", writebackvalue)
        MelroroCommon.query.Parameters.AddWithValue("@id", MelroroCommon.rs2("id"))
        MelroroCommon.query.ExecuteNonQuery()

        Return str_debugdata

    End Function
#End Region
End Module
