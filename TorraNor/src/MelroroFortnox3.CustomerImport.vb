' Pulls customers from the Fortnox customer connector one page at a time, sorted ascending by
' customer number, fetches each customer's full record, and writes it into the imported_customer
' table over conn2. On an incremental run, only customers changed since the last import time are
' requested, and each one is updated first, with an insert when no row matched. On a resync, the
' time filter is dropped and every record goes straight to insert. AddImportedCustomerParameters
' binds the parameter set shared by both statements. UpdateSyncTime runs only after every page
' finishes; a failed page fetch exits without recording it.
Imports System.IO
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports Serilog

Partial Module MelroroFortnox3

    ' ###################################################################################################################
    ' ### Import Fortnox3 customer data
    Private Sub InvokeFortnox3CustomerImport(ByVal externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)
        SetConnectionCredentials(externalSyncConfig)
        ' The status comes from the shared RekylCommon config, not the parameter, and it decides
        ' both whether results are time-filtered and whether an update is attempted before
        ' inserting.
        Dim databaseReset As Boolean = (RekylCommon.externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync)
        Dim initImportTime = initSync(databaseReset, "imported_customer")
        Dim customer As New CustomerConnector
        If Not databaseReset Then
            ' Only incremental runs filter by modification time; a resync requests every customer.
            customer.LastModified = ModiefiedTolerance(initImportTime)
        End If
        customer.RequestXml = True
        customer.ResponseXml = True
        ' A fixed ascending sort gives every page request the same ordering while paging through
        ' the results.
        customer.SortBy = Sort.By.Customer.CustomerNumber
        customer.SortOrder = Sort.Order.Ascending
        Dim currentPage = 1
        ' Counts each listed customer that reaches the end of the loop body, including one whose
        ' detail fetch gave up after retries.
        Dim numberOfCustomersImported As Integer = 0
        Dim customers As Entities.Customers = Nothing
        Do
            customer.Page = currentPage
            Try
                customers = customer.Find
            Catch ioEx As IOException
                ' Both early exits skip UpdateSyncTime, so the next run starts from the previous
                ' import time again.
                Log.[Error](ioEx, ioEx.Message)
                Exit Sub
            End Try
            If customer.HasError Then
                Log.[Error]("ERROR externalSyncImportFortnox3Customer: " & customer.Error.Message)
                Exit Sub
            End If
            Dim totalNumberOfCustomers = customers.TotalResources
            Dim numberOfTriesGettingCustomerDetails As Integer = 0
            For Each iCustomer In customers.CustomerSubset
                Dim customerFull As Entities.Customer = Nothing
                Dim doContinue As Boolean = False
                ' Only exceptions are retried. A connector error reported through HasError jumps
                ' to the next customer with Continue For, skipping the write and the imported
                ' count.
                Do Until doContinue = True
                    Try
                        customerFull = customer.Get(iCustomer.CustomerNumber)
                        If customer.HasError Then
                            Log.Information($"{customer.Error.Message}")
                            Continue For
                        Else
                            doContinue = True
                        End If
                    Catch ex As Exception
                        doContinue = False
                        numberOfTriesGettingCustomerDetails += 1
                        ' The sixth failure ends the retries with customerFull still Nothing. That
                        ' customer gets no database write but is still counted.
                        If numberOfTriesGettingCustomerDetails > 5 Then
                            doContinue = True
                            Log.[Error]("ERROR: Exceded the number of tries getting customer " & iCustomer.CustomerNumber)
                            Log.Information("With exception message: " & ex.Message)
                        End If
                    End Try
                Loop
                numberOfTriesGettingCustomerDetails = 0
                Dim pricePerQuantity = 0
                ' The reverse-VAT flag is stored in int_buildservice. For example, VATType
                ' SEREVERSEDVAT gives @buildService = 1, and any other VAT type gives 0.
                If customerFull IsNot Nothing AndAlso customerFull.VATType = CustomerConnector.VATType.SEREVERSEDVAT Then
                    pricePerQuantity = 1
                End If
                Dim privatePerson = 0
                ' A PRIVATE customer type gives int_private_customer = 1; otherwise it is 0.
                If customerFull IsNot Nothing AndAlso customerFull.Type = CustomerConnector.Type.PRIVATE Then
                    privatePerson = 1
                End If
                Dim updateSQL = ""
                Dim updatedRows = 0
                If customerFull IsNot Nothing Then
                    If Not databaseReset Then
                        ' Rows are matched on customer number and company. int_inactive is written
                        ' as a literal: Active equal to "true" gives 0, any other value gives 1.
                        ' time_modified is set to the server's getdate().
                        updateSQL = "update imported_customer" & " set str_corporateno = @corporateno," & " str_assigner = @assigner," & " str_invoice_name = @invoiceName," & " str_invoice_address1 = @address1," & " str_invoice_address2 = @address2," & " str_invoice_postcode = @postcode," & " str_invoice_city = @city," & " str_invoice_phone = @phone," & " str_pricelist = @pricelist," & " str_invoice_fax = @fax," & " str_invoice_mobile = @mobile," & " str_invoice_email = @email," & " str_paycond = @paycond," & " int_buildservice = @buildService," & " int_private_customer = @privateCustomer," & " dec_administration_fee = @administrationFee," & " int_inactive = " & IIf(customerFull.Active = "true", 0, 1) & ", " & " time_modified = " & "getdate()" & ", " & " str_einvoice_id = @einvoiceId " & "where str_no = @no " & "and int_company = @company"
                        Dim updateCommand As New SqlClient.SqlCommand(updateSQL, conn2)
                        AddImportedCustomerParameters(updateCommand, customerFull, pricePerQuantity, privatePerson)
                        updatedRows = updateCommand.ExecuteNonQuery()
                    End If
                    ' On a resync no update ran, so updatedRows is still 0 and every fetched
                    ' customer is inserted; on an incremental run, an insert happens only when the
                    ' update matched no row.
                    If updatedRows = 0 Then
                        updateSQL = "INSERT INTO imported_customer " & "(int_company, str_no, str_corporateno, str_assigner, str_invoice_name, str_invoice_address1, str_invoice_address2, str_invoice_postcode, str_invoice_city, str_invoice_phone, str_pricelist, str_invoice_fax, str_invoice_mobile, str_invoice_email, int_private_customer, dec_administration_fee, int_buildservice, int_inactive, str_einvoice_id, time_created, time_modified, str_paycond) " & "values (" & "@company, " & "@no, " & "@corporateno, " & "@assigner, " & "@invoiceName, " & "@address1, " & "@address2, " & "@postcode, " & "@city, " & "@phone, " & "@pricelist, " & "@fax, " & "@mobile, " & "@email, " & "@privateCustomer, " & "@administrationFee, " & "@buildService, " & IIf(customerFull.Active = "true", 0, 1) & ", " & "@einvoiceId, " & "getdate(), " & "getdate(), " & "@paycond)"
                        Dim insertCommand As New SqlClient.SqlCommand(updateSQL, conn2)
                        AddImportedCustomerParameters(insertCommand, customerFull, pricePerQuantity, privatePerson)
                        updatedRows = insertCommand.ExecuteNonQuery()
                    End If
                    ' More than one affected row means several imported_customer rows share this
                    ' number and company; this is only logged, and processing continues.
                    If updatedRows > 1 Then
                        Log.Information("WARNING! externalSyncImportFortnox3Customer: updatedRows = " & updatedRows & " on " & updateSQL)
                    End If
                End If
                numberOfCustomersImported += 1
            Next
            currentPage += 1
        Loop While customers Is Nothing OrElse currentPage <= toSQLint(customers.TotalPages)
        UpdateSyncTime(externalSyncConfig)
    End Sub

    ''' <summary>
    ''' Binds every parameter used by both the update and the insert, so the two statements must
    ''' keep using these names. Each string is cut with Left to fit its column: most to
    ''' FortnoxProjectLeaderMaxLength, the organisation number to 15, the invoice name to 100, the
    ''' zip code to 20 and the invoice email to 80.
    ''' </summary>
    Private Sub AddImportedCustomerParameters(ByVal command As SqlClient.SqlCommand, ByVal customerFull As Entities.Customer, ByVal pricePerQuantity As Integer, ByVal privatePerson As Integer)
        ' The company comes from the shared config, so every row written in a run belongs to that
        ' company.
        command.Parameters.AddWithValue("@company", toSQLint(RekylCommon.externalSyncConfig.Company))
        command.Parameters.AddWithValue("@no", Left(customerFull.CustomerNumber, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@corporateno", Left(customerFull.OrganisationNumber, 15))
        command.Parameters.AddWithValue("@assigner", Left(customerFull.Name, FortnoxProjectLeaderMaxLength))
        ' The invoice name column takes YourReference, while the assigner column above takes the
        ' customer's Name.
        command.Parameters.AddWithValue("@invoiceName", Left(customerFull.YourReference, 100))
        command.Parameters.AddWithValue("@address1", Left(customerFull.Address1, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@address2", Left(customerFull.Address2, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@postcode", Left(customerFull.ZipCode, 20))
        command.Parameters.AddWithValue("@city", Left(customerFull.City, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@phone", Left(customerFull.Phone1, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@pricelist", Left(customerFull.PriceList, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@fax", Left(customerFull.Fax, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@mobile", Left(customerFull.Phone2, FortnoxProjectLeaderMaxLength))
        command.Parameters.AddWithValue("@email", Left(customerFull.EmailInvoice, 80))
        command.Parameters.AddWithValue("@paycond", Left(customerFull.TermsOfPayment, FortnoxProjectLeaderMaxLength))
        ' The two flags computed by the caller are passed through toSQLint, and the administration
        ' fee goes through toSQLdec.
        command.Parameters.AddWithValue("@buildService", toSQLint(pricePerQuantity))
        command.Parameters.AddWithValue("@privateCustomer", toSQLint(privatePerson))
        command.Parameters.AddWithValue("@administrationFee", toSQLdec(customerFull.InvoiceAdministrationFee))
        command.Parameters.AddWithValue("@einvoiceId", Left(customerFull.GLN, FortnoxProjectLeaderMaxLength))
    End Sub

End Module
