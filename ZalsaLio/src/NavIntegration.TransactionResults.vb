' Records a sync update id against the current row held in shared MelroroCommon state, and reads
' the XML responses returned by a web service in the WS_ImportXMLToNav namespace. Both parsers
' take the text of the return_value element and parse it as a second XML document whose root is
' named by resourceName. That inner document must have a TransactionStatus element, and a status
' of "FALSE" becomes an exception carrying up to two Message texts. One parser then returns an
' invoice document number; the other returns the text of a "CREATED" message.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports AdkNet4Wrapper
Imports Serilog

Partial Module NavIntegration

    ''' <summary>
    ''' Reads the row id from the shared rs2 reader, so it must be called while rs2 is on the sync
    ''' entry being marked; database errors are only logged, never rethrown.
    ''' </summary>
    Private Sub StoreUpdateId(ByVal syncDisplayName As String, ByVal updateId As String)
        Try
            MelroroCommon.query = New SqlCommand("update external_sync set str_updateid = @updateId where id = @id", MelroroCommon.conn3)
            MelroroCommon.query.Parameters.AddWithValue("@updateId", updateId)
            MelroroCommon.query.Parameters.AddWithValue("@id", MelroroCommon.rs2("id"))
            MelroroCommon.query.ExecuteNonQuery() ' Mark that this entry already has been sent

        Catch ex As Exception
            Log.Error(ex, String.Format("{0}: Failed to write str_updateid = '{1}' to database.", syncDisplayName, updateId))
        End Try

    End Sub

    Private Function ParseTransactionResult(xDocRes As XDocument, resourceName As String, Optional valueIfParseFails As Integer = 0) As Integer

        Dim documentNumber = valueIfParseFails

        Dim navNamespace = XNamespace.Get("urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav")
        ' First throws if the response has no return_value element, and that element's text is
        ' itself the XML document parsed next.
        Dim xmlNode = xDocRes.Descendants(navNamespace + "return_value").First.Value

        ' Load up document object
        Dim navXmlDocument As XDocument = XDocument.Parse(xmlNode)

        ' The null-conditional turns a missing element into Nothing, which is raised with the raw
        ' inner payload for diagnosis.
        Dim navTransactionStatus = navXmlDocument.XPathSelectElement(String.Format("/{0}/TransactionStatus", resourceName))?.Value
        If navTransactionStatus Is Nothing Then
            Throw New Exception(String.Format("Response does not contain a TransactionStatus. The content of the return_value element is '{0}'.", xmlNode))
        End If

        Log.Information(String.Format("Timereport plus transaction status: {0}", navTransactionStatus))

        If navTransactionStatus = "FALSE" Then
            Dim messageElements = navXmlDocument.XPathSelectElements(String.Format("/{0}/Messages/Message", resourceName)).ToArray()
            ' Only the first two messages are kept, so messages "A", "B", "C" produce "A" and "B"
            ' joined by CRLF.
            Dim messages = Join(messageElements.Select(Function(m) m.Value).Take(2).ToArray(), vbCrLf)

            Throw New Exception(String.Format("{0}", messages))
        End If

        Try
            ' Other resources keep valueIfParseFails, as does a missing or non-numeric DocumentNo,
            ' which throws here and is swallowed; " 1042 " yields 1042.
            If resourceName = "PostPurchaseInvoiceResponse" Or resourceName = "PostSalesInvoiceResponse" Then
                documentNumber = Integer.Parse(navXmlDocument.XPathSelectElement(String.Format("/{0}/Header/DocumentNo", resourceName))?.Value.Trim())
            End If
        Catch ex As Exception
            ' Parsing document number failed. Do nothing.
        End Try

        Return documentNumber

    End Function

    Private Function ParseCustomerTransactionResult(xDocRes As XDocument, resourceName As String) As String
        Dim navNamespace = XNamespace.Get("urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav")
        Dim xmlNode = xDocRes.Descendants(navNamespace + "return_value").First.Value

        ' Load up document object
        Dim navXmlDocument As XDocument = XDocument.Parse(xmlNode)

        Dim navTransactionStatus = navXmlDocument.XPathSelectElement(String.Format("/{0}/TransactionStatus", resourceName))?.Value
        If navTransactionStatus Is Nothing Then
            Throw New Exception(String.Format("Response does not contain a TransactionStatus. The content of the return_value element is '{0}'.", xmlNode))
        End If



        If navTransactionStatus = "FALSE" Then
            Dim messageElements = navXmlDocument.XPathSelectElements(String.Format("/{0}/Messages/Message", resourceName)).ToArray()
            Dim messages = Join(messageElements.Select(Function(m) m.Value).Take(2).ToArray(), vbCrLf)

            Throw New Exception(String.Format("{0}", messages))
        End If

        Try
            ' A message "CREATED C00123" returns "C00123"; if no message contains CREATED,
            ' FirstOrDefault gives Nothing, .Value throws and Nothing is returned.
            Return navXmlDocument.XPathSelectElements(String.Format("/{0}/Messages/Message", resourceName)).ToArray().FirstOrDefault(Function(m) m.Value.Contains("CREATED")).Value.Replace("CREATED", String.Empty).Trim()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
