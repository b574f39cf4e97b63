' Creates a customer in Fortnox from the current sync row and records the result locally.
' ExportCustomer reads the module-level row rs2, whose str_data fields (read through nodeContent)
' fill an Entities.Customer. CustomerConnector.Create sends it, and the returned customer is
' copied into imported_customer. Its customer number is then written back to external_sync, and it
' is linked to a CRM record when one is given. A list of "Label: value" lines is built alongside,
' and ends up either in the returned debug text or in the thrown error message. The method also
' relies on the module-level conn3, query and __global__externalSyncConfig.
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports Serilog
Imports System.Data.SqlClient
Imports System.Text.Json

Partial Module MelroroFortnox3
    Private Function ExportCustomer(ByVal externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig, ByVal str_debugdata As String) As String
        ' Credentials come from the module-level __global__externalSyncConfig. The
        ' externalSyncConfig parameter is only passed on to HandleSynkException.
        SetConnectionCredentials(__global__externalSyncConfig)
        If sync_debug = True Then
            Log.Information("Entry type is CUSTOMER")
        End If

        ' A task value of 1 means the row asks for no customer creation, so the incoming debug
        ' text goes back unchanged and nothing is sent or stored.
        If rs2.Item("int_task") = 1 Then
            If sync_debug = True Then
                Log.Information("Customers are only inserted")
            End If
            Return str_debugdata
        End If

        Dim str_updateid As String = If(IsDBNull(rs2.Item("str_updateid")), "", rs2.Item("str_updateid"))

        Dim customerLogList As New List(Of String)

        Dim customerConnector As New CustomerConnector()
        customerConnector.RequestXml = True
        customerConnector.ResponseXml = True

        Dim invoiceEmail = nodeContent(rs2.Item("str_data"), "str_invoice_email", "")
        Dim customerInvoiceEmail As String
        If invoiceEmail IsNot Nothing Then
            customerInvoiceEmail = invoiceEmail.ToString().Replace(" ", "")
        Else
            customerInvoiceEmail = ""
        End If

        Dim customerHasCrmId As Boolean = False
        ' Only the presence of a CRM id matters until the end of the method, where it decides
        ' whether the new customer number is linked back to the CRM record.
        Dim customerCrmId As String = nodeContent(rs2.Item("str_data"), "int_crm", "")
        If Not String.IsNullOrEmpty(customerCrmId) Then
            customerHasCrmId = True
        End If

        Dim customer As New Entities.Customer()
        ' Name
        customer.Name = nodeContent(rs2.Item("str_data"), "str_assigner", "")
        ' Each field assignment is paired with a log line. The list becomes the debug text on
        ' success and the error text if Create throws, so a new field should add both.
        customerLogList.Add("Name: " & nodeContent(rs2.Item("str_data"), "str_assigner", ""))

        ' Address1
        customer.Address1 = nodeContent(rs2.Item("str_data"), "str_invoice_address1", "")
        customerLogList.Add("Address1: " & nodeContent(rs2.Item("str_data"), "str_invoice_address1", ""))

        ' Address2
        customer.Address2 = nodeContent(rs2.Item("str_data"), "str_invoice_address2", "")
        customerLogList.Add("Address2: " & nodeContent(rs2.Item("str_data"), "str_invoice_address2", ""))

        ' ZipCode
        customer.ZipCode = nodeContent(rs2.Item("str_data"), "str_invoice_postcode", "")
        customerLogList.Add("ZipCode: " & nodeContent(rs2.Item("str_data"), "str_invoice_postcode", ""))

        ' City
        customer.City = nodeContent(rs2.Item("str_data"), "str_invoice_city", "")
        customerLogList.Add("City: " & nodeContent(rs2.Item("str_data"), "str_invoice_city", ""))

        ' OrganisationNumber
        customer.OrganisationNumber = nodeContent(rs2.Item("str_data"), "str_corporateno", "")
        customerLogList.Add("OrganisationNumber: " & nodeContent(rs2.Item("str_data"), "str_corporateno", ""))

        ' Phone1 / Phone2
        customer.Phone1 = nodeContent(rs2.Item("str_data"), "str_invoice_phone", "")
        customerLogList.Add("Phone1: " & nodeContent(rs2.Item("str_data"), "str_invoice_phone", ""))

        customer.Phone2 = nodeContent(rs2.Item("str_data"), "str_invoice_mobile", "")
        customerLogList.Add("Phone2: " & nodeContent(rs2.Item("str_data"), "str_invoice_mobile", ""))

        ' EmailInvoice
        customer.EmailInvoice = customerInvoiceEmail
        customerLogList.Add("EmailInvoice: " & customerInvoiceEmail)

        ' CountryCode
        customer.CountryCode = "SE"  ' Landskod
        ' The country code is fixed to SE for every exported customer, whatever the address fields
        ' hold.
        customerLogList.Add("CountryCode: SE")


        ' TermsOfPayment = Betalningsvillkor
        customer.TermsOfPayment = nodeContent(rs2.Item("str_data"), "str_paycond", "30")
        ' When str_paycond is missing, the terms of payment default to "30".
        customerLogList.Add("TermsOfPayment: " & nodeContent(rs2.Item("str_data"), "str_paycond", "30"))

        ' Only the exact text "1" selects reverse-charge VAT. Any other value, including empty,
        ' gives ordinary Swedish VAT. The choice is mapped back to 0/1 for int_buildservice after
        ' creation.
        If nodeContent(rs2.Item("str_data"), "int_buildservice", "") = "1" Then
            customer.VATType = CustomerConnector.VATType.SEREVERSEDVAT
            customerLogList.Add("VATType: SEREVERSEDVAT")
        Else
            customer.VATType = CustomerConnector.VATType.SEVAT
            customerLogList.Add("VATType: SEVAT")
        End If

        ' With no invoice email, invoices are set to print delivery. Otherwise the delivery type
        ' is left as the entity already holds it.
        If String.IsNullOrEmpty(customer.EmailInvoice) Then
            customer.DefaultDeliveryTypes.Invoice = CustomerConnector.DefaultInvoiceDeliveryType.Print
        End If

        customerLogList.Add("DefaultInvoiceDeliveryType: " & customer.DefaultDeliveryTypes.Invoice)

        Dim privateCustomerString = nodeContent(rs2.Item("str_data"), "int_private_customer", "")
        Dim privateCustomer As Boolean = False
        ' As with VAT, only "1" marks a private customer. That also skips the VAT number step
        ' below.
        If nodeContent(rs2.Item("str_data"), "int_private_customer", "") = "1" Then
            customer.Type = CustomerConnector.Type.PRIVATE
            customerLogList.Add("Type: PRIVATE")
            privateCustomer = True
        Else
            customer.Type = CustomerConnector.Type.COMPANY
            customerLogList.Add("Type: COMPANY")
            privateCustomer = False
        End If

        'PriceList = Prislista
        customer.PriceList = nodeContent(rs2.Item("str_data"), "str_pricelist", "")
        customerLogList.Add("PriceList: " & nodeContent(rs2.Item("str_data"), "str_pricelist", ""))

        'EinvoiceID
        Dim einvoiceId = nodeContent(rs2.Item("str_data"), "str_einvoice_id", "")
        ' After spaces are stripped, the e-invoice id is kept as GLN only if it parses as a Long.
        ' For example, "7350 0000 00000" becomes "7350000000000" and is kept, while "AB-123" gives
        ' an empty GLN.
        If einvoiceId IsNot Nothing Then
            Dim einvoiceIdText As String = einvoiceId.ToString().Replace(" ", "")
            Dim number As Long
            If Long.TryParse(einvoiceIdText, number) Then
                customer.GLN = einvoiceIdText
                customerLogList.Add("GLN: " & einvoiceIdText)
            Else
                customer.GLN = ""
                customerLogList.Add("GLN: ")
            End If
        Else
            customer.GLN = ""
        End If

        If Not privateCustomer Then
            ' A VAT number is only built for company customers whose numbers(...) result is
            ' exactly ten characters long. For example, "5566778899" gives "SE556677889901".
            ' Otherwise VATNumber is left unset.
            If Len(numbers(nodeContent(rs2.Item("str_data"), "str_corporateno", ""))) = 10 Then
                Dim vatNumber = "SE" & numbers(nodeContent(rs2.Item("str_data"), "str_corporateno", "")) & "01"
                customer.VATNumber = vatNumber
                customerLogList.Add("VATNumber: " & vatNumber)
            End If

        End If

        ' Declared As Object, so the later reads of VATType, Type, Active, CustomerNumber and the
        ' other members are resolved at run time.
        Dim createdFortnoxCustomer As Object

        Try

            createdFortnoxCustomer = customerConnector.Create(customer)
            ' The cast to Entities.Customer is only for serialization. The response JSON is added
            ' to the log list, and a failure here falls into the same catch as Create.
            Dim createdFortnoxCustomerJson = JsonSerializer.Serialize(CType(createdFortnoxCustomer, Entities.Customer))

            customerLogList.Add($"Received: {createdFortnoxCustomerJson}")
        Catch ex As Exception
            ' The error text carries every logged field value, so the failing payload can be seen
            ' in the sync error handling.
            Dim errorMessage = $"Error on Create - externalSyncObjecttypeCustomer: {Join(customerLogList.ToArray(), ControlChars.NewLine)}"
            HandleSynkException(externalSyncConfig, errorMessage)
            ' The original exception is kept as the inner exception, so its details are not lost
            ' when the caller catches this one.
            Throw New Exception(errorMessage, ex)
        End Try

        If customerConnector.HasError Then
            ' A connector-reported error is handled like a thrown one: it is passed to
            ' HandleSynkException and then raised, so no local rows are written.
            Dim str_error As String = "ERROR FN3 project insert/update with code " & customerConnector.Error.Code.ToString & ": " & customerConnector.Error.Message.ToString

            HandleSynkException(externalSyncConfig, str_error)

            Throw New Exception(str_error)
        Else
            'We write additonal information to the debug field
            str_debugdata = str_debugdata & Join(customerLogList.ToArray(), ControlChars.NewLine)

            ' The returned customer's enum values are turned into 0/1 flags for int_buildservice
            ' and int_private_customer, so the stored row reflects what Fortnox holds, not what
            ' was sent.
            Dim VATType As Integer = 0
            If createdFortnoxCustomer.VATType = CustomerConnector.VATType.SEREVERSEDVAT Then
                VATType = 1
            End If
            Dim CustomerType As Integer = 0
            If createdFortnoxCustomer.Type = CustomerConnector.Type.PRIVATE Then
                CustomerType = 1
            End If

            ' int_inactive is put directly into the SQL text rather than passed as a parameter. It
            ' is 0 only when Active equals the string "true", and 1 for anything else. Both time
            ' columns take the database server's current time.
            Dim query_select As String = "INSERT INTO imported_customer (int_company, str_no, str_corporateno, str_assigner, str_invoice_name, str_invoice_address1, str_invoice_address2, str_invoice_postcode, str_invoice_city, str_invoice_phone, str_pricelist, str_invoice_fax, str_invoice_mobile, str_invoice_email, int_private_customer, dec_administration_fee, int_buildservice, int_inactive, str_einvoice_id, time_created, time_modified, str_paycond) values (@int_company, @str_no, @str_corporateno, @str_assigner, @str_invoice_name, @str_invoice_address1, @str_invoice_address2, @str_invoice_postcode, @str_invoice_city, @str_invoice_phone, @str_pricelist, @str_invoice_fax, @str_invoice_mobile, @str_invoice_email, @int_private_customer, @dec_administration_fee, @int_buildservice, " & IIf(createdFortnoxCustomer.Active = "true", 0, 1) & ", @str_einvoice_id, " & "getdate(), " & "getdate(), @str_paycond)"
            Try
                query = New SqlCommand(query_select, conn3)
                query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                ' Left cuts each value to the width used for that column. Most use
                ' FortnoxProjectLeaderMaxLength, while organisation number, postcode, invoice name
                ' and email have fixed limits.
                query.Parameters.AddWithValue("@str_no", Left(CStr(createdFortnoxCustomer.CustomerNumber), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_corporateno", Left(CStr(createdFortnoxCustomer.OrganisationNumber), 15))
                query.Parameters.AddWithValue("@str_assigner", Left(CStr(createdFortnoxCustomer.Name), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_invoice_name", Left(CStr(createdFortnoxCustomer.YourReference), 100))
                query.Parameters.AddWithValue("@str_invoice_address1", Left(CStr(createdFortnoxCustomer.Address1), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_invoice_address2", Left(CStr(createdFortnoxCustomer.Address2), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_invoice_postcode", Left(CStr(createdFortnoxCustomer.ZipCode), 20))
                query.Parameters.AddWithValue("@str_invoice_city", Left(CStr(createdFortnoxCustomer.City), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_invoice_phone", Left(CStr(createdFortnoxCustomer.Phone1), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_pricelist", Left(CStr(createdFortnoxCustomer.PriceList), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_invoice_fax", Left(CStr(createdFortnoxCustomer.Fax), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_invoice_mobile", Left(CStr(createdFortnoxCustomer.Phone2), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_invoice_email", Left(CStr(createdFortnoxCustomer.EmailInvoice), 80))
                query.Parameters.AddWithValue("@int_private_customer", CustomerType)
                query.Parameters.AddWithValue("@dec_administration_fee", toSQLdec(createdFortnoxCustomer.InvoiceAdministrationFee))
                query.Parameters.AddWithValue("@int_buildservice", VATType)
                query.Parameters.AddWithValue("@str_einvoice_id", Left(CStr(createdFortnoxCustomer.GLN), FortnoxProjectLeaderMaxLength))
                query.Parameters.AddWithValue("@str_paycond", Left(CStr(createdFortnoxCustomer.TermsOfPayment), FortnoxProjectLeaderMaxLength))
                ' A failed insert is only logged. The method still goes on to update external_sync
                ' and returns as a success.
                Dim rs10 As Integer = query.ExecuteNonQuery()
            Catch ex As Exception
                ' Failed instert new imported_customer
                Log.Error(ex, "Failed instert new imported_customer {customer}", createdFortnoxCustomer.Name)
            End Try

            ' Store the str_updateid on external_sync
            Try
                ' Saves the new Fortnox customer number as the row's update id, using the same
                ' shared conn3 and query objects as the insert.
                Dim update_query As String = "update external_sync set str_updateid = @str_updateid where id = @id"
                query = New SqlCommand(update_query, conn3)
                ' The binary If turns a Nothing customer number into an empty string before it is
                ' stored.
                query.Parameters.AddWithValue("@str_updateid", If(CStr(createdFortnoxCustomer.CustomerNumber), ""))
                query.Parameters.AddWithValue("@id", rs2.Item("id"))
                Dim rs11 As Integer = query.ExecuteNonQuery()
            Catch ex As Exception
                ' Like the insert, a failure here is logged and does not stop the export.
                Log.Error(ex, "Failed to write str_updateid to database.")
            End Try

            'Connect customer number to crm record
            If customerHasCrmId AndAlso AddEconomyCustomerConnectionToCrm(customerCrmId, createdFortnoxCustomer.CustomerNumber) Then
                ' Reached only when a CRM id was present and AddEconomyCustomerConnectionToCrm
                ' returned True. A False result adds nothing and raises nothing.
                str_debugdata = str_debugdata & $"{ControlChars.NewLine} Connection added to crm : {customerCrmId}"
            End If

            ' The result is the incoming debug text followed by the field log lines and, if
            ' linked, the CRM line.
            Return str_debugdata
        End If
    End Function
End Module
