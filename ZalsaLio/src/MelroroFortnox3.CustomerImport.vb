' Pulls customers from Fortnox page by page and mirrors each into the imported_customer table
' through the shared conn2 connection. Credentials are set first, then a CustomerConnector lists
' one page at a time. Each listed customer is fetched again on its own, with retries, and written
' by an update keyed on customer number and company. An insert follows when the update is skipped
' or matches no row. AddFortnox3CustomerParameters builds one parameter set that both the update
' and the insert statements consume.
Imports System.Data.SqlClient
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Sort

Partial Module MelroroFortnox3


	''' <summary>Imports Fortnox3 customers</summary>
	Private Sub InvokeFortnox3CustomerImport(externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig)
		Dim customerPage As Customers

		' Must run before the connector is created, since every Find and Get below goes through
		' these credentials.
		SetConnectionCredentials(externalSyncConfig)

		' Read from the module-wide config rather than the parameter; a status of 2 selects a full
		' sync.
		Dim fullSync As Boolean = (MelroroCommon.__global__externalSyncConfig.Status = 2)
		Dim lastModified = initSync(fullSync, "imported_customer")
		Dim connector As New Connectors.CustomerConnector()

		' Use last modified?
		If fullSync = False Then
			' Only incremental runs filter by modification time; a full sync walks every customer.
			connector.LastModified = ModiefiedTolerance(lastModified)
		End If

		connector.RequestXml = True
		connector.ResponseXml = True
		connector.SortBy = 0
		connector.SortOrder = 0

		Dim page As Integer = 1
		Dim customerCount As Integer = 0

		Do
			connector.Page = page

			Try
				customerPage = connector.Find()
			Catch ex As System.IO.IOException
				Serilog.Log.Error(ex, ex.Message)
				' The import stops here, as it does on a connector error.
				Return
			End Try

			' A connector error on the page listing ends the whole import, not just this page.
			If connector.HasError = True Then
				Serilog.Log.Error("ERROR externalSyncImportFortnox3Customer: " & connector.Error.Message)
				Return
			End If

			Dim totalResources = customerPage.TotalResources

			' Counts failed Get attempts for the current customer and is reset after each one, so
			' retries never carry over between customers.
			Dim readCount = 0
			For Each item In customerPage.CustomerSubset

				' we need to fetch individual customer so we can fetch more data
				Dim fullCustomer As Customer = Nothing
				Dim gotData As Boolean = False
				' Retries only on exceptions. After the sixth exception readCount reaches 6, the
				' loop gives up, and fullCustomer stays Nothing, so nothing is written for that
				' customer.
				Do
					Try
						fullCustomer = connector.Get(item.CustomerNumber)
						If connector.HasError Then

							' Something went wrong, could be that the number is not found. Should be logged...
							Serilog.Log.Information(String.Format("{0}", connector.Error.Message))
							' Skips the database write, the count and the sync-time update for
							' this customer, and moves to the next listed item.
							Continue For

						Else
							Debug.Print(fullCustomer.Name)
						End If
						gotData = True
					Catch ex As Exception
						gotData = False
						readCount += 1
						If readCount > 5 Then
							gotData = True
							Serilog.Log.Error("ERROR: Exceded the number of tries getting customer " & item.CustomerNumber)
							Serilog.Log.Information("With exception message: " & ex.Message)
						End If
					End Try
				Loop Until gotData = True
				readCount = 0

				' Build service type
				Dim buildServiceType As Integer = 0
				' Stored as 1 or 0 in int_buildservice; a Nothing customer keeps 0.
				If Not fullCustomer Is Nothing AndAlso fullCustomer.VATType = Connectors.CustomerConnector.VATType.BYGG Then buildServiceType = 1

				' Business type
				Dim businessType As Integer = 0
				If Not fullCustomer Is Nothing AndAlso fullCustomer.Type = Connectors.CustomerConnector.Type.PRIVAT Then businessType = 1

				Dim updatedRows As Integer = 0
				If Not fullCustomer Is Nothing Then


					Dim sql As String = ""
					' A full sync never updates, so updatedRows stays 0 and every customer is
					' inserted.
					If fullSync = False Then
						' int_inactive is spliced in as a literal: Active "true" gives 0 and any
						' other value gives 1.
						sql = "update imported_customer set str_corporateno = @corporateno, str_assigner = @assigner, str_invoice_name = @invoice_name, str_invoice_address1 = @address1, str_invoice_address2 = @address2, str_invoice_postcode = @postcode, str_invoice_city = @city, str_invoice_phone = @phone, str_pricelist = @pricelist, str_invoice_fax = @fax, str_invoice_mobile = @mobile, str_invoice_email = @email, str_paycond = @paycond, int_buildservice = @buildservice, " &
								"int_private_customer = @private_customer, " &
								"dec_administration_fee = @administration_fee, " &
								"int_inactive = " & IIf(fullCustomer.Active = "true", 0, 1) & ", " &
								"time_modified = " & "getdate()" & ", " &
								"str_einvoice_id = @einvoice_id " &
								"where str_no = @no " &
								"and int_company = @company"
						Dim updateCmd As New SqlCommand(sql, conn2)
						AddFortnox3CustomerParameters(updateCmd, fullCustomer, buildServiceType, businessType)
						updatedRows = updateCmd.ExecuteNonQuery()
					End If

					' Zero rows means either a full sync or no existing row for this number and
					' company, so the customer is inserted as new.
					If updatedRows = 0 Then
						sql = "INSERT INTO imported_customer (int_company, str_no, str_corporateno, str_assigner, str_invoice_name, str_invoice_address1, str_invoice_address2, str_invoice_postcode, str_invoice_city, str_invoice_phone, str_pricelist, str_invoice_fax, str_invoice_mobile, str_invoice_email, int_private_customer, dec_administration_fee, int_buildservice, int_inactive, str_einvoice_id, time_created, time_modified, str_paycond) values (@company, @no, @corporateno, @assigner, @invoice_name, @address1, @address2, @postcode, @city, @phone, @pricelist, @fax, @mobile, @email, @private_customer, @administration_fee, @buildservice, " & IIf(fullCustomer.Active = "true", 0, 1) & ", @einvoice_id, " & "getdate(), " & "getdate(), @paycond)"
						Dim insertCmd As New SqlCommand(sql, conn2)
						AddFortnox3CustomerParameters(insertCmd, fullCustomer, buildServiceType, businessType)
						updatedRows = insertCmd.ExecuteNonQuery()
					End If

					' More than one affected row means duplicate number and company rows matched
					' the update; it is only logged, never corrected.
					If updatedRows > 1 Then
						Serilog.Log.Information("WARNING! externalSyncImportFortnox3Customer: updatedRows = " & updatedRows & " on " & sql)
					End If
				End If

				customerCount = customerCount + 1

				' Called for every customer that reaches this point, including ones whose fetch
				' gave up and wrote nothing.
				MelroroSyncHandler.UpdateSyncTime(externalSyncConfig)
			Next

			' With TotalPages 3, pages 1, 2 and 3 are read, and the loop stops once page becomes
			' 4.
			page += 1
		Loop While page <= toSQLint(customerPage.TotalPages)
	End Sub

	''' <summary>
	''' Adds every parameter that both the update and insert statements reference, cutting each
	''' string with Left so it fits its column length.
	''' </summary>
	Private Sub AddFortnox3CustomerParameters(cmd As SqlCommand, fullCustomer As Customer, buildServiceType As Integer, businessType As Integer)
		' Company comes from the module-wide config, so the same company applies to every row
		' written in this run.
		cmd.Parameters.AddWithValue("@company", toSQLint(__global__externalSyncConfig.Company))
		cmd.Parameters.AddWithValue("@no", Left(fullCustomer.CustomerNumber, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@corporateno", Left(fullCustomer.OrganisationNumber, 15))
		cmd.Parameters.AddWithValue("@assigner", Left(fullCustomer.Name, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@invoice_name", Left(fullCustomer.YourReference, 100))
		cmd.Parameters.AddWithValue("@address1", Left(fullCustomer.Address1, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@address2", Left(fullCustomer.Address2, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@postcode", Left(fullCustomer.ZipCode, 20))
		cmd.Parameters.AddWithValue("@city", Left(fullCustomer.City, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@phone", Left(fullCustomer.Phone1, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@pricelist", Left(fullCustomer.PriceList, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@fax", Left(fullCustomer.Fax, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@mobile", Left(fullCustomer.Phone2, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@email", Left(fullCustomer.EmailInvoice, 80))
		cmd.Parameters.AddWithValue("@paycond", Left(fullCustomer.TermsOfPayment, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@einvoice_id", Left(fullCustomer.GLN, FortnoxProjectLeaderMaxLength))
		cmd.Parameters.AddWithValue("@buildservice", toSQLint(buildServiceType))
		cmd.Parameters.AddWithValue("@private_customer", toSQLint(businessType))
		cmd.Parameters.AddWithValue("@administration_fee", toSQLdec(fullCustomer.InvoiceAdministrationFee))
	End Sub

End Module
