' Imports Fortnox invoice payments, projects, currencies and accounts into the local
' imported_invoice_payment, imported_project, imported_currency and imported_account tables for
' the company in __global__externalSyncConfig. Each routine first sets connection credentials,
' derives full versus incremental mode from the Resync status and calls initSync for its table. It
' then lists items with the connector's Find, fetches each item with Get and writes it through
' conn2. An incremental run tries an UPDATE first and INSERTs only when no row matched, while a
' full sync always inserts. The module-level query command and conn2 are shared by all four
' routines, and UpdateSyncTime records a successful run.
Imports System.Data.SqlClient
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities

Partial Module MelroroFortnox3

	''' <summary>
	''' Pages through invoice payments and stores each one as a row keyed by document number,
	''' company and payment number in int_rownum. Write-offs of a newly inserted payment go into the
	''' same table as extra rows with offset row numbers.
	''' </summary>
	Private Sub InvokeFortnox3InvoicePaymentImport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

		Dim lastSync As Date, isFullSync As Boolean, FortnoxDbConnector As InvoicePaymentConnector
		Dim totalPages, page As Integer
		Dim FortnoxDbItems As InvoicePayments
		Dim result, resultWriteOffReturned As Integer
		Dim updatedRows As Integer
		Dim insertedRows As Integer
		Dim insertedWriteOffRows As Integer
		Dim rsSQL As SqlCommand
		Dim nxtSQL As String
		Dim processed, inserted, updated As Integer, updatedWriteOffRows As Integer = 0
		Dim InvoiceNumber As Integer
		Dim last_date As Date
		Dim id As SqlParameter

		SetConnectionCredentials(externalSyncConfig)

		' Full mode comes from the global config's status rather than the parameter, so
		' SetConnectionCredentials must have populated it before this line.
		isFullSync = (__global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync)
		lastSync = initSync(isFullSync, "imported_invoice_payment")
		FortnoxDbConnector = New InvoicePaymentConnector()

		' Only incremental runs filter by modification time, using the value ModiefiedTolerance
		' derives from the last sync. A full sync requests every payment.
		If isFullSync = False Then
			FortnoxDbConnector.LastModified = ModiefiedTolerance(lastSync)
		End If

		FortnoxDbConnector.RequestXml = True
		FortnoxDbConnector.ResponseXml = True

		Dim FortnoxDbSubsets As InvoicePaymentSubsets
		Dim FortnoxDbSubset As InvoicePaymentSubset


		result = 0
		totalPages = 0
		processed = 0
		inserted = 0
		updated = 0
        Dim resultWriteOff As Integer
        Dim FortnoxDbItemData As InvoicePayment
        Dim amount As Double
        Dim myNumber As Integer
        Dim writeoffid As Integer
        Dim NoOfWriteOffs As Integer
        Dim writeoffRowOffset As Integer
        Dim WriteOffCount As Integer

        ' page starts at its default of 0, so the first request is page 1. The Do…Loop While sends
        ' at least one request even when there are no pages, and stops once page reaches
        ' TotalPages as converted by toSQLint.
        Do
			page = page + 1
			FortnoxDbConnector.Page = page

			FortnoxDbItems = FortnoxDbConnector.Find()
			' A failed page request returns without calling UpdateSyncTime, so the stored sync
			' time is not advanced by this run.
			If FortnoxDbConnector.HasError = True Then
				Serilog.Log.Error("ERROR externalSyncImportFortnox3InvoicePayment: " & FortnoxDbConnector.Error.Message)
				Exit Sub
			End If

			totalPages = FortnoxDbItems.TotalResources

			For Each FortnoxDbSubset In FortnoxDbItems.InvoicePaymentSubset
				' The list only carries subsets, so each payment is fetched in full. A failed
				' fetch is logged at Information level and skipped without incrementing processed.
				FortnoxDbItemData = FortnoxDbConnector.[Get](FortnoxDbSubset.Number)
				If FortnoxDbConnector.HasError = True Then
					Serilog.Log.Information($"Fortnox Error on invoice payment import: {FortnoxDbConnector.Error.Message} payment item: {FortnoxDbSubset.Number.ToString()}")
					Continue For
				End If

				' The API amount uses a dot, which is swapped for a comma before CDbl, so parsing
				' depends on a culture with a comma decimal separator: "1234.50" becomes "1234,50"
				' and gives 1234.5. An empty string yields Nothing, which as a Double is 0.
				amount = If(FortnoxDbItemData.AmountCurrency = "", Nothing, CDbl(Replace(FortnoxDbItemData.AmountCurrency, ".", ",")))
				myNumber = FortnoxDbItemData.Number
				NoOfWriteOffs = FortnoxDbItemData.WriteOffs.Count
				updatedRows = 0
				insertedRows = 0
				insertedWriteOffRows = 0
				nxtSQL = ""

				' On incremental runs the existing row for this payment is updated in place. On a
				' full sync updatedRows stays 0, so the insert branch below runs for every
				' payment.
				If isFullSync = False Then

					nxtSQL = "update imported_invoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_documentno = @int_documentno and int_company = @int_company and int_rownum = @int_rownum"
					rsSQL = New SqlCommand(nxtSQL, conn2)
					rsSQL.Parameters.AddWithValue("@dec_sum", amount)
					rsSQL.Parameters.AddWithValue("@time_payment_date", FortnoxDbItemData.PaymentDate)
					rsSQL.Parameters.AddWithValue("@int_documentno", FortnoxDbItemData.InvoiceNumber)
					rsSQL.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
					rsSQL.Parameters.AddWithValue("@int_rownum", myNumber)

					query = New SqlCommand(nxtSQL, conn2)

					updatedRows = rsSQL.ExecuteNonQuery()
					' More than one matched row means the document, company and row-number key is
					' duplicated locally. It is only logged, and the run continues.
					If updatedRows > 1 Then
						Serilog.Log.Warning("WARNING! externalSyncImportFortnox3InvoicePayment: updatedRows = " & updatedRows & " on " & nxtSQL)
					End If

				End If

				' Reached when no existing row was updated, either because this is a full sync or
				' because the payment is new. Write-offs are inserted only in this branch, so
				' updating an existing payment leaves its write-off rows untouched.
				If updatedRows = 0 Then

					'---------- Registering new data      ----------

					nxtSQL = "insert into imported_invoice_payment (int_company, dec_sum, int_documentno, time_payment_date, int_rownum) " &
						"values (@int_company, @dec_sum, @int_documentno, @time_payment_date, @int_rownum)"

					rsSQL = New SqlCommand(nxtSQL, conn2)
					rsSQL.Parameters.AddWithValue("@dec_sum", amount)
					rsSQL.Parameters.AddWithValue("@time_payment_date", FortnoxDbItemData.PaymentDate)
					rsSQL.Parameters.AddWithValue("@int_documentno", FortnoxDbItemData.InvoiceNumber)
					rsSQL.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
					rsSQL.Parameters.AddWithValue("@int_rownum", myNumber)

					insertedRows = rsSQL.ExecuteNonQuery()
					If insertedRows <> 1 Then
						Serilog.Log.Warning("WARNING! externalSyncImportFortnox3InvoicePayment: insertedRows = " & insertedRows & " on " & nxtSQL)
					End If

					' Each write-off becomes its own payment row with the write-off amount and the
					' parent payment's date and invoice number.
					If NoOfWriteOffs > 0 Then
						For Each writeoff As InvoiceWriteOff In FortnoxDbItemData.WriteOffs
							' WriteOffCount is declared once per run and only increases, so
							' offsets keep growing across payments and pages. Payment 5 with no
							' earlier write-offs in the run gets row 105 for its first write-off;
							' after three write-offs elsewhere it would get 108.
							writeoffRowOffset = 100 + WriteOffCount
							writeoffid = myNumber + writeoffRowOffset
							amount = If(writeoff.Amount = "", Nothing, CDbl(Replace(writeoff.Amount, ".", ",")))
							' The payment's insert command is reused, so its parameters must be
							' cleared and re-added before each execution.
							rsSQL.Parameters.Clear()
							rsSQL.Parameters.AddWithValue("@dec_sum", amount)
							rsSQL.Parameters.AddWithValue("@time_payment_date", FortnoxDbItemData.PaymentDate)
							rsSQL.Parameters.AddWithValue("@int_documentno", FortnoxDbItemData.InvoiceNumber)
							rsSQL.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
							rsSQL.Parameters.AddWithValue("@int_rownum", writeoffid)

							insertedWriteOffRows = rsSQL.ExecuteNonQuery()
							If insertedWriteOffRows <> 1 Then
								Serilog.Log.Warning("WARNING! externalSyncImportFortnox3InvoicePayment: insertedWriteOffRows = " & insertedWriteOffRows & " on " & nxtSQL)
							End If
							WriteOffCount += 1
						Next

					End If

				End If

				processed += 1
			Next

		Loop While page < toSQLint(FortnoxDbItems.TotalPages)
		' Runs only after every page was requested without a list error.
		UpdateSyncTime(externalSyncConfig)

	End Sub

	''' <summary>
	''' Pages through projects and upserts each into imported_project by project code and company.
	''' Completed projects are flagged as closed.
	''' </summary>
	Private Sub InvokeFortnox3ProjectsImport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

		Dim lastSync As Date, isFullSync As Boolean, FortnoxDbConnector As ProjectConnector
		Dim totalPages, page As Integer
		Dim FortnoxDbItems As Projects
		Dim result As Integer
		Dim closed As Integer
		Dim updatedRows As Integer
		Dim insertedRows As Integer
		Dim processed, inserted, updated As Integer
		Dim InvoiceNumber As Integer
		Dim last_date As Date

		SetConnectionCredentials(externalSyncConfig)

		isFullSync = (__global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync)
		lastSync = initSync(isFullSync, "imported_project")
		FortnoxDbConnector = New ProjectConnector()

		If isFullSync = False Then
			FortnoxDbConnector.LastModified = ModiefiedTolerance(lastSync)
		End If

		FortnoxDbConnector.RequestXml = True
		FortnoxDbConnector.ResponseXml = True

		Dim FortnoxDbSubsets As ProjectSubsets
		Dim FortnoxDbSubset As ProjectSubset

		' Assigning Nothing to an Integer sets it to 0, so page starts at 0 and the first request
		' is page 1.
		page = Nothing
		totalPages = Nothing
		updatedRows = Nothing
		insertedRows = Nothing
		processed = Nothing
		insertedRows = Nothing

		Do
			page = page + 1
			FortnoxDbConnector.Page = page

			FortnoxDbItems = FortnoxDbConnector.Find()
			' A list error exits before UpdateSyncTime, leaving the last sync time unchanged.
			If FortnoxDbConnector.HasError = True Then
				Serilog.Log.Error("ERROR externalSyncImportFortnox3Projects: " & FortnoxDbConnector.Error.Message)
				Exit Sub

			Else
				totalPages = FortnoxDbItems.TotalResources

				For Each FortnoxDbSubset In FortnoxDbItems.ProjectSubset
					Dim FortnoxDbItemData As Project
					FortnoxDbItemData = FortnoxDbConnector.[Get](FortnoxDbSubset.ProjectNumber)
					If FortnoxDbConnector.HasError = True Then
						Serilog.Log.Information($"Fortnox Error on project import: {FortnoxDbConnector.Error.Message} project item: {FortnoxDbSubset.ProjectNumber.ToString()}")
						Continue For
					End If

					' int_closed is 1 only for status Completed and 0 for every other status.
					closed = 0

					If FortnoxDbItemData.Status = Connectors.ProjectConnector.Status.Completed Then
						closed = 1
					End If

					result = 0
					Dim nxtSQL As String = ""
					' Incremental runs update by project code and company. result stays 0 on a
					' full sync, which forces the insert below.
					If isFullSync = False Then

						nxtSQL = "update imported_project" &
						" set" &
						" str_name = @str_name," &
						" str_date_of_beginning = @str_date_of_beginning," &
						" str_date_of_end = @str_date_of_end," &
						" str_responsible_of_project = @str_responsible_of_project," &
						" str_note1 = @str_note1," &
						" int_closed = @int_closed " &
						"where str_code_of_project = @str_code_of_project " &
						"and int_company = @int_company"

						query = New SqlCommand(nxtSQL, conn2)
						' Text values are cut to the column widths the table expects: description
						' and project number to FortnoxProjectLeaderMaxLength, dates and leader to
						' 20 characters, and comments to 60.
						query.Parameters.AddWithValue("@str_name", Left(FortnoxDbItemData.Description, FortnoxProjectLeaderMaxLength))
						query.Parameters.AddWithValue("@str_date_of_beginning", Left(FortnoxDbItemData.StartDate, 20))
						query.Parameters.AddWithValue("@str_date_of_end", Left(FortnoxDbItemData.EndDate, 20))
						query.Parameters.AddWithValue("@str_responsible_of_project", Left(FortnoxDbItemData.ProjectLeader, 20))
						query.Parameters.AddWithValue("@str_note1", Left(FortnoxDbItemData.Comments, 60))
						query.Parameters.AddWithValue("@int_closed", closed)
						query.Parameters.AddWithValue("@str_code_of_project", Left(FortnoxDbItemData.ProjectNumber, FortnoxProjectLeaderMaxLength))
						query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

						result = query.ExecuteNonQuery()

					End If

					' Inserts when the update touched no row, or always on a full sync.
					If result = 0 Then

						'---------- Registering new data      ----------

						nxtSQL = "INSERT INTO imported_project" &
						" (str_code_of_project, str_name, str_date_of_beginning, str_date_of_end, str_responsible_of_project, str_note1, int_closed, int_company )" &
						" values" &
						" (@str_code_of_project," &
						" @str_name," &
						" @str_date_of_beginning," &
						" @str_date_of_end," &
						" @str_responsible_of_project," &
						" @str_note1," &
						" @int_closed," &
						" @int_company)"

						query = New SqlCommand(nxtSQL, conn2)
						query.Parameters.AddWithValue("@str_code_of_project", Left(FortnoxDbItemData.ProjectNumber, FortnoxProjectLeaderMaxLength))
						query.Parameters.AddWithValue("@str_name", Left(FortnoxDbItemData.Description, FortnoxProjectLeaderMaxLength))
						query.Parameters.AddWithValue("@str_date_of_beginning", Left(FortnoxDbItemData.StartDate, 20))
						query.Parameters.AddWithValue("@str_date_of_end", Left(FortnoxDbItemData.EndDate, 20))
						query.Parameters.AddWithValue("@str_responsible_of_project", Left(FortnoxDbItemData.ProjectLeader, 20))
						query.Parameters.AddWithValue("@str_note1", Left(FortnoxDbItemData.Comments, 60))
						query.Parameters.AddWithValue("@int_closed", closed)
						query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

						result = query.ExecuteNonQuery()
					End If

					' A result above 1 means the project code is duplicated for this company. It
					' is logged at Information level with the statement text.
					If result > 1 Then
						Serilog.Log.Information("WARNING! externalSyncImportFortnox3Projects: updatedRows = " & result & " on " & nxtSQL)
					End If

					processed += 1

				Next
			End If
		Loop While page < toSQLint(FortnoxDbItems.TotalPages)
		UpdateSyncTime(externalSyncConfig)

	End Sub


	''' <summary>
	''' Copies the currency codes from Fortnox into imported_currency. There is no paging and no
	''' modification filter, so every currency is requested on each run.
	''' </summary>
	Private Sub InvokeFortnox3CurrenciesImport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

		Dim lastSync As Date, isFullSync As Boolean, FortnoxDbConnector As CurrencyConnector
		Dim page, result As Integer
		Dim FortnoxDbItems As Currencies
		Dim nxtSQL As String = ""
		Dim FortnoxDbItemData As Currency

		SetConnectionCredentials(externalSyncConfig)

		isFullSync = (__global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync)
		lastSync = initSync(isFullSync, "imported_currency")
		FortnoxDbConnector = New CurrencyConnector()

		FortnoxDbConnector.RequestXml = True
		FortnoxDbConnector.ResponseXml = True

		' A single Find returns every currency. On error the routine exits without touching the
		' sync time.
		FortnoxDbItems = FortnoxDbConnector.Find()
		If FortnoxDbConnector.HasError = True Then
			Serilog.Log.Error("ERROR externalSyncImportFortnox3Currencies: " & FortnoxDbConnector.Error.Message)
			Exit Sub

		Else
			For Each FortnoxDbSubset As CurrencySubset In FortnoxDbItems.CurrencySubset
				FortnoxDbItemData = FortnoxDbConnector.[Get](FortnoxDbSubset.Code)
				If FortnoxDbConnector.HasError = True Then
					Serilog.Log.Information($"Fortnox Error on currency import: {FortnoxDbConnector.Error.Message} currency item: {FortnoxDbSubset.Code.ToString()}")
				Else
					result = 0

					nxtSQL = ""
					If isFullSync = False Then

						' Setting str_code to itself changes nothing but makes ExecuteNonQuery
						' report whether the code already exists. A result of 0 sends the currency
						' to the insert branch.
						nxtSQL = "update imported_currency" &
						" set" &
						" str_code = @str_code " &
						"where str_code = @code " &
						"and int_company = @int_company"

						query = New SqlCommand(nxtSQL, conn2)
						query.Parameters.AddWithValue("@str_code", Left(FortnoxDbItemData.Code, 4))
						' If coalesces a missing code to an empty string so the parameter is never
						' Nothing.
						query.Parameters.AddWithValue("@code", If(FortnoxDbItemData.Code, ""))
						query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

						result = query.ExecuteNonQuery()
					End If

					If result = 0 Then
						nxtSQL = "INSERT INTO imported_currency (str_code, int_company )" &
						" values" &
						" (@str_code," &
						" @int_company)"

						query = New SqlCommand(nxtSQL, conn2)
						query.Parameters.AddWithValue("@str_code", Left(FortnoxDbItemData.Code, 4))
						query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

						result = query.ExecuteNonQuery()
					End If

					If result > 1 Then
						Serilog.Log.Information("WARNING! externalSyncImportFortnox3Currencies: updatedRows = " & result & " on " & nxtSQL)
					End If

					' The sync time is updated after each currency that affected a row, rather
					' than once at the end, so the time is advanced even if a later currency
					' fails.
					If result > 0 Then
						UpdateSyncTime(externalSyncConfig)
					End If
				End If
			Next
		End If

	End Sub

	''' <summary>
	''' Pages through the chart of accounts and upserts each account by number and company. It
	''' stores the description, an inactive flag and the project and cost-centre permissions.
	''' </summary>
	Private Sub InvokeFortnox3AccountsImport(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)
		Dim lastSync As Date, isFullSync As Boolean, FortnoxDbConnector As AccountConnector
		Dim page, totalPages As Integer

		SetConnectionCredentials(externalSyncConfig)

		isFullSync = (__global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync)
		lastSync = initSync(isFullSync, "imported_account")
		FortnoxDbConnector = New AccountConnector()

		FortnoxDbConnector.RequestXml = True
		FortnoxDbConnector.ResponseXml = True

		' Only incremental runs send LastModified, so a full sync lists all accounts.
		If isFullSync = False Then
			FortnoxDbConnector.LastModified = ModiefiedTolerance(lastSync)
		End If

		Dim FortnoxDbItems As Accounts

		page = Nothing
		totalPages = Nothing
		Dim processed As Integer = Nothing
		Dim inserted As Integer = Nothing
		Dim updated As Integer = Nothing

		Dim result As Integer
		Dim closed As Integer
		Dim last_date As Date

		Do
			page = page + 1
			FortnoxDbConnector.Page = page

			FortnoxDbItems = FortnoxDbConnector.Find()
			' A list error exits before UpdateSyncTime, leaving the last sync time unchanged.
			If FortnoxDbConnector.HasError = True Then
				Serilog.Log.Error("ERROR externalSyncImportFortnox3Accounts: " & FortnoxDbConnector.Error.Message)
				Exit Sub

			Else
				totalPages = FortnoxDbItems.TotalResources

				For Each FortnoxDbSubset As AccountSubset In FortnoxDbItems.AccountSubset
					Dim FortnoxDbItemData As Account
					FortnoxDbItemData = FortnoxDbConnector.Get(FortnoxDbSubset.Number)

					If FortnoxDbConnector.HasError = True Then
						Serilog.Log.Information($"Fortnox Error on account import: {FortnoxDbConnector.Error.Message} account item: {FortnoxDbSubset.Number.ToString()}")
					Else
						result = 0
						Dim nxtSQL As String = ""
						' Only the exact string "true" counts as active and gives 0. Any other
						' value, including "True" or empty, gives 1.
						Dim inactive As Object = IIf(FortnoxDbItemData.Active = "true", 0, 1)
						Dim projectallowed = 0
						' The project setting is mapped as choice at posting to 0, allowed to 1
						' and not allowed to 2. A value outside these three keeps the default 0.
						Select Case FortnoxDbItemData.ProjectSettings
							Case Connectors.AccountConnector.ProjectSettingsValue.ChoiceCanBeMadeAtPostingTime
								projectallowed = 0
							Case Connectors.AccountConnector.ProjectSettingsValue.ProjectsAllowed
								projectallowed = 1
							Case Connectors.AccountConnector.ProjectSettingsValue.ProjectsNotAllowed
								projectallowed = 2
						End Select

						Dim profitcentreallowed = 0

						' Cost-centre settings use the same 0, 1 and 2 encoding as project
						' settings, again defaulting to 0 for any other value.
						Select Case FortnoxDbItemData.CostCenterSettings
							Case Connectors.AccountConnector.CostCenterSettingsValue.ChoiceCanBeMadeAtPostingTime
								profitcentreallowed = 0
							Case Connectors.AccountConnector.CostCenterSettingsValue.CostCenterAllowed
								profitcentreallowed = 1
							Case Connectors.AccountConnector.CostCenterSettingsValue.CostCenterNotAllowed
								profitcentreallowed = 2
						End Select


						Dim description As String = FortnoxDbItemData.Description
						If isFullSync = False Then

							nxtSQL = "update imported_account" &
							" set" &
							" str_text = @str_text, " &
							"int_inactive = @int_inactive, " &
							"int_projectallowed = @int_projectallowed, " &
							"int_profitcentreallowed = @int_profitcentreallowed " &
							"where str_number = @str_number " &
							"and int_company = @int_company"

							query = New SqlCommand(nxtSQL, conn2)
							' Descriptions longer than 255 characters are cut to their first 255.
							' Shorter ones pass through unchanged.
							query.Parameters.AddWithValue("@str_text", (If(description.Length > 255, description.Substring(0, 255), description)))
							query.Parameters.AddWithValue("@int_inactive", inactive)
							query.Parameters.AddWithValue("@int_projectallowed", projectallowed)
							query.Parameters.AddWithValue("@int_profitcentreallowed", profitcentreallowed)
							' The account number is matched and stored as at most 6 characters, so
							' the update key and the inserted key agree.
							query.Parameters.AddWithValue("@str_number", Left(FortnoxDbItemData.Number, 6))
							query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

							result = query.ExecuteNonQuery()

						End If

						' Inserts when no row was updated, which includes every account on a full
						' sync.
						If result = 0 Then

							'---------- Registering new data      ----------

							nxtSQL = "insert into imported_account" &
							" (str_number, str_text, int_inactive, int_projectallowed, int_profitcentreallowed, int_company )" &
							" values" &
							" (@str_number," &
							" @str_text," &
							" @int_inactive," &
							" @int_projectallowed," &
							" @int_profitcentreallowed," &
							" @int_company)"

							query = New SqlCommand(nxtSQL, conn2)
							query.Parameters.AddWithValue("@str_number", Left(FortnoxDbItemData.Number, 6))
							query.Parameters.AddWithValue("@str_text", (If(description.Length > 255, description.Substring(0, 255), description)))
							query.Parameters.AddWithValue("@int_inactive", inactive)
							query.Parameters.AddWithValue("@int_projectallowed", projectallowed)
							query.Parameters.AddWithValue("@int_profitcentreallowed", profitcentreallowed)
							query.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)

							result = query.ExecuteNonQuery()
						End If

						If result > 1 Then
							Serilog.Log.Information("WARNING! externalSyncImportFortnox3Accounts: updatedRows = " & result & " on " & nxtSQL)
						End If

						processed += 1
					End If
                Next

            End If

        Loop While page < toSQLint(FortnoxDbItems.TotalPages)
        ' Runs only after all pages were requested without a list error.
        UpdateSyncTime(externalSyncConfig)

	End Sub

End Module
