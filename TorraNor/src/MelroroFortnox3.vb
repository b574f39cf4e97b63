' Exports queued sync rows to the Fortnox accounting API and writes the outcome back into local
' SQL tables. processEntryFortnox reads the current row from the shared rs2 reader and dispatches
' on int_objecttype to an export routine. It then writes the returned document number back to the
' source row, or records the error there, and stamps the external_sync row through conn3 using the
' shared query and id. The helpers trim values to Fortnox field limits, report article numbers
' that end in a dot, choose the start date for incremental fetches, and post vouchers built from
' timereport rows.
Imports System.Security.Cryptography.X509Certificates

Imports System.ServiceModel.Security

Imports System.Web
Imports System.Web.Mail

Imports itextsharp.text
Imports itextsharp.text.pdf
Imports ZalsaLio.Core.Types

Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.Core.Types.__File
Imports ZalsaLio.ExternalSync.Edi
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Enums
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Util.Parameters
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension

Imports Serilog

Partial Module MelroroFortnox3

	' Fortnox API docs for avaiable mappings and documentation for import/export
	' https://developer.fortnox.se/api-documentation/attributes

	''' <summary>
	''' Fortnox limits the project comment to 512 characters
	''' </summary>
	Friend Const FortnoxProjectCommentMaxLength As Integer = 512

	''' <summary>
	''' Fortnox limits the project leader to 50 characters
	''' </summary>
	Friend Const FortnoxProjectLeaderMaxLength As Integer = 50

	''' <summary>
	''' supplierinvoice.int_status as the export writes it back (ZalsaLio's copy writes the literals 1, 2, 3 and 6).
	''' </summary>
	Friend Enum External_invoice_status
		Not_Exported = 1
		Exported_Unpaid = 2
		Exported_Paid = 3
		''' <summary>
		''' Value given to a paid supplier invoice whose export failed: the error branch of
		''' processEntryFortnox moves an Exported_Paid row to this status.
		''' </summary>
		Paid = 6
	End Enum

	''' <summary>
	''' Truncates the project comment non exceed Fortnox's limit
	''' </summary>
	''' <param name="comment">The comment</param>
	''' <returns>The comment as a string</returns>
	Friend Function FortnoxProjectComment(comment As String) As String
		' Nothing becomes an empty string, so callers always get a non-null value.
		If comment Is Nothing
			Return ""
		End If
		' Left leaves shorter strings unchanged, so a 600-character comment becomes its first 512
		' characters and a 20-character one stays whole.
		Return Left(comment, FortnoxProjectCommentMaxLength)
	End Function

	''' <summary>
	''' Truncates the project leader to be within Fortnox's requirements
	''' </summary>
	''' <param name="name">The name</param>
	''' <returns>The name as a string</returns>
	Friend Function FortnoxProjectLeader(name As String) As String
		If name Is Nothing
			Return ""
		End If
		' A 60-character name is cut to its first 50 characters.
		Return Left(name, FortnoxProjectLeaderMaxLength)
	End Function

	''' <summary>
	''' Checks for article numbers ending with a dot, which cannot be imported from Fortnox
	''' </summary>
	''' <param name="articleNumbers">The article numbers</param>
	''' <returns>If ending with a dot, an error message, otherwise null</returns>
	Friend Function FortnoxArticleNumberError(articleNumbers As IEnumerable(Of String)) As String
		If articleNumbers Is Nothing
			Return Nothing
		End If
		' Keeps only non-empty numbers ending in a dot and quotes them, so {"A.", "B", "", "C."}
		' yields 'A.' and 'C.', joined later as "'A.', 'C.'".
		With articleNumbers _
			.Where(Function(number) Not String.IsNullOrEmpty(number) AndAlso number.EndsWith(".", StringComparison.Ordinal)) _
			.Select(Function(number) $"'{number}'") _
			.ToArray()
			' Returning Nothing when there are no offending numbers lets callers treat Nothing as
			' "no error".
			If .Length = 0
				Return Nothing
			End If
			Return $"Artikelnummer som slutar med punkt kan inte importeras från Fortnox: {String.Join(", ", .ToArray())}. Ändra artikelnumret i Fortnox."
		End With
	End Function

	''' <summary>
	''' Returns the timestamp from which changes should be fetched, reading the global config. A
	''' resync starts from the local-time epoch and first clears the target table for the company.
	''' Otherwise it uses the first set value of Sync, LastRun, then Created minus 30 minutes, and
	''' falls back to the epoch.
	''' </summary>
	Private Function initSync(resync As Boolean, table As String) As Date
		If resync Then
			Log.Information("resync")
			initSync = New Date(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
			'Delete entries
			If Not table = "article" Then
				' Rows marked int_nodelete survive, and only rows of the configured company are
				' removed; the article table is never cleared.
				Dim deletecommand = New SqlClient.SqlCommand("DELETE FROM " + table + " WHERE isnull(int_nodelete, 0) = 0 and int_company = " + __global__externalSyncConfig.Company.ToString, conn2)
				deletecommand.ExecuteNonQuery()
			End If
		Else
			If __global__externalSyncConfig.Sync IsNot Nothing Then
				initSync = __global__externalSyncConfig.Sync
			ElseIf __global__externalSyncConfig.LastRun IsNot Nothing Then
				initSync = __global__externalSyncConfig.LastRun
			ElseIf __global__externalSyncConfig.Created IsNot Nothing Then
				' For example, a config created at 10:00 makes the sync start at 09:30.
				initSync = __global__externalSyncConfig.Created.Value.AddMinutes(-30) 'Add a safety margin for AD/SQL clocks that are not in sync.
			Else
				initSync = New Date(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
			End If
		End If
	End Function

	''' <summary>
	''' Same selection as the overload above, but it reads the passed config. A missing Company
	''' becomes 0 through GetValueOrDefault, so the delete then targets company 0.
	''' </summary>
	Private Function initSync(externalSyncConfig As ExternalSyncConfig, resync As Boolean, table As String) As Date
		If resync Then
			Log.Information("resync")
			initSync = New Date(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
			'Delete entries
			If Not table = "article" Then
				Dim deletecommand = New SqlClient.SqlCommand("DELETE FROM " + table + " WHERE isnull(int_nodelete, 0) = 0 and int_company = " + externalSyncConfig.Company.GetValueOrDefault.ToString, conn2)
				deletecommand.ExecuteNonQuery()
			End If
		Else
			If externalSyncConfig.Sync IsNot Nothing Then
				initSync = externalSyncConfig.Sync
			ElseIf externalSyncConfig.LastRun IsNot Nothing Then
				initSync = externalSyncConfig.LastRun
			ElseIf externalSyncConfig.Created IsNot Nothing Then
				initSync = externalSyncConfig.Created.Value.AddMinutes(-30) 'Add a safety margin for AD/SQL clocks that are not in sync.
			Else
				initSync = New Date(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
			End If
		End If
	End Function

	''' <summary>
	''' Processes the external_sync row currently under rs2. It exports by object type, writes back
	''' the document number, then stamps time_completed and the debug text. Failures are logged to
	''' external_sync.str_error and to the source row. Both failure branches swallow the exception,
	''' so the caller always continues to the next row.
	''' </summary>
	Public Sub processEntryFortnox(externalSyncConfig As ExternalSyncConfig)
		Dim str_debugdata As String = ""
		Dim documentno As Integer

		Try

			If sync_debug Then
				Log.Information("Entering processEntryFortnox")
			End If

			' Codes handled: 0 customer, 1 project, 2 invoice, 3 supplier invoice, 4 supplier, 6
			' accrual, 8 timereport, 20 invoice accrual; any other code exports nothing but is
			' still marked completed.
			Select Case rs2.Item("int_objecttype")

			'customer
				Case 0
					str_debugdata = ExportCustomer(externalSyncConfig, str_debugdata)
			'project
				Case 1
					str_debugdata = ExportProject(externalSyncConfig, str_debugdata)
			'invoice
				Case 2
					Dim fortnoxProject As String = ""
					str_debugdata = ExportInvoice(externalSyncConfig, str_debugdata,
												  documentno, fortnoxProject)

					' A nonzero document number, meaning the invoice was created, triggers the
					' accrual sync post for it.
					If documentno Then
						CreateiInvoiceAccrualSyncPost(documentno, externalSyncConfig, fortnoxProject)
					End If

					' When Parameter14 is "2", attachments are not uploaded.
					If externalSyncConfig.Parameter14 <> "2" Then
						Try

							Dim uploadedFiles As List(Of String) = HandleAttachmentToInvoice(documentno, externalSyncConfig)
							If (uploadedFiles.Count) Then
								str_debugdata += $"{vbNewLine} Uploaded supplierinvoice files: {vbNewLine} {String.Join(vbNewLine, uploadedFiles.ToArray)}"
							End If
						Catch e As CustomFortnoxExportInvoiceException
							Log.Error(e, "Failed processing attach files to preinvoice on external_sync.id: " & id)
							' Rethrown as the typed exception so the outer typed handler stores
							' InvoiceExportError on the preinvoice.
							Throw New CustomFortnoxExportInvoiceException(e.Message, e.InvoiceExportError, e.ExternalSyncError, e.DocumentNo)
						Catch e As Exception
							Log.Error(e, "Failed processing attach files to preinvoice on external_sync.id: " & id)
							' Other failures are wrapped in the typed exception with the document
							' number, so the preinvoice still gets that number and an error text.
							Throw New CustomFortnoxExportInvoiceException($"{e.Message} {e.InnerException?.Message}", "Failed to attach files to invoice", "", documentno)
						End Try

					End If
			'Supplierinvoice
				Case 3
					str_debugdata = ExportSupplierinvoice(externalSyncConfig, str_debugdata, documentno)
			'Accrual
				Case 6
					ExportAccrual()
			'Supplier
				Case 4
					documentno = ExportSupplier(externalSyncConfig, str_debugdata)
			'Timereport
				Case 8
					' Reads the global config rather than the passed one. Parameter12 takes
					' precedence over Parameter13; if neither is "1", nothing is exported.
					If __global__externalSyncConfig.Parameter12 = "1" Then
						' Default external db
						str_debugdata = ExportTimereport(externalSyncConfig, str_debugdata, documentno)
					ElseIf __global__externalSyncConfig.Parameter13 = "1"
						' Transaction data (timrapporter)
						str_debugdata = CreateVehicleVoucher(externalSyncConfig, str_debugdata, documentno)
					End If
			'InvoiceAccrual
				Case 20
					str_debugdata = ExportInvoiceAccrual(externalSyncConfig, str_debugdata)

			End Select

			'handle write back
			If Not IsDBNull(rs2.Item("int_writebackid")) Then

				' Only invoices, supplier invoices and invoice accruals write back; projects match
				' Case 1 and do nothing, and the remaining types fall through.
				Select Case rs2.Item("int_objecttype")
					Case = 2
						query = New SqlClient.SqlCommand("update preinvoice set int_documentno = " & documentno & ", str_exporterror = '' where id = " & CStr(rs2.Item("int_writebackid")), conn3)
						query.ExecuteNonQuery()
					Case = 3
						Dim strSupplierinvoice As String = ""
						' If the queued data says Exported_Paid (3), the supplier invoice's status
						' is set to 3 together with its document number.
						If nodeContent(rs2.Item("str_data"), "int_status", vbNullChar) = CStr(External_invoice_status.Exported_Paid) Then
							strSupplierinvoice = "update supplierinvoice set int_status = " & External_invoice_status.Exported_Paid & ", int_documentno = " & documentno & ", str_exporterror = '' where id = " & CStr(rs2.Item("int_writebackid"))
						Else
							strSupplierinvoice = "update supplierinvoice set int_documentno = " & documentno & ", str_exporterror = '' where id = " & CStr(rs2.Item("int_writebackid"))
						End If
						query = New SqlClient.SqlCommand(strSupplierinvoice, conn3)
						query.ExecuteNonQuery()
					Case = 20
						query = New SqlClient.SqlCommand("update preinvoice set str_exporterror = '' where id = " & CStr(rs2.Item("int_writebackid")), conn3)
						query.ExecuteNonQuery()
					Case = 1
				End Select
			End If

			Log.Information("Completed processing external_sync.id: " & id)
			' Single quotes are doubled so the debug text fits inside the SQL literal.
			Dim str = "update external_sync set time_completed = getdate(), str_debugdata = '" & Replace(str_debugdata, "'", "''") & "' where id = " & id
			query = New SqlClient.SqlCommand(str, conn3)
			query.ExecuteNonQuery()

			If sync_debug Then
				Log.Information("Completed processEntry")
			End If

		Catch ex As CustomFortnoxExportInvoiceException
			' Typed export failures still complete the row, unlike the generic branch below.
			Log.Error(ex, "Failed processing post method to preinvoice on external_sync.id: " & id)
			''Log the error back in the database
			'In case of error on bulk invoice we dont have a writebackvalue and wil not try to update the preinvoice table.
			Try
					Dim err = String.Format("{0} {1}", ex.Message, ex.ExternalSyncError)
					Dim str As String = "update external_sync set str_error = '" & toSQLstr(err) & "', str_debugdata = '" & Replace(str_debugdata, "'", "''") & "' where id = " & id
					query = New SqlClient.SqlCommand(str, conn3)
					query.ExecuteNonQuery()
					' The preinvoice receives the document number carried by the exception, so a
					' created invoice stays linked even when a later step failed.
					If Not IsDBNull(rs2.Item("int_writebackid")) AndAlso rs2.Item("int_objecttype") = 2 Then
						' Error text is cut to 255 characters before storing.
						query = New SqlClient.SqlCommand("update preinvoice set int_documentno = " & ex.DocumentNo & ", str_exporterror = '" & toSQLstr(Left(ex.InvoiceExportError, 255)) & "' where id = " & CStr(rs2.Item("int_writebackid")), conn3)
						query.ExecuteNonQuery()
					End If

			Catch ex2 As Exception
					Log.Error(ex2, ex2.ToString)
			End Try

			Log.Information("Completed processing external_sync.id with error on: " & id)
			' The row is marked completed even though it failed.
			Dim str2 = "update external_sync set time_completed = getdate(), str_debugdata = '" & Replace(str_debugdata, "'", "''") & "' where id = " & id
			query = New SqlClient.SqlCommand(str2, conn3)
			query.ExecuteNonQuery()

			If sync_debug Then
				Log.Information("Completed processEntry")
			End If

		Catch ex As Exception
			' This branch records the error but leaves time_completed unset on external_sync.
			Log.Error(ex, "Aborted processing external_sync.id: " & id)
			''Log the error back in the database
			'In case of error on bulk invoice we dont have a writebackvalue and wil not try to update the preinvoice table.
			Try
				' Err.Description holds the message of the exception caught here.
				Dim str As String = "update external_sync set str_error = '" & toSQLstr(Err.Description) & "', str_debugdata = '" & Replace(str_debugdata, "'", "''") & "' where id = " & id
				query = New SqlClient.SqlCommand(str, conn3)
				query.ExecuteNonQuery()
				If Not IsDBNull(rs2.Item("int_writebackid")) And rs2.Item("int_objecttype") = 2 Then
					Log.Information("Setting exporterror on preinvoice with id " & rs2.Item("int_writebackid"))
					str = "update preinvoice set str_exporterror = '" & toSQLstr(Left(Err.Description, 255)) & "' where id = " & CStr(rs2.Item("int_writebackid"))
					query = New SqlClient.SqlCommand(str, conn3)
					query.ExecuteNonQuery()
				End If
				If Not IsDBNull(rs2.Item("int_writebackid")) And rs2.Item("int_objecttype") = 20 Then
					Log.Information("Setting exporterror on preinvoice with id " & rs2.Item("int_writebackid"))
					Dim strResponse As String = Err.Description
					str = "update preinvoice set str_exporterror = '" & toSQLstr(Left(strResponse, 255)) & "' where id = " & CStr(rs2.Item("int_writebackid"))
					query = New SqlClient.SqlCommand(str, conn3)
					query.ExecuteNonQuery()
				End If

				If Not IsDBNull(rs2.Item("int_writebackid")) And rs2.Item("int_objecttype") = 3 Then
					Log.Information("Setting exporterror and status on supplierinvoice with id " & rs2.Item("int_writebackid"))
					' Rolls back the status: 2 with no document number becomes 1, 3 becomes 6, and
					' any other status is kept; a row at 2 that already has a document number
					' stays 2.
					str = "update supplierinvoice set str_exporterror = '" & toSQLstr(Left(Err.Description, 255)) & "'," &
						" int_status = (case when int_status = " & External_invoice_status.Exported_Unpaid & " and isnull(int_documentno, 0) = 0 then " & External_invoice_status.Not_Exported & " when int_status = " & External_invoice_status.Exported_Paid & " then " & External_invoice_status.Paid & " else int_status end)" &
						" where id = " & CStr(rs2.Item("int_writebackid"))
					query = New SqlClient.SqlCommand(str, conn3)
					query.ExecuteNonQuery()
				End If

			Catch ex2 As Exception
				Log.Error(ex2, ex2.ToString)
			End Try
		End Try
		' Set after success and after either handled failure.
		syncStatus = True
	End Sub

	''' <summary>
	''' Posts the voucher with the given rows to Fortnox and stores the new voucher number in
	''' writebackvalue. It returns the debug text, extended with a skip note when there are no rows.
	''' Any API failure is reported through HandleSynkException and then thrown.
	''' </summary>
	Private Function ExportVehicleVoucher(
		voucherRows As List(Of VoucherRow),
		voucher As Voucher,
		externalSyncConfig As ExternalSyncConfig,
		ByRef writebackvalue As Integer,
		str_debugdata As String) As Object

		' Credentials come from the global config, while error reporting below uses the passed
		' one.
		SetConnectionCredentials(__global__externalSyncConfig)
		Dim connector As New VoucherConnector()
		connector.RequestXml = True
		connector.ResponseXml = True
		' With no rows nothing is posted and writebackvalue keeps its incoming value.
		If voucherRows.Count > 0 Then
			voucher.VoucherRows = voucherRows

			Dim retVoucher As Voucher
			Try
				retVoucher = connector.Create(voucher)
			Catch ex As Exception
				Dim message As String = String.Format("ERROR on Fortnox 3 externalSyncObjecttypeTimereport with error: {0}, {1} {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
				HandleSynkException(externalSyncConfig, message)
				Throw New Exception(message)
			End Try
			' The connector can report an error without throwing, so HasError is checked after
			' Create succeeds.
			If (connector.HasError) Then
				Dim message As String = String.Format("ERROR FN3 voucher export {0} : {1} : {2}", connector.Error.Code.ToString, connector.Error.Message.ToString, str_debugdata)
				HandleSynkException(externalSyncConfig, message)
				Throw New Exception(message)
			End If
			' The voucher number returned by Fortnox becomes the document number written back by
			' the caller.
			writebackvalue = CInt(retVoucher.VoucherNumber)
		Else
			str_debugdata &= vbNewLine & "NO LINES WITH COST OR NO MATCHING RULES, SKIPPING"
		End If
		Return str_debugdata
	End Function

End Module
