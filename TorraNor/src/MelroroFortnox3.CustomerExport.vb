' Sends one queued customer record to the external accounting API's customer connector and mirrors
' the result in the local database. ExportCustomer reads the fields from the current row rs2,
' builds a Customer entity, creates it through CustomerConnector, then inserts a copy into
' imported_customer and writes the returned customer number back to external_sync. When the record
' carries a CRM id, AddEconomyCustomerConnectionToCrm then stores that number on the CRM row. Both
' methods use rs2, conn3 and query, which are declared outside these methods, and credentials must
' be set before the connector is used.
Imports AdkNet4Wrapper
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Path
Imports System.Net.Mail
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Web
Imports MimeKit
Imports MimeKit.Utils
Imports Newtonsoft.Json
Imports ZalsaLio.Core.Types.Domain
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports Serilog

Partial Module MelroroFortnox3
    ''' <summary>
    ''' Returns str_debugdata with the submitted field values appended. API failures are passed to
    ''' HandleSynkException and rethrown, while local database failures are only logged.
    ''' </summary>
    Private Function ExportCustomer(ByVal externalSyncConfig As ExternalSyncConfig, ByVal str_debugdata As String) As String

        ' Credentials come from RekylCommon.externalSyncConfig and are set before the connector
        ' below is created and used.
        SetConnectionCredentials(RekylCommon.externalSyncConfig)
        '***************************************'
        '****** INSERT- OR UPDATE CUSTOMER *****'
        '***************************************'
        If sync_debug Then Log.Information("Entry type is CUSTOMER")

        ' A task value of 1 leaves the record unsent and returns the debug text unchanged. Every
        ' other value, including update tasks, goes through a Create call below.
        If rs2("int_task") = 1 Then
            If sync_debug Then Log.Information("Customers are only inserted")
            Return str_debugdata 'Exit function ********************************************************************

        Else
            ' Read from the row but not used further in this method.
            Dim str_updateid As String = If(IsDBNull(rs2("str_updateid")), "", rs2("str_updateid"))
            ' Collects one "Field: value" line per mapped property, so the same text can serve
            ' both the error message and the returned debug data.
            Dim debugLogLines As List(Of String) = New List(Of String)()

            Dim facade = New CustomerConnector()
            facade.RequestXml = True
            facade.ResponseXml = True

            Dim obj As Object = nodeContent(rs2("str_data"), "str_invoice_email", "")
            Dim str_invoice_email As String
            If obj Is Nothing Then
                str_invoice_email = ""
            Else
                str_invoice_email = obj.ToString().Replace(" ", "")
            End If

            ' A non-empty int_crm marks the record for linking to a CRM row once the customer
            ' number is known.
            Dim creatingOrLinkingCrmObject = False
            Dim crmObjectId = CType(nodeContent(rs2("str_data"), "int_crm", ""), String)
            If Not String.IsNullOrEmpty(crmObjectId) Then
                creatingOrLinkingCrmObject = True
            End If

            Dim externalSyncObjecttypeCustomer = New ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.Customer With {
                .Name = CType(nodeContent(rs2("str_data"), "str_assigner", ""), String)
            }
            debugLogLines.Add("Name: " & nodeContent(rs2("str_data"), "str_assigner", ""))

            externalSyncObjecttypeCustomer.Address1 = CType(nodeContent(rs2("str_data"), "str_invoice_address1", ""), String)
            debugLogLines.Add("Address1: " & nodeContent(rs2("str_data"), "str_invoice_address1", ""))

            externalSyncObjecttypeCustomer.Address2 = CType(nodeContent(rs2("str_data"), "str_invoice_address2", ""), String)
            debugLogLines.Add("Address2: " & nodeContent(rs2("str_data"), "str_invoice_address2", ""))

            externalSyncObjecttypeCustomer.ZipCode = CType(nodeContent(rs2("str_data"), "str_invoice_postcode", ""), String)
            debugLogLines.Add("ZipCode: " & nodeContent(rs2("str_data"), "str_invoice_postcode", ""))

            externalSyncObjecttypeCustomer.City = CType(nodeContent(rs2("str_data"), "str_invoice_city", ""), String)
            debugLogLines.Add("City: " & nodeContent(rs2("str_data"), "str_invoice_city", ""))

            externalSyncObjecttypeCustomer.OrganisationNumber = CType(nodeContent(rs2("str_data"), "str_corporateno", ""), String)
            debugLogLines.Add("OrganisationNumber: " & nodeContent(rs2("str_data"), "str_corporateno", ""))

            externalSyncObjecttypeCustomer.Phone1 = CType(nodeContent(rs2("str_data"), "str_invoice_phone", ""), String)
            debugLogLines.Add("Phone1: " & nodeContent(rs2("str_data"), "str_invoice_phone", ""))

            externalSyncObjecttypeCustomer.Phone2 = CType(nodeContent(rs2("str_data"), "str_invoice_mobile", ""), String)
            debugLogLines.Add("Phone2: " & nodeContent(rs2("str_data"), "str_invoice_mobile", ""))

            externalSyncObjecttypeCustomer.EmailInvoice = str_invoice_email
            debugLogLines.Add("EmailInvoice: " & str_invoice_email)

            ' The country is fixed to "SE" for every exported customer, whatever the source data
            ' holds.
            externalSyncObjecttypeCustomer.CountryCode = "SE"
            debugLogLines.Add("CountryCode: SE")

            ' Unlike the other fields, the payment terms are read with "30" as the third argument
            ' instead of an empty string.
            externalSyncObjecttypeCustomer.TermsOfPayment = CType(nodeContent(rs2("str_data"), "str_paycond", "30"), String)
            debugLogLines.Add("TermsOfPayment: " & nodeContent(rs2("str_data"), "str_paycond", "30"))

            ' Only the exact string "1" selects reversed VAT. Any other value, including an empty
            ' one, gives standard VAT.
            If nodeContent(rs2("str_data"), "int_buildservice", "") = "1" Then
                externalSyncObjecttypeCustomer.VATType = CustomerConnector.VATType.SEREVERSEDVAT
                debugLogLines.Add("VATType: SEREVERSEDVAT")
            Else
                externalSyncObjecttypeCustomer.VATType = CustomerConnector.VATType.SEVAT
                debugLogLines.Add("VATType: SEVAT")
            End If

            ' With no invoice email the invoice delivery type is set to Print. Otherwise the
            ' entity's own value is kept, and the next line logs whichever value results.
            If String.IsNullOrEmpty(externalSyncObjecttypeCustomer.EmailInvoice) Then
                externalSyncObjecttypeCustomer.DefaultDeliveryTypes.Invoice = (CustomerConnector.DefaultInvoiceDeliveryType.Print)
            End If
            debugLogLines.Add("DefaultInvoiceDeliveryType: " & externalSyncObjecttypeCustomer.DefaultDeliveryTypes.Invoice)

            Dim isPrivateCustomer = False

            If nodeContent(rs2("str_data"), "int_private_customer", "") = "1" Then 'Private=0  Company=1 from the Fortnox enum
                externalSyncObjecttypeCustomer.Type = CustomerConnector.Type.PRIVATE
                debugLogLines.Add("Type: PRIVATE")
                isPrivateCustomer = True
            Else
                externalSyncObjecttypeCustomer.Type = CustomerConnector.Type.COMPANY
                debugLogLines.Add("Type: COMPANY")
                isPrivateCustomer = False
            End If


            externalSyncObjecttypeCustomer.PriceList = CType(nodeContent(rs2("str_data"), "str_pricelist", ""), String)
            debugLogLines.Add("PriceList: " & nodeContent(rs2("str_data"), "str_pricelist", ""))

            ' When nodeContent returns Nothing, the GLN is set to empty and no log line is added.
            Dim obj2 As Object = nodeContent(rs2("str_data"), "str_einvoice_id", "")
            If obj2 IsNot Nothing Then
                Dim stringGLN As String = obj2.ToString().Replace(" ", "")
                Dim GLNInt As Long
                ' The GLN is kept only if it parses as an Int64 after spaces are removed, so "123
                ' 456" is sent as "123456" and "ABC" is sent as empty.
                If Int64.TryParse(stringGLN, GLNInt) Then
                    externalSyncObjecttypeCustomer.GLN = stringGLN
                    debugLogLines.Add("GLN: " & stringGLN)
                Else
                    externalSyncObjecttypeCustomer.GLN = ""
                    debugLogLines.Add("GLN: ")
                End If
            Else
                externalSyncObjecttypeCustomer.GLN = ""
            End If

            ' A VAT number is built only for companies whose corporate number, after numbers(),
            ' has length 10. For example, "5566778899" gives "SE556677889901". Private customers
            ' and any other length leave VATNumber unset.
            If Not isPrivateCustomer AndAlso Len(numbers(nodeContent(rs2("str_data"), "str_corporateno", ""))) = 10 Then
                Dim customerVATNumber = "SE" & numbers(nodeContent(rs2("str_data"), "str_corporateno", "")) & "01"
                externalSyncObjecttypeCustomer.VATNumber = customerVATNumber
                debugLogLines.Add("VATNumber: " & customerVATNumber)
            End If

            Dim returnedExternalSyncObjecttypeCustomer As Object
            Try
                ' The returned entity, not the submitted one, supplies every value written locally
                ' below, including the assigned CustomerNumber.
                returnedExternalSyncObjecttypeCustomer = facade.Create(externalSyncObjecttypeCustomer)
                Dim externalSyncObjecttypeCustomerJson As String = System.Text.Json.JsonSerializer.Serialize(Of ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.Customer)(returnedExternalSyncObjecttypeCustomer)
                debugLogLines.Add($"Received: {externalSyncObjecttypeCustomerJson}")
            Catch ex As Exception
                ' The error text carries every field line gathered so far, so the failed payload
                ' can be seen in the handler's output. The original exception is kept as the inner
                ' exception.
                Dim errorMsg = $"Error on Create - externalSyncObjecttypeCustomer: {Join(debugLogLines.ToArray(), vbCrLf)}"
                HandleSynkException(externalSyncConfig, errorMsg)
                Throw New Exception(errorMsg, ex)
            End Try

            ' Errors the connector reports without throwing are checked here as well, and they
            ' also stop the method before anything is written locally.
            If facade.HasError Then
                Dim str_errMsg = "ERROR FN3 project insert/update with code " & facade.Error.Code.ToString() & ": " & facade.Error.Message.ToString()
                HandleSynkException(externalSyncConfig, str_errMsg)
                Throw New Exception(str_errMsg)
            End If
            ' Debug lines join the returned text only after the create has succeeded.
            str_debugdata &= Join(debugLogLines.ToArray(), vbCrLf)

            ' Both flags come from the customer as returned. Reversed VAT is stored as
            ' int_buildservice = 1 and a private customer as int_private_customer = 1, mirroring
            ' how they were read on input.
            Dim int_vattyp = 0
            If returnedExternalSyncObjecttypeCustomer.VATType = CustomerConnector.VATType.SEREVERSEDVAT Then
                int_vattyp = 1
            End If

            Dim int_export_customer = 0
            If returnedExternalSyncObjecttypeCustomer.Type = CustomerConnector.Type.PRIVATE Then
                int_export_customer = 1
            End If

            ' Each text value is cut with Left to its column limit: 15 for the corporate number,
            ' 100 for the reference, 20 for the postcode, 80 for the email, and
            ' FortnoxProjectLeaderMaxLength otherwise. int_inactive is 0 only when Active equals
            ' "true", and both timestamps come from the server's getdate().
            Dim sql_Sbmc As Object = "INSERT INTO imported_customer (int_company, str_no, str_corporateno, str_assigner, str_invoice_name, str_invoice_address1, str_invoice_address2, str_invoice_postcode, str_invoice_city, str_invoice_phone, str_pricelist, str_invoice_fax, str_invoice_mobile, str_invoice_email, int_private_customer, dec_administration_fee, int_buildservice, int_inactive, str_einvoice_id, time_created, time_modified, str_paycond) values ('" & toSQLint(RekylCommon.externalSyncConfig.Company) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.CustomerNumber), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.OrganisationNumber), 15) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.Name), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.YourReference), 100) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.Address1), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.Address2), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.ZipCode), 20) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.City), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.Phone1), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.PriceList), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.Fax), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.Phone2), FortnoxProjectLeaderMaxLength) & "', '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.EmailInvoice), 80) & "', '" & toSQLint(int_export_customer) & "', '" & toSQLdec(returnedExternalSyncObjecttypeCustomer.InvoiceAdministrationFee) & "', '" & toSQLint(int_vattyp) & "', " & IIf(returnedExternalSyncObjecttypeCustomer.Active = "true", 0, 1) & ", '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.GLN), FortnoxProjectLeaderMaxLength) & "', " & "getdate(), " & "getdate(), '" & Left(toSQLstr(returnedExternalSyncObjecttypeCustomer.TermsOfPayment), FortnoxProjectLeaderMaxLength) & "')"

            ' A failed insert is only logged, so the customer number is still written back and the
            ' CRM link still attempted.
            Try
                query = New SqlCommand(sql_Sbmc, conn3)
                query.ExecuteNonQuery()
            Catch ex As Exception
                Serilog.Log.Error(ex, "Failed instert new imported_customer {customer}", returnedExternalSyncObjecttypeCustomer.Name)
            End Try

            Try
                ' Stores the assigned customer number on this queue row, identified by rs2("id").
                Dim updateExtCustomerNumber = "update external_sync set str_updateid = '" & toSQLstr(returnedExternalSyncObjecttypeCustomer.CustomerNumber) & "' where id = " & rs2("id")
                query = New SqlCommand(updateExtCustomerNumber, conn3)
                query.ExecuteNonQuery()
            Catch ex As Exception
                Serilog.Log.Error(ex, "Failed to write str_updateid to database.")

            End Try


            ' The CRM note is added to the debug text only when the link function reports success.
            If creatingOrLinkingCrmObject Then
                If AddEconomyCustomerConnectionToCrm(crmObjectId, returnedExternalSyncObjecttypeCustomer.CustomerNumber) Then
                    str_debugdata += $"{vbCrLf} Connection added to crm : {crmObjectId}"
                End If
            End If

            ExportCustomer = str_debugdata
        End If

    End Function
    ''' <summary>
    ''' Writes the customer number, cut to FortnoxProjectLeaderMaxLength, into crm.str_no for the
    ''' given id. It returns False when no row matched or the update threw, and True otherwise. More
    ''' than one updated row is logged as a warning but still counts as success.
    ''' </summary>
    Private Function AddEconomyCustomerConnectionToCrm(int_crm As String, ByVal customerNo As String) As Boolean
        Dim updateStatement As String = "update crm set str_no = '" & toSQLstr(Left(customerNo, FortnoxProjectLeaderMaxLength)) & "' where id = '" & toSQLint(int_crm) & "' "
        Try
            query = New SqlCommand(updateStatement, conn3)
            Dim RowsAffected = query.ExecuteNonQuery()
            If RowsAffected > 1 Then
                Serilog.Log.Error("WARNING! externalSyncExportFortnox3Customer: Update on CRM updatedRows = " & RowsAffected & " on " & updateStatement)
            End If
            ' Zero rows means no CRM record with that id exists, so the caller leaves its debug
            ' text without a connection note.
            If RowsAffected = 0 Then
                Serilog.Log.Error("WARNING! externalSyncExportFortnox3Customer: Update on CRM updatedRows = " & RowsAffected & " on " & updateStatement)
                Return False
            End If
        Catch ex As Exception
            Serilog.Log.Error(ex, "Failed update CRM {int_crm} with str_no from customer: {customerNo}", int_crm, customerNo)
            Return False
        End Try

        Return True
    End Function
End Module
