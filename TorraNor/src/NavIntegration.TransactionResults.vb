' Records a sync update id in the database and reads the results of posting XML to a web service.
' The response's return_value element holds another XML document, which each parser unwraps,
' checks for a TransactionStatus and turns into an exception when the status is FALSE. On success
' the invoice parser yields the document number and the customer parser yields the created key.
' StoreUpdateId relies on shared module state, namely the query field, the conn3 connection and
' the current rs2 row.
Imports ZalsaLio.Integration.Nav
Imports Newtonsoft.Json
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Serilog

Partial Module NavIntegration

    Private Sub StoreUpdateId(syncDisplayName As String, updateId As String)
        Try
            ' Writes to the external_sync row whose id is taken from the current rs2 record, so
            ' rs2 must already be positioned on the sync being handled.
            query = New SqlClient.SqlCommand("update external_sync set str_updateid = @updateId where id = @id", conn3)
            query.Parameters.AddWithValue("@updateId", updateId)
            query.Parameters.AddWithValue("@id", rs2("id"))
            query.ExecuteNonQuery()
        Catch ex As Exception
            ' Failures are only logged and not rethrown, so the caller carries on even if the id
            ' was not saved.
            Log.Error(ex, $"{syncDisplayName}: Failed to write str_updateid = '{updateId}' to database.")
        End Try
    End Sub

    Private Function ParseTransactionResult(xDocRes As XDocument, resourceName As String, Optional valueIfParseFails As Integer = 0) As Integer
        Dim result As Integer = valueIfParseFails
        Dim ns As XNamespace = "urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav"
        ' First throws when the response has no return_value element, and XDocument.Parse throws
        ' when its text is not well-formed XML.
        Dim resultingXmlString = xDocRes.Descendants(ns + "return_value").First.Value
        Dim resultingXmlStringXDoc = XDocument.Parse(resultingXmlString)
        Dim transactionStatus = resultingXmlStringXDoc.XPathSelectElement($"/{resourceName}/TransactionStatus")?.Value
        If (transactionStatus Is Nothing) Then
            Throw New Exception($"Response does not contain a TransactionStatus. The content of the return_value element is '{resultingXmlString}'.")
        End If

        Log.Information($"Timereport plus transaction status: {transactionStatus}")
        ' Only the exact text "FALSE" counts as failure; any other status value passes through.
        If (transactionStatus = "FALSE") Then
            Dim messages = resultingXmlStringXDoc.XPathSelectElements($"/{resourceName}/Messages/Message").ToArray
            ' At most the first two messages become the exception text, joined by CRLF.
            Dim messagesString = Join(messages.Select(Function(m) m.Value).Take(2).ToArray(), vbCrLf)
            Throw New Exception($"{messagesString}")
        End If

        Try
            If (resourceName = "PostPurchaseInvoiceResponse" Or resourceName = "PostSalesInvoiceResponse") Then
                ' Only invoice responses carry a number, for example a DocumentNo of " 1042 "
                ' gives 1042. A missing or non-numeric value is swallowed and valueIfParseFails is
                ' returned.
                result = Integer.Parse(resultingXmlStringXDoc.XPathSelectElement($"/{resourceName}/Header/DocumentNo")?.Value.Trim())
            End If
        Catch ex As Exception
        End Try

        Return result
    End Function

    Private Function ParseCustomerTransactionResult(xDocRes As XDocument, resourceName As String) As String
        Dim result As String

        Dim ns As XNamespace = "urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav"
        Dim resultingXmlString = xDocRes.Descendants(ns + "return_value").First.Value
        Dim resultingXmlStringXDoc = XDocument.Parse(resultingXmlString)

        Dim transactionStatus = resultingXmlStringXDoc.XPathSelectElement($"/{resourceName}/TransactionStatus")?.Value
        If (transactionStatus Is Nothing) Then
            Throw New Exception($"Response does not contain a TransactionStatus. The content of the return_value element is '{resultingXmlString}'.")
        End If

        If (transactionStatus = "FALSE") Then
            Dim messages = resultingXmlStringXDoc.XPathSelectElements($"/{resourceName}/Messages/Message").ToArray
            Dim messagesString = Join(messages.Select(Function(m) m.Value).Take(2).ToArray(), vbCrLf)
            Throw New Exception($"{messagesString}")
        End If

        Try
            Dim messages = resultingXmlStringXDoc.XPathSelectElements($"/{resourceName}/Messages/Message").ToArray
            ' For example, "CREATED C1000" gives "C1000". If no message contains CREATED,
            ' FirstOrDefault gives Nothing, .Value throws, and the Catch returns Nothing.
            result = messages.FirstOrDefault(Function(m) m.Value.Contains("CREATED")).Value.Replace("CREATED", String.Empty).Trim()
        Catch ex As Exception
            result = Nothing
        End Try

        Return result

    End Function

End Module
