' Maps records from the source system into the typed request objects of the ERP web service, and
' carries them over HTTP. Mapping methods read either typed sync-data objects or loosely
' structured XDocuments, and build time-report and article-order journal lines, sales invoices,
' projects, purchase invoices and customers. The synchronous MakeRequest escapes an XML payload,
' wraps it as a string inside a SOAP envelope, posts it and returns the raw response text. The
' asynchronous MakeRequest issues a GET through a handler that uses the instance's credential
' properties. Those properties must be set before any request is made, because each request reads
' them at that point.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports ZalsaLio.Integration.Dynamics.Nav.Models.xml
Imports ZalsaLio.Integration.Infrastructure.Syncdata

Namespace Dynamics.Nav.Actions
    ''' <summary>
    ''' One instance holds the connection settings and the logging delegate, and every mapping
    ''' method is independent of the others, so a mapper can be reused across records.
    ''' </summary>
    Public Class Export
        ''' <summary>
        ''' Stays Nothing unless a handler is passed to the constructor. GetHttpClientHandler and
        ''' the async MakeRequest both test it to decide between reusing the injected handler and
        ''' building, then disposing, their own.
        ''' </summary>
        Private ReadOnly _httpClientHandler As HttpClientHandler = Nothing
        ''' <summary>
        ''' Required by every constructor path, because the base constructor invokes it immediately
        ''' and MakeRequest logs each URL through it.
        ''' </summary>
        Private ReadOnly _log As Action(Of String)
        Private ReadOnly _logger As Serilog.ILogger
        Public Property BaseUrl As String
        ''' <summary>
        ''' UserName and Password feed both the SOAP request credentials and the handler built for
        ''' GET requests. Domain is read only when that handler is built.
        ''' </summary>
        Public Property UserName As String
        Public Property Password As String
        Public Property Domain As String


        ''' <summary>
        ''' Chains to the logging constructor first, so the log delegate and default base URL are in
        ''' place before the injected handler is stored.
        ''' </summary>
        Public Sub New(httpClientHandler As HttpClientHandler, logAction As Action(Of String))
            Me.New(logAction)
            _httpClientHandler = httpClientHandler
        End Sub

        ''' <summary>
        ''' Every other constructor ends up here. A Nothing logAction fails at once on the Invoke
        ''' below.
        ''' </summary>
        Public Sub New(logAction As Action(Of String))
            _log = logAction
            _log.Invoke("new export")
            ' Default endpoint. Callers that target another server overwrite BaseUrl after
            ' construction.
            BaseUrl = "http://nav-server.example:7047/TEST_2017/WS"
        End Sub


        Public Sub New(logger As Serilog.ILogger)
            ' The logger's Information method is bound as the plain Action(Of String), so messages
            ' from this class land at information level.
            Me.New(AddressOf logger.Information)
            _logger = logger
        End Sub

        ''' <summary>
        ''' The credentials are read when this is called, not when the object is built, so UserName,
        ''' Password and Domain must be set first. An injected handler is returned as is, and its
        ''' own credentials apply.
        ''' </summary>
        Public Function GetHttpClientHandler() As HttpClientHandler
            If _httpClientHandler IsNot Nothing Then
                Return _httpClientHandler
            Else
                ' Domain, UserName and Password may be Nothing here. The handler is still built,
                ' and any authentication failure only shows when the request runs.
                Dim credentials = New NetworkCredential
                credentials.Domain = Domain
                credentials.UserName = UserName
                credentials.Password = Password

                Dim handler As New HttpClientHandler With {
                    .Credentials = credentials
                }
                Return handler
            End If

        End Function

        ''' <summary>
        ''' Builds the envelope around already escaped text. soapaction becomes both the operation
        ''' element name and, in MakeRequest, the suffix of the SOAPAction header, so the two always
        ''' match. It is inserted unescaped, so it must be a valid XML element name.
        ''' </summary>
        Private Function MakeSoapXml(xmlData As String, soapaction As String) As String
            Return _
                    "<?xml version=""1.0"" encoding=""utf-8""?>" &
                    "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:ws=""urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav"">" &
                        "<soapenv:Body>" &
                            $"<ws:{soapaction}>" &
                                $"<ws:txtXml>{xmlData}</ws:txtXml>" &
                            $"</ws:{soapaction}>" &
                        "</soapenv:Body>" &
                    "</soapenv:Envelope>"
        End Function


        ''' <summary>
        ''' The payload is sent as escaped text, not as child XML, so the service receives one
        ''' string parameter. Every failure is rethrown as a plain Exception whose message carries
        ''' the original message, inner message and stack trace, with the original kept as the inner
        ''' exception.
        ''' </summary>
        Public Function MakeRequest(url As String, xmlData As String, soapaction As String) As String
            Try

                _log.Invoke($"Url: {url}")
                Dim responseFromServer As Stream

                Dim encoding As New UTF8Encoding

                ' Five minutes in milliseconds, which is 300000, the unit WebRequest.Timeout
                ' expects.
                Dim timeout = TimeSpan.FromMinutes(5).TotalMilliseconds()
                ' Only user name and password are attached here. The Domain property plays no part
                ' in this request.
                Dim credentials As New NetworkCredential(UserName, Password)

                ' Escaping must happen before wrapping. Otherwise the payload's tags would become
                ' real SOAP elements instead of the txtXml string.
                Dim soapXml As String = MakeSoapXml(EscapeXml(xmlData), soapaction)

                Dim request As WebRequest
                request = WebRequest.CreateHttp(url)
                request.Credentials = credentials
                ' The header value is the schema namespace plus the operation name, mirroring the
                ' ws: prefix namespace used in the envelope body.
                request.Headers.Add("SOAPAction",
                                    $"urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:{soapaction}")
                request.ContentType = "text/xml; charset=utf-8"
                request.ContentLength = soapXml.Length
                ' The byte count is what the server reads. Text with non-ASCII characters such as
                ' å, ä or ö takes more UTF-8 bytes than characters, for example "ö" is one
                ' character but two bytes.
                request.ContentLength = encoding.GetBytes(soapXml).Length
                request.Method = "POST"

                ' The whole body is written and the stream closed before GetResponse. The request
                ' is only complete once the stream is closed.
                Dim dataStream As Stream = request.GetRequestStream()
                dataStream.Write(encoding.GetBytes(soapXml), 0, request.ContentLength)
                dataStream.Close()

                ' Applies to the GetResponse call that follows.
                request.Timeout = timeout
                ' Both the response and its reader are disposed when the body has been read in
                ' full, so the returned string is the complete response text.
                Using response As WebResponse = request.GetResponse()
                    responseFromServer = response.GetResponseStream()

                    Using reader As New StreamReader(responseFromServer)
                        Return reader.ReadToEnd()
                    End Using
                End Using
            Catch ex As ProtocolViolationException
                ' The transport-specific catches and the final general catch differ only in
                ' message prefix. "Error on webrequest" marks request-level failures, and "Error
                ' in MakeRequest" marks anything else.
                Throw New Exception($"Error on webrequest {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            Catch ex As WebException
                Throw New Exception($"Error on webrequest {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            Catch ex As InvalidOperationException
                Throw New Exception($"Error on webrequest {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            Catch ex As NotSupportedException
                Throw New Exception($"Error on webrequest {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            Catch ex As Exception
                Throw New Exception($"Error in MakeRequest {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            End Try

        End Function

        ''' <summary>
        ''' Turns a serialized XML document into text that can sit inside an XML element. Whitespace
        ''' between tags is removed first, so the escaped string is smaller and has no line breaks.
        ''' </summary>
        Private Function EscapeXml(xmlData As String) As String
            ' Every "utf-16" occurrence is rewritten, so the declaration agrees with the UTF-8
            ' body that is actually sent. Only CR+LF pairs and tabs are removed; a lone line feed
            ' stays.
            xmlData = xmlData.Replace("utf-16", "utf-8").Replace(vbCrLf, "").Replace(vbTab, "")
            ' Collapses runs of spaces between a closing and an opening angle bracket. For example
            ' "</a>   <b>" becomes "</a><b>". Spaces inside text content are untouched.
            xmlData = System.Text.RegularExpressions.Regex.Replace(xmlData, "> *<", "><")
            ' Ampersands must be escaped first; otherwise the "&" inside each "&lt;", "&gt;",
            ' "&quot;" and "&apos;" just added would be escaped again, giving "&amp;lt;". The
            ' whole document becomes one text node, so NAV receives it as a string inside txtXml.
            xmlData = xmlData _
                   .Replace("&", "&amp;") _
                   .Replace("<", "&lt;") _
                   .Replace(">", "&gt;") _
                   .Replace("""", "&quot;") _
                   .Replace("'", "&apos;")
            Return xmlData
        End Function

        ''' <summary>
        ''' Overrides only the root element name and namespace of targetType and keeps every other
        ''' serialization attribute. For example, a rootElementName of "Export" in namespace ns
        ''' makes the root &lt;Export xmlns="ns"&gt;.
        ''' </summary>
        Private Function CreateSerializer(ns As String, targetType As Type, rootElementName As String) As XmlSerializer
            Dim attributes = New XmlAttributes()
            Dim root = New XmlRootAttribute()
            root.ElementName = rootElementName
            root.Namespace = ns
            attributes.XmlRoot = root
            Dim [Overrides] = New XmlAttributeOverrides()
            [Overrides].Add(targetType, attributes)
            Return New XmlSerializer(targetType, [Overrides])
        End Function

        ''' <summary>
        ''' Builds one journal line per sync-data row, with no rows skipped. Quantity is signed by
        ''' postType, while cost and price totals keep the unsigned quantity.
        ''' </summary>
        Public Function TimereportMapping(ByVal syncObj As TimereportSyncData, ByVal postType As String) As TimeTransaction
            Dim transaction As TimeTransaction
            Dim tmpProject As Integer, tmpDate As String, qty As Decimal, UnitCost As Object, UnitPrice As String, TotalCost As Double, TotalPrice As Double, tmpDocumentNo As Integer
            Dim tmpArticleNo As Short, tmpLine As TimeTransactionJobJournalLine, TypeArticleNo As Object
            Dim tmpManager As Integer, tmpSalesmanRespCenter As Integer, tmpSalesmanFunc As String
            ' Only the exact, case-sensitive string "plus" gives +1; any other value, including
            ' Nothing, gives -1 and turns the posting into a reversal.
            Dim plusOrMinus As Decimal = IIf(postType = "plus", 1, -1)

            transaction = New TimeTransaction
            Dim meta As TimereportSyncdataRow() = syncObj.row
            ' A non-numeric project number throws a FormatException here, before any line is
            ' built.
            tmpProject = Integer.Parse(syncObj.str_project)
            ' Converts today's date to text with the current culture and keeps the first 10
            ' characters. The format sent therefore depends on the machine's short date setting.
            tmpDate = Left(Now.Date, 10)
            tmpDocumentNo = syncObj.id
            tmpManager = syncObj.int_salesman
            tmpSalesmanRespCenter = syncObj.int_office
            tmpSalesmanFunc = syncObj.str_project_custom3_xmldata
            Dim tmpJobJournalLines As New List(Of TimeTransactionJobJournalLine)
            Dim lineNo As Integer = 1
            For Each myRow In meta
                ' Rows flagged "1" carry zero cost. Otherwise the raw price string is passed
                ' through, so UnitCost is an Object that is either Integer 0 or a String.
                If myRow.int_nocost = "1" Then
                    UnitCost = 0
                Else
                    UnitCost = myRow.dec_pricebuy
                End If

                ' Example: dec_quantity "3" with postType "minus" gives qty -3.
                qty = plusOrMinus * Decimal.Parse(myRow.dec_quantity)
                ' Uses the unsigned quantity, so with buy price 40 and quantity 3 TotalCost is 120
                ' even on a "minus" posting.
                TotalCost = If(myRow.int_nocost = "1", 0, (Double.Parse(myRow.dec_pricebuy) * Double.Parse(myRow.dec_quantity)))
                UnitPrice = myRow.dec_price
                ' Unsigned as well. Price 100 and quantity 3 give 300 regardless of postType.
                TotalPrice = (Double.Parse(myRow.dec_price) * Double.Parse(myRow.dec_quantity))
                ' Implicit conversion to Short. A non-numeric article number, or one outside
                ' -32768..32767, throws here.
                tmpArticleNo = myRow.str_article_no
                ' Unlike the totals this uses the signed qty. Price 100 with qty -3 gives -300.
                Dim tmpLineAmount As Double = Double.Parse(myRow.dec_price) * qty

                Dim lineType As String = "Item"
                TypeArticleNo = tmpArticleNo
                ' Work-time rows post as resources numbered by the salesman id from the header;
                ' all other rows post as items numbered by the article.
                If myRow.str_category = "Arbetstid" Then
                    lineType = "Resource"
                    TypeArticleNo = tmpManager
                End If

                ' JournalLineNo steps by 10000, so rows become 10000, 20000, 30000, and so on.
                ' Description fields are cut to 50 characters by Left, which also tolerates
                ' shorter or Nothing input.
                tmpLine = New TimeTransactionJobJournalLine With {
                        .JournalTemplateName = "PROJECT",
                        .JournalBatchName = "MELRORO",
                        .JournalLineNo = lineNo * 10000,
                        .ProjectNo = tmpProject,
                        .PostingDate = Left(Now.Date, 10),
                        .DocumentNo = tmpDocumentNo,
                        .Type = lineType,
                        .No = TypeArticleNo,
                        .Description = Left(syncObj.str_description, 50),
                        .Quantity = $"{qty}",
                        .UnitCost = UnitCost,
                        .TotalCost = TotalCost,
                        .UnitPrice = UnitPrice,
                        .TotalPrice = TotalPrice,
                        .ResourceGroupNo = tmpArticleNo,
                        .UnitOfMeasureCode = myRow.str_unit,
                        .Chargeable = "",
                        .Department_Dim1 = tmpSalesmanRespCenter,
                        .Function_Dim2 = tmpSalesmanFunc,
                        .DocumentDate = syncObj.time_date,
                        .ProjectTaskNo = 110,
                        .LineAmount = tmpLineAmount,
                        .Description2 = Left(syncObj.str_description, 50)
                       }
                tmpJobJournalLines.Add(tmpLine)
                lineNo = lineNo + 1
            Next
            ' An empty row collection yields an empty array, not Nothing.
            transaction.JobJournalLine = tmpJobJournalLines.ToArray()
            Return transaction
        End Function

        ''' <summary>
        ''' Same mapping as the typed overload but driven by XML. Rows with zero quantity or no
        ''' article number are skipped, and a percentage discount is applied to unit price, total
        ''' price and line amount.
        ''' </summary>
        Public Function TimereportMapping(ByVal xDoc As XDocument, ByVal postType As String) As TimeTransaction
            Dim transaction As TimeTransaction
            Dim tmpProject As String, tmpDate As String, qty As Decimal, UnitCost As Double, TotalCost As Double, TotalPrice As Double, tmpDocumentNo As String
            Dim tmpArticleNo As String, tmpLine As TimeTransactionJobJournalLine, TypeArticleNo As String
            Dim tmpManager As String, tmpSalesmanRespCenter As String
            Dim plusOrMinus As Decimal = IIf(postType = "plus", 1, -1)

            transaction = New TimeTransaction
            ' Descendants searches the whole document, and the header values below come from the
            ' first matching element in document order. A missing element gives Nothing through
            ' the VB Value extension.
            Dim meta As IEnumerable(Of XElement) = xDoc.Descendants(XName.Get("row", ""))
            Dim tmpJobJournalLines As New List(Of TimeTransactionJobJournalLine)
            ' Kept as strings, so unlike the typed overload a non-numeric project number passes
            ' through unchanged.
            tmpProject = xDoc.Descendants(XName.Get("str_project", "")).Value
            tmpDate = Left(Now().Date, 10)
            tmpDocumentNo = xDoc.Descendants(XName.Get("id", "")).Value
            tmpManager = xDoc.Descendants(XName.Get("int_salesman", "")).Value
            tmpSalesmanRespCenter = xDoc.Descendants(XName.Get("int_office", "")).Value
            Dim lineNo As Integer = 1
            For Each myRow As XElement In meta
                qty = Decimal.Parse(myRow.Descendants(XName.Get("dec_quantity", "")).Value)
                ' Zero-quantity rows produce no line and do not advance the line number.
                If qty = 0 Then Continue For

                ' Applied after the zero check, so a "minus" posting of quantity 2 yields -2.
                qty = qty * plusOrMinus

                ' Element returns Nothing when int_nocost is absent, so every row must carry that
                ' element or this line throws a NullReferenceException.
                If myRow.Element("int_nocost").Value.Trim = "1" Then
                    UnitCost = 0
                Else
                    UnitCost = Double.Parse(myRow.Descendants(XName.Get("dec_pricebuy", "")).Value)
                End If

                ' Uses the re-parsed, unsigned quantity. UnitCost 40 and quantity 2 give 120
                ' whether the posting is plus or minus.
                TotalCost = UnitCost * Double.Parse(myRow.Descendants(XName.Get("dec_quantity", "")).Value)

                Dim discount As Double = 0
                If myRow.Descendants(XName.Get("dec_discount", "")).Value <> "" Then
                    discount = Double.Parse(myRow.Descendants(XName.Get("dec_discount", "")).Value)
                End If

                ' The discount is a percentage. Example: dec_discount "25" gives 0.25, so a unit
                ' price of 200 becomes 150.
                Dim discountMultiplier = discount / 100

                Dim tmpUnitPrice As Double = Double.Parse(myRow.Descendants(XName.Get("dec_price", "")).Value)
                tmpUnitPrice = tmpUnitPrice * (1 - discountMultiplier)

                ' With price 200, quantity 2 and 25 percent discount, TotalPrice is 400 and then
                ' 300 after the discount.
                TotalPrice = Double.Parse(myRow.Descendants(XName.Get("dec_price", "")).Value) * Double.Parse(myRow.Descendants(XName.Get("dec_quantity", "")).Value)
                TotalPrice = TotalPrice * (1 - discountMultiplier)

                tmpArticleNo = myRow.Descendants(XName.Get("str_article_no", "")).Value

                ' Rows without an article number are dropped, and lineNo is only advanced inside
                ' this block, so the kept lines stay numbered 10000, 20000, and so on without
                ' gaps.
                If tmpArticleNo <> "" Then
                    Dim tmpLineAmount As Double = Double.Parse(myRow.Descendants(XName.Get("dec_price", "")).Value) * qty
                    tmpLineAmount *= (1 - discountMultiplier)

                    ' Excluded rows keep their cost figures but post zero price, total and line
                    ' amount. int_exclude must exist on each row that reaches this point.
                    If myRow.Element("int_exclude").Value.Trim = "1" Then
                        tmpUnitPrice = 0
                        TotalPrice = 0
                        tmpLineAmount = 0
                    End If

                    Dim lineType As String = "Item"
                    TypeArticleNo = tmpArticleNo
                    ' Work-time rows become resources numbered by the header salesman; everything
                    ' else is an item numbered by the article.
                    If myRow.Descendants(XName.Get("str_category", "")).Value = "Arbetstid" Then
                        lineType = "Resource"
                        TypeArticleNo = tmpManager
                    End If

                    ' Description comes from the header, so every line of one report carries the
                    ' same first 50 characters. Chargeable is left Nothing here, where the typed
                    ' overload sends an empty string.
                    tmpLine = New TimeTransactionJobJournalLine With {
                            .JournalTemplateName = "PROJECT",
                            .JournalBatchName = "MELRORO",
                            .JournalLineNo = lineNo * 10000,
                            .ProjectNo = tmpProject,
                            .PostingDate = Left(Now().Date, 10),
                            .DocumentNo = tmpDocumentNo,
                            .Type = lineType,
                            .No = TypeArticleNo,
                            .Description = Left(xDoc.Descendants(XName.Get("str_description", "")).Value, 50),
                            .Quantity = $"{qty}",
                            .UnitCost = UnitCost,
                            .TotalCost = TotalCost,
                            .UnitPrice = tmpUnitPrice,
                            .TotalPrice = TotalPrice,
                            .ResourceGroupNo = tmpArticleNo,
                            .UnitOfMeasureCode = myRow.Descendants(XName.Get("str_unit", "")).Value,
                            .Chargeable = Nothing,
                            .Department_Dim1 = tmpSalesmanRespCenter,
                            .DocumentDate = xDoc.Descendants(XName.Get("time_date", "")).Value,
                            .ProjectTaskNo = 110,
                            .LineAmount = tmpLineAmount,
                            .Description2 = Left(xDoc.Descendants(XName.Get("str_description", "")).Value, 50)
                        }
                    ' The line is marked Additional only when the project debit method is "1" or
                    ' "2" and the record debit method is "1". For example, project method "2" with
                    ' debit method "0" leaves Additional unset.
                    If (xDoc.Descendants(XName.Get("int_project_debitmethod", "")).Value = "1" Or xDoc.Descendants(XName.Get("int_project_debitmethod", "")).Value = "2") And xDoc.Descendants(XName.Get("int_debitmethod", "")).Value = "1" Then
                        tmpLine.Additional = True
                    End If
                    tmpJobJournalLines.Add(tmpLine)
                    ' Counts kept lines only, so JournalLineNo reflects the position among posted
                    ' lines, not among source rows.
                    lineNo = lineNo + 1
                End If

            Next
            transaction.JobJournalLine = tmpJobJournalLines.ToArray()
            Return transaction
        End Function

        'Article Order, 2 -----------------------------------------------------------------
        Public Function ArticleorderMapping(ByVal xDoc As XDocument) As TimeTransaction
            ' Article orders follow the XML time-report mapping with these differences: quantities
            ' are never negated, the article number comes from str_imported_articleno, work-time
            ' resources use the row's own int_salesman_out, the description is not set, cost has
            ' no no-cost override, and lines go to task 160.
            Dim transaction As TimeTransaction
            Dim tmpProject As String, tmpDate As String, qty As Decimal, UnitCost As String, TotalCost As Double, TotalPrice As Double, tmpDocumentNo As String
            Dim tmpArticleNo As String, tmpLine As TimeTransactionJobJournalLine, TypeArticleNo As String
            Dim tmpSalesmanRespCenter As String
            ' Always +1, so article-order lines are never reversals.
            Dim plusOrMinus As Decimal = 1

            transaction = New TimeTransaction
            Dim meta As IEnumerable(Of XElement) = xDoc.Descendants(XName.Get("row", ""))
            Dim tmpJobJournalLines As New List(Of TimeTransactionJobJournalLine)
            tmpProject = xDoc.Descendants(XName.Get("str_project", "")).Value
            tmpDate = Left(Now().Date, 10)
            tmpDocumentNo = xDoc.Descendants(XName.Get("id", "")).Value
            tmpSalesmanRespCenter = xDoc.Descendants(XName.Get("int_office", "")).Value
            Dim lineNo As Integer = 1
            For Each myRow As XElement In meta
                qty = Decimal.Parse(myRow.Descendants(XName.Get("dec_quantity", "")).Value)
                ' Zero-quantity rows are skipped before any price parsing, so they may carry empty
                ' price fields.
                If qty = 0 Then Continue For
                qty = qty * plusOrMinus

                ' The raw string is forwarded as the unit cost. TotalCost below parses the same
                ' value, so a non-numeric buy price still throws.
                UnitCost = (myRow.Descendants(XName.Get("dec_pricebuy", "")).Value)
                TotalCost = Double.Parse(myRow.Descendants(XName.Get("dec_pricebuy", "")).Value) * Double.Parse(myRow.Descendants(XName.Get("dec_quantity", "")).Value)

                Dim discount As Double = 0
                If myRow.Descendants(XName.Get("dec_discount", "")).Value <> "" Then
                    discount = Double.Parse(myRow.Descendants(XName.Get("dec_discount", "")).Value)
                End If

                Dim discountMultiplier = discount / 100

                Dim tmpUnitPrice As Double = Double.Parse(myRow.Descendants(XName.Get("dec_price", "")).Value)
                tmpUnitPrice = tmpUnitPrice * (1 - discountMultiplier)

                TotalPrice = Double.Parse(myRow.Descendants(XName.Get("dec_price", "")).Value) * Double.Parse(myRow.Descendants(XName.Get("dec_quantity", "")).Value)
                TotalPrice = TotalPrice * (1 - discountMultiplier)

                ' This field, not str_article_no, decides both whether a row is kept and which
                ' item number is used.
                tmpArticleNo = myRow.Descendants(XName.Get("str_imported_articleno", "")).Value

                If tmpArticleNo <> "" Then

                    Dim tmpLineAmount As Double = Double.Parse(myRow.Descendants(XName.Get("dec_price", "")).Value) * qty
                    tmpLineAmount *= (1 - discountMultiplier)

                    If myRow.Element("int_exclude").Value.Trim = "1" Then
                        tmpUnitPrice = 0
                        TotalPrice = 0
                        tmpLineAmount = 0
                    End If

                    ' Read for every kept row but used only for work-time rows, where it becomes
                    ' the resource number.
                    Dim tmpSalesmanOut As String = myRow.Descendants(XName.Get("int_salesman_out", "")).Value

                    Dim lineType As String = "Item"
                    TypeArticleNo = tmpArticleNo
                    If myRow.Descendants(XName.Get("str_category", "")).Value = "Arbetstid" Then
                        lineType = "Resource"
                        TypeArticleNo = tmpSalesmanOut
                    End If

                    ' Task number 160 separates article-order lines from time-report lines, which
                    ' use 110.
                    tmpLine = New TimeTransactionJobJournalLine With {
                            .JournalTemplateName = "PROJECT",
                            .JournalBatchName = "MELRORO",
                            .JournalLineNo = lineNo * 10000,
                            .ProjectNo = tmpProject,
                            .PostingDate = Left(Now().Date, 10),
                            .DocumentNo = tmpDocumentNo,
                            .Type = lineType,
                            .No = TypeArticleNo,
                            .Quantity = $"{qty}",
                            .UnitCost = UnitCost,
                            .TotalCost = TotalCost,
                            .UnitPrice = tmpUnitPrice,
                            .TotalPrice = TotalPrice,
                            .ResourceGroupNo = tmpArticleNo,
                            .UnitOfMeasureCode = myRow.Descendants(XName.Get("str_unit", "")).Value,
                            .Chargeable = Nothing,
                            .Department_Dim1 = tmpSalesmanRespCenter,
                            .DocumentDate = xDoc.Descendants(XName.Get("time_date", "")).Value,
                            .ProjectTaskNo = 160,
                            .LineAmount = tmpLineAmount
                        }
                    ' Same Additional rule as time reports: project debit method "1" or "2"
                    ' combined with record debit method "1".
                    If (xDoc.Descendants(XName.Get("int_project_debitmethod", "")).Value = "1" Or xDoc.Descendants(XName.Get("int_project_debitmethod", "")).Value = "2") And xDoc.Descendants(XName.Get("int_debitmethod", "")).Value = "1" Then
                        tmpLine.Additional = True
                    End If
                    tmpJobJournalLines.Add(tmpLine)
                    lineNo = lineNo + 1
                End If

            Next
            transaction.JobJournalLine = tmpJobJournalLines.ToArray()
            Return transaction
        End Function

        ''' <summary>
        ''' Builds a single-header invoice from the root element's direct children and its direct
        ''' "row" children. Missing header elements give Nothing through ?.Value. int_invoiceId
        ''' becomes the header's MelroroNo.
        ''' </summary>
        Public Function InvoiceMapping(xDoc As XDocument, int_invoiceId As Integer) As SalesInvoiceList
            Dim invoiceList = New SalesInvoiceList
            Try

                ' This placeholder header is replaced by the fully built one at the end, so the
                ' list is never returned with only a partial header.
                invoiceList.SalesInvoiceHeader = New SalesInvoiceListSalesInvoiceHeader()

                Dim salesInvoiceHeader = New SalesInvoiceListSalesInvoiceHeader()
                ' Sell-to and bill-to share the same customer number, name, address and post code,
                ' so the invoice always goes to the ordering customer.
                salesInvoiceHeader.SellToCustomerNo = xDoc.Root.Element("str_no")?.Value
                salesInvoiceHeader.BillToCustomerNo = xDoc.Root.Element("str_no")?.Value
                salesInvoiceHeader.BillToCustomerName = xDoc.Root.Element("str_assigner")?.Value
                salesInvoiceHeader.BillToCustomerAddress = xDoc.Root.Element("str_invoice_address1")?.Value
                salesInvoiceHeader.BillToCustomerAddress2 = xDoc.Root.Element("str_invoice_address2")?.Value
                salesInvoiceHeader.BillToCity = xDoc.Root.Element("str_invoice_city")?.Value
                salesInvoiceHeader.YourReference = xDoc.Root.Element("str_invoice_name")?.Value
                salesInvoiceHeader.PostingDate = Left(Now().Date, 10)
                salesInvoiceHeader.ShortcutDimension1Code = xDoc.Root.Element("int_office")?.Value
                salesInvoiceHeader.ShortcutDimension2Code = xDoc.Root.Element("str_project_custom3_xmldata")?.Value
                ' Only "1" marks the invoice as automatic. Any other value, including a missing
                ' element, gives ManuallyInvoice "true".
                salesInvoiceHeader.ManuallyInvoice = IIf(xDoc.Root.Element("int_autoexport")?.Value = "1", "false", "true")
                Dim bookkeepingTemplate = xDoc.Root.Element("str_bookkeeping_template")?.Value
                ' Three template families are remapped by the build-service flag. Left tolerates a
                ' Nothing template and returns an empty string.
                If Left(bookkeepingTemplate, 5) = "KONC-" Or bookkeepingTemplate = "BYGG" Or bookkeepingTemplate = "INRIKES" Then
                    ' Compares the element text to Double 1.0 through VB conversion. "1" or "1.0"
                    ' match, a missing element counts as 0, and non-numeric text throws. Example:
                    ' template "KONC-X" with build service "1" gives "KONC-BYGG", and "INRIKES"
                    ' with "0" stays "INRIKES".
                    If xDoc.Root.Element("int_buildservice")?.Value = 1.0 Then
                        If Left(bookkeepingTemplate, 5) = "KONC-" Then
                            salesInvoiceHeader.GenBusPostingGroup = "KONC-BYGG"
                        Else
                            salesInvoiceHeader.GenBusPostingGroup = "BYGG"
                        End If
                    Else
                        If Left(bookkeepingTemplate, 5) = "KONC-" Then
                            salesInvoiceHeader.GenBusPostingGroup = "KONC-INR"
                        Else
                            salesInvoiceHeader.GenBusPostingGroup = "INRIKES"
                        End If
                    End If
                Else
                    ' Any other template, including Nothing, is passed through unchanged as the
                    ' posting group.
                    salesInvoiceHeader.GenBusPostingGroup = bookkeepingTemplate
                End If

                salesInvoiceHeader.SellToCustomerName = xDoc.Root.Element("str_assigner")?.Value
                salesInvoiceHeader.SellToCustomerAddress = xDoc.Root.Element("str_invoice_address1")?.Value
                salesInvoiceHeader.SellToCustomerAddress2 = xDoc.Root.Element("str_invoice_address2")?.Value
                salesInvoiceHeader.SellToCity = xDoc.Root.Element("str_invoice_city")?.Value
                salesInvoiceHeader.BillToPostCode = xDoc.Root.Element("str_invoice_postcode")?.Value
                salesInvoiceHeader.SellToPostCode = xDoc.Root.Element("str_invoice_postcode")?.Value
                salesInvoiceHeader.DocumentDate = xDoc.Root.Element("time_date")?.Value
                salesInvoiceHeader.InvoiceReceiver = "Customer"
                salesInvoiceHeader.ProjectNo = xDoc.Root.Element("str_project")?.Value
                salesInvoiceHeader.ProjectManagerCode = xDoc.Root.Element("int_manager")?.Value
                ' The caller's invoice id, not a value from the document.
                salesInvoiceHeader.MelroroNo = int_invoiceId
                salesInvoiceHeader.InvoiceRemark = xDoc.Root.Element("str_invoicemarking")?.Value
                salesInvoiceHeader.SalespersonCode = ""
                salesInvoiceHeader.SalesInvoiceLine = New SalesInvoiceListSalesInvoiceHeaderSalesInvoiceLine() {}
                'fill val lines
                Dim salesInvoiceLines = New List(Of SalesInvoiceListSalesInvoiceHeaderSalesInvoiceLine)()
                ' Only direct children named "row" count. Rows nested deeper are ignored, unlike
                ' the Descendants searches in the journal mappings.
                Dim xElements As IEnumerable(Of XElement) = xDoc.Root.Elements("row")
                Dim linenumber As Integer = 0
                For Each element As XElement In xElements
                    Dim salesLine As SalesInvoiceListSalesInvoiceHeaderSalesInvoiceLine
                    ' Incremented before use, so the first line is 10000.
                    linenumber = linenumber + 1
                    salesLine = New SalesInvoiceListSalesInvoiceHeaderSalesInvoiceLine
                    Try
                        salesLine.LineNo = linenumber * 10000
                        ' Rows typed "T" get an empty type and all others become "Item", including
                        ' rows where the element is missing.
                        salesLine.Type = IIf(element.Element("str_type_of_row")?.Value = "T", "", "Item")
                        salesLine.Number = element.Element("str_imported_articleno")
                        salesLine.Description = element.Element("str_name")?.Value
                        salesLine.Description2 = element.Element("str_ordermarking")?.Value
                        salesLine.Quantity = element.Element("dec_quantity")?.Value
                        salesLine.UnitPriceExVat = element.Element("dec_price")?.Value
                        salesLine.Amount = element.Element("dec_pricesum")?.Value
                        salesLine.DepartmentCode = xDoc.Root.Element("int_office")?.Value
                        salesLine.FunctionCode = xDoc.Root.Element("str_project_custom3_xmldata")?.Value
                        salesLine.ProjectNumber = element.Element("str_project")?.Value
                        salesLine.UnitOfMeasureCode = element.Element("str_unit")?.Value
                        salesLine.LineDiscountPct = element.Element("dec_discount")?.Value
                        salesInvoiceLines.Add(salesLine)
                    Catch e As Exception
                        Throw
                    End Try
                Next
                ' Timereport ids and, below, supplier invoice document numbers go into one list,
                ' in that order. Both become TimereportIdLine.
                Dim timereportId As IEnumerable(Of XElement) = xDoc.Root.Elements("int_timereport")
                Dim timereportIdList As List(Of String) = New List(Of String)()
                For Each id As XElement In timereportId
                    timereportIdList.Add(id.Value)
                Next
                Dim supplierInvoiceId As IEnumerable(Of XElement) = xDoc.Root.Elements("int_supplierinvoice_documentno")
                Dim supplierinvoiceIdList As List(Of String) = New List(Of String)()
                ' Each element is converted to String, which yields its text value, and appended
                ' after the timereport ids.
                For Each id As String In supplierInvoiceId
                    timereportIdList.Add(id)
                Next
                ' Empty lists give empty arrays, so the header always carries both arrays.
                salesInvoiceHeader.TimereportIdLine = timereportIdList.ToArray()
                salesInvoiceHeader.SalesInvoiceLine = salesInvoiceLines.ToArray()
                invoiceList.SalesInvoiceHeader = salesInvoiceHeader
            Catch ex As Exception
                Throw
            End Try
            Return invoiceList

        End Function

        ''' <summary>
        ''' Maps a typed project record to a project list entry. Project class 90 and above is
        ''' treated as internal.
        ''' </summary>
        Public Function WorkorderMapping(p As ProjectSyncData, trachCustomerNumber As String) As ProjectListProject
            ' Fallback customer number, used only when the record has none. p.str_no must not be
            ' Nothing, or the Trim below throws.
            Dim tmpNo As String = trachCustomerNumber.Trim
            If p.str_no.Trim <> "" Then
                tmpNo = p.str_no
            End If

            ' Example: int_project1 95 gives CustomerProject "No", InternalProject True and
            ' posting group "internt"; 12 gives "Yes", False and "externt". FixedTurnover is set
            ' when int_debitmethod is above 0. Nothing-valued optional strings become empty
            ' through If(x, "").
            Dim tmpProject = New ProjectListProject() With {
                    .No = p.str_project,
                    .SearchDescription = p.str_workingsite,
                    .Description = p.str_workingsite,
                    .BillToCustomerNo = tmpNo,
                    .CreationDate = If(p.time_created, ""),
                    .PriceList = p.str_pricelist,
                    .StartingDate = p.time_start,
                    .EndingDate = p.time_end,
                    .Status = p.int_status,
                    .GlobalDimension1Code = p.int_office,
                    .CustomerProject = IIf(p.int_project1 >= 90, "No", "Yes"),
                    .InternalProject = p.int_project1 >= 90,
                    .GlobalDimension2Code = If(p.str_custom3_xmldata, ""),
                    .JobPostingGroup = IIf(p.int_project1 >= 90, "internt", "externt"),
                    .LastDateModified = p.time_modified,
                    .BillToName = p.str_assigner,
                    .BillToContact = p.str_invoice_name,
                    .BillToAddress = p.str_invoice_address1,
                    .BillToAddress2 = p.str_invoice_address2,
                    .BillToCity = p.str_city,
                    .BillToPostCode = p.str_invoice_postcode,
                    .JobType = If(p.str_custom1_xmldata, ""),
                    .FixedTurnover = p.int_debitmethod > 0,
                    .ExpectedTurnover = p.int_price,
                    .SkadelidtAddress1 = p.str_workingsite,
                    .HMWorkAddress = p.str_workingsite,
                    .HMWorkCity = p.str_city,
                    .SkadelidtContactPerson = p.str_buyername,
                    .SkadelidtEMail = p.str_buyeremail,
                    .SkadelidtTelefonnummer = p.str_buyerphone,
                    .Skadenummer = p.str_invoicemarking,
                    .Skadebehandler = p.str_buyername,
                    .InvoiceCopyReceiver = "Customer",
                    .BusinessArea = If(p.str_customer_category, ""),
                    .BusinessAreaDimension = p.int_project1,
                    .ProjectManager = p.int_manager
                }
            Return tmpProject
        End Function

        ''' <summary>
        ''' Builds an OData-style properties object from XML. Dates and typed values are wrapped in
        ''' objects with a type tag, and dates are only set when their text parses.
        ''' </summary>
        Public Function WorkorderMapping(xDoc As XDocument) As properties
            ' The project number must parse as an unsigned integer; a missing or non-numeric value
            ' throws before anything is built.
            Dim no As UInteger = UInteger.Parse(xDoc.Descendants(XName.Get("str_project", "")).Value)
            Dim searchDescription As String = xDoc.Descendants(XName.Get("str_workingsite", "")).Value
            Dim description As String = xDoc.Descendants(XName.Get("str_workingsite", "")).Value
            ' Parsed as UShort, so customer numbers above 65535 throw an OverflowException.
            Dim billToCustomerNo As UShort = UShort.Parse(xDoc.Descendants(XName.Get("str_no", "")).Value)
            Dim customerPriceGroup As Object = Nothing
            Dim tmptime_created = xDoc.Descendants(XName.Get("time_created", "")).Value
            ' The creation date is kept only when it parses as a date. Otherwise the property
            ' stays Nothing rather than failing, and start and end dates below follow the same
            ' rule.
            If DateTime.TryParse(tmptime_created, Nothing) And Not IsNothing(xDoc.Descendants(XName.Get("time_created", "")).Value) Then
                customerPriceGroup = New Creation_Date With {
                    .Value = Date.Parse(xDoc.Descendants(XName.Get("time_created", "")).Value),
                    .type = ""
                    }
            End If
            Dim priceList As String = xDoc.Descendants(XName.Get("str_pricelist", "")).Value
            Dim startingDate = Nothing
            Dim tmptime_start = xDoc.Descendants(XName.Get("time_start", "")).Value
            If DateTime.TryParse(tmptime_start, Nothing) And Not IsNothing(xDoc.Descendants(XName.Get("time_start", "")).Value) Then
                startingDate = New Starting_Date With {
                        .Value = Date.Parse(xDoc.Descendants(XName.Get("time_start", "")).Value),
                        .type = ""
                    }
            End If
            Dim endingDate = Nothing
            Dim tmptime_end = xDoc.Descendants(XName.Get("time_end", "")).Value
            If DateTime.TryParse(tmptime_end, Nothing) And Not IsNothing(xDoc.Descendants(XName.Get("time_end", "")).Value) Then
                endingDate = New Ending_Date With {
                        .Value = Date.Parse(xDoc.Descendants(XName.Get("time_end", "")).Value),
                        .type = ""
                    }
            End If
            Dim status As String = xDoc.Descendants(XName.Get("int_status", "")).Value
            Dim globalDim1 As String = xDoc.Descendants(XName.Get("int_office", "")).Value
            Dim customerProject As String = "yes"
            Dim internalProject = New Internal_Project With {
                    .Value = False,
                    .type = ""
                }
            ' project_custom3 feeds the second global dimension here, and below it is also tried
            ' as a date for Last_Date_Modified.
            Dim globalDim2 As String = xDoc.Descendants(XName.Get("project_custom3", "")).Value
            Dim jobpostingGroup As String = "externt"
            Dim lastDate = Nothing
            Dim tmpProject_custom_3 = xDoc.Descendants(XName.Get("project_custom3", "")).Value
            ' Last_Date_Modified is set only when project_custom3 happens to parse as a date;
            ' otherwise it stays Nothing.
            If DateTime.TryParse(tmpProject_custom_3, Nothing) And Not IsNothing(xDoc.Descendants(XName.Get("project_custom3", "")).Value) Then
                lastDate = New Last_Date_Modified With {
                        .Value = Date.Parse(xDoc.Descendants(XName.Get("project_custom3", "")).Value),
                        .type = ""
                    }
            End If
            Dim billToName As String = xDoc.Descendants(XName.Get("str_assigner", "")).Value
            Dim billToAddress As String = xDoc.Descendants(XName.Get("str_invoice_address1", "")).Value
            Dim billToAddress2 As String = xDoc.Descendants(XName.Get("str_invoice_address2", "")).Value
            Dim billToCity As String = xDoc.Descendants(XName.Get("str_invoice_city", "")).Value
            ' Spaces are removed from the post code, so "123 45" becomes "12345". A missing
            ' element throws here, because Value is Nothing.
            Dim billToPostCode As String = xDoc.Descendants(XName.Get("str_invoice_postcode", "")).Value.Replace(" ", "")
            Dim jobType As String = xDoc.Descendants(XName.Get("project_custom1", "")).Value
            Dim fixedTurnover = New Fixed_Turnover With {
                    .Value = False,
                    .type = ""
                }
            ' Decimal.Parse throws if int_price is missing or not numeric, unlike the date fields,
            ' which are optional.
            Dim expectedTurnover = New Expected_Turnover With {
                    .Value = Decimal.Parse(xDoc.Descendants(XName.Get("int_price", "")).Value),
                    .type = ""
                }
            Dim skadelidtAddress1 As String = xDoc.Descendants(XName.Get("str_workingsite", "")).Value
            Dim hmWorkAddress As String = xDoc.Descendants(XName.Get("str_workingsite", "")).Value
            Dim hmWorkCity As String = xDoc.Descendants(XName.Get("str_city", "")).Value
            Dim skadelidtContactPerson As String = xDoc.Descendants(XName.Get("str_buyername", "")).Value
            Dim skadelidtEmail As String = xDoc.Descendants(XName.Get("str_buyeremail", "")).Value
            Dim skadelidtTelefonnummer As String = xDoc.Descendants(XName.Get("str_buyerphone", "")).Value
            Dim skadenummer As String = xDoc.Descendants(XName.Get("str_invoicemarking", "")).Value
            Dim skadebehandler As String = xDoc.Descendants(XName.Get("str_buyername", "")).Value
            Dim invoiceCopyReceiver As String = "Customer"
            Dim businessArea As String = xDoc.Descendants(XName.Get("project_custom2", "")).Value
            Dim projectManager As String = xDoc.Descendants(XName.Get("int_manager", "")).Value

            Dim tmpProject As New properties() With {
                    .No = no,
                    .Search_Description = searchDescription,
                    .Description = description,
                    .Bill_to_Customer_No = billToCustomerNo,
                    .Creation_Date = customerPriceGroup,
                    .Price_List = priceList,
                    .Starting_Date = startingDate,
                    .Ending_Date = endingDate,
                    .Status = status,
                    .Global_Dimension_1_Code = globalDim1,
                    .Customer_Prospect = customerProject,
                    .Internal_Project = internalProject,
                    .Global_Dimension_2_Code = globalDim2,
                    .Job_Posting_Group = jobpostingGroup,
                    .Last_Date_Modified = lastDate,
                    .Bill_to_Name = billToName,
                    .Bill_to_Address = billToAddress,
                    .Bill_to_Address_2 = billToAddress2,
                    .Bill_to_City = billToCity,
                    .Bill_to_Post_Code = billToPostCode,
                    .Job_Type = jobType,
                    .Fixed_Turnover = fixedTurnover,
                    .Expected_Turnover = expectedTurnover,
                    .Skadelidt_Address_1 = skadelidtAddress1,
                    .HM_Work_Address = hmWorkAddress,
                    .HM_Work_City = hmWorkCity,
                    .Skadelidt_Contact_Person = skadelidtContactPerson,
                    .Skadelidt_E_Mail = skadelidtEmail,
                    .Skadelidt_Telefonnummer = skadelidtTelefonnummer,
                    .Skadenummer = skadenummer,
                    .Skadebehandler = skadebehandler,
                    .Invoice_Receiver = invoiceCopyReceiver,
                    .BusinessArea = businessArea,
                    .Project_Manager = projectManager
                }
            Return tmpProject
        End Function

        ''' <summary>
        ''' Builds a purchase invoice header and, only when the status equals the "definitivbokad"
        ''' value passed in, its lines. The status values come from the caller, so this method holds
        ''' no status numbers itself.
        ''' </summary>
        Public Function SupplierinvoiceMapping(syncData As SupplierinvoiceSyncdata, writebackId As String, supplierinvoiceStatusDefinitivbokad As Integer, supplierinvoiceStatusMakulerad As Integer) As PurchaseInvoice
            Try
                Dim supplierInvoice As New PurchaseInvoice()
                Dim purchaseHeader As New PurchaseInvoicePurchaseHeader()

                'mandatory values
                purchaseHeader.DokumentType = syncData.str_type_of_invoice
                ' The document number is left empty.
                purchaseHeader.No = ""
                purchaseHeader.BuyFromVendorNo = syncData.str_supplier_number
                purchaseHeader.PostingDate = Left(Now.Date, 10)
                purchaseHeader.DueDate = syncData.str_due_date
                purchaseHeader.REKYLNO = writebackId
                ' Net amount is the total minus VAT, with empty strings read as 0. Example: total
                ' "1250" and VAT "250" give 1000.
                purchaseHeader.TotalAmount = Double.Parse(If(syncData.dec_total <> "", syncData.dec_total, "0")) - Double.Parse(If(syncData.dec_vat_amount <> "", syncData.dec_vat_amount, "0"))
                ' Unlike the line above, an empty total is not defaulted here, so it throws a
                ' FormatException.
                purchaseHeader.TotalAmountInclVAT = Double.Parse(syncData.dec_total)
                purchaseHeader.VendorInvoiceNo = syncData.str_invoice_number

                'optional values
                purchaseHeader.DocumentDate = syncData.str_invoice_date
                purchaseHeader.KID = syncData.str_organisation_number
                purchaseHeader.CurrencyCode = syncData.str_currency_code
                purchaseHeader.URL = syncData.document

                ' A cancelled invoice is flagged but still gets a header. Its lines are added only
                ' if the same status also matches the definitivbokad value.
                If syncData.int_status = supplierinvoiceStatusMakulerad Then
                    purchaseHeader.Maculate = "1"
                End If


                ' Lines exist only for invoices in this status; for any other status PurchaseLine
                ' is never assigned.
                If syncData.int_status = supplierinvoiceStatusDefinitivbokad Then

                    Dim lineNo As Integer = 1
                    Dim purchaseLines As New List(Of PurchaseInvoicePurchaseHeaderPurchaseLine)()
                    For Each row In syncData.row
                        ' Rows whose int_insertspcs is 0 are left out, and non-numeric values
                        ' throw. lineNo only advances for kept rows.
                        If Integer.Parse(row.int_insertspcs) = 0 Then Continue For

                        Try
                            Dim rowAmount As Double = Double.Parse(row.dec_amount)

                            Dim chargePercent As Double
                            ' A charge percentage that fails to parse, or is 0, leaves the amount
                            ' unchanged. Example: amount 1000 with charge "10" gives 1100.
                            If Double.TryParse(row.dec_chargepercent, chargePercent) Then
                                If chargePercent <> 0 Then
                                    chargePercent = chargePercent / 100
                                    rowAmount += rowAmount * chargePercent
                                End If
                            End If

                            Dim purchaseLine As New PurchaseInvoicePurchaseHeaderPurchaseLine()
                            purchaseLine.LineNo = lineNo * 10000
                            purchaseLine.Number = row.str_account_number
                            purchaseLine.Type = "Finans"
                            purchaseLine.Description = row.str_account_text
                            ' Cost and amount fields all carry the raw row amount; the charged
                            ' amount is used only for the project unit price below.
                            purchaseLine.DirectUnitCostExVAT = row.dec_amount
                            purchaseLine.UnitCost = row.dec_amount
                            purchaseLine.Amount = row.dec_amount
                            purchaseLine.AmountInclVAT = row.dec_amount

                            ' Only rows tied to a project get a unit price and task and expense
                            ' code 120. Excluded rows post price "0". row.str_project must not be
                            ' Nothing.
                            If row.str_project.Trim <> "" Then
                                purchaseLine.UnitPrice = IIf(row.int_exclude = "1", "0", rowAmount)
                                purchaseLine.ProjectTaskNo = "120"
                                purchaseLine.ExpenseCode = "120"
                            End If

                            purchaseLine.OutstandingAmount = row.dec_amount
                            purchaseLine.FunctionCode = row.str_profit_centre
                            purchaseLine.ProjectNumber = row.str_project
                            purchaseLine.PeriodicStartingDate = row.time_accrual_start_date
                            purchaseLine.PeriodicTemplateCode = row.int_accrual_months
                            purchaseLine.PeriodicInterimAccount = row.str_accrual_counter_account
                            ' Additionally is set for non-excluded rows when the debit method is
                            ' "2" or "3", or the project debit method is "1" or "2". Any one of
                            ' those is enough.
                            If row.int_exclude <> "1" And (row.int_debitmethod = "2" Or row.int_debitmethod = "3" Or row.int_project_debitmethod = "1" Or row.int_project_debitmethod = "2") Then
                                purchaseLine.Additionally = True
                            End If

                            purchaseLines.Add(purchaseLine)
                            lineNo = lineNo + 1
                        Catch e As Exception
                            ' Row failures are wrapped here and then wrapped again by the outer
                            ' catch, so the final message nests both texts.
                            Throw New Exception($"Error on mapping sync data row to PurchaseLine: {e.Message} - {e.InnerException?.Message} - {e.StackTrace}", e)
                        End Try
                    Next

                    purchaseHeader.PurchaseLine = purchaseLines.ToArray()
                End If

                supplierInvoice.PurchaseHeader = purchaseHeader
                Return supplierInvoice
            Catch e As Exception
                ' Any failure, including the parse errors above, surfaces as one Exception with
                ' the original kept as InnerException.
                Throw New Exception($"Error on mapping sync data to PurchaseInvoice: {e.Message} - {e.InnerException?.Message} - {e.StackTrace}", e)
            End Try
        End Function

        ''' <summary>
        ''' Here dec_total is read as the net amount and VAT is added to it. Example: total 1000 and
        ''' VAT 250 give Amount 1000 and Amount_Including_VAT 1250. All four source elements must
        ''' exist and parse, or this throws.
        ''' </summary>
        Public Function SupplierinvoiceMapping(xDoc As XDocument) As properties
            Dim tmpSupplierInvoice As properties = New properties() With {
                    .Document_Date = New Document_Date With {
                        .type = "Edm.DateTime",
                        .Value = Date.Parse(xDoc.Descendants(XName.Get("str_invoice_date", "")).Value)
                    },
                    .Buy_from_Vendor_Name = xDoc.Descendants(XName.Get("str_supplier_name", "")).Value,
                    .Amount = New Amount With {
                        .Value = Decimal.Parse(xDoc.Descendants(XName.Get("dec_total", "")).Value),
                        .type = "Edm.Decimal"
                    },
                    .Vendor_Invoice_No = xDoc.Descendants(XName.Get("str_invoice_number", "")).Value,
                    .Amount_Including_VAT = New Amount_Including_VAT With {
                        .Value = Decimal.Parse(xDoc.Descendants(XName.Get("dec_total", "")).Value) + Decimal.Parse(xDoc.Descendants(XName.Get("dec_vat_amount", "")).Value),
                        .type = "Edm.Decimal"
                    }
                }

            Return tmpSupplierInvoice
        End Function

        ''' <summary>
        ''' Maps one supplier invoice row to a properties object of type Invoice. The work order
        ''' number becomes the task number, and the amount is tagged Edm.Decimal.
        ''' </summary>
        Public Function SupplierinvoiceLindeMapping(row As SupplierinvoiceSyncdataRow) As properties
            Return New properties() With {
                .Document_Type = "Invoice",
                .No = row.str_account_number,
                .Job_No = row.str_project,
                .Job_Task_No = row.int_workorder,
                .Amount = New Amount With {
                    .Value = row.dec_amount,
                    .type = "Edm.Decimal"
                }
            }
        End Function

        ''' <summary>
        ''' XML counterpart of the row overload above. Missing elements give Nothing rather than
        ''' throwing, because Value is read through the VB extension.
        ''' </summary>
        Public Function SupplierinvoiceLindeMapping(xElement As XElement) As properties
            Return New properties() With {
                .Document_Type = "Invoice",
                .No = xElement.Descendants(XName.Get("str_account_number", "")).Value,
                .Job_No = xElement.Descendants(XName.Get("str_project", "")).Value,
                .Job_Task_No = xElement.Descendants(XName.Get("int_workorder", "")).Value,
                .Amount = New Amount With {
                    .Value = xElement.Descendants(XName.Get("dec_amount", "")).Value,
                    .type = "Edm.Decimal"
                }
            }
        End Function

        ''' <summary>
        ''' Category, template code and invoice type are derived first and then placed in a customer
        ''' record. The invoice e-mail fills both e-mail fields.
        ''' </summary>
        Public Function CustomerMapping(customerSyncData As CustomerSyncdata) As CustomerList
            ' An empty or unknown company form becomes "JF10", and that category then drives the
            ' template choice.
            Dim category = TranslateCustomerCategoryToCode(customerSyncData.str_companycodetext)
            Dim templateCode = GetTemplateCode(category, customerSyncData)
            Dim customerInvoiceType As InvoiceType = GetInvoiceType(customerSyncData)
            ' The VAT number is built as "SE" + corporate number + "01". For example "1234567890"
            ' gives "SE123456789001". A Nothing corporate number gives "SE01".
            Return New CustomerList With {
                    .Customer = New Customer With {
                        .No = customerSyncData.str_no,
                        .Name = customerSyncData.str_assigner,
                        .SearchName = customerSyncData.str_assigner,
                        .Address = customerSyncData.str_invoice_address1,
                        .Address2 = customerSyncData.str_invoice_address2,
                        .PostCode = customerSyncData.str_invoice_postcode,
                        .City = customerSyncData.str_invoice_city,
                        .PhoneNo = customerSyncData.str_invoice_mobile,
                        .EMail = customerSyncData.str_invoice_email,
                        .EMailOnInvoice = customerSyncData.str_invoice_email,
                        .GLNNo = customerSyncData.str_einvoice_id,
                        .CustomerCategory = category,
                        .PriceList = customerSyncData.str_pricelist,
                        .RegistrationNo = customerSyncData.str_corporateno,
                        .VATRegistrationNo = $"SE{customerSyncData.str_corporateno}01",
                        .TemplateCode = templateCode,
                        .InvoiceType = customerInvoiceType,
                        .FetchplannerCustomer = False
                    }
                }
        End Function

        ' Om kund har epost utbekommande lägger jag dit EMAIL. 
        ' Annars har kunden en GLN adress och jag sätter då värdet EINVOICEE2B. 
        ' Om kunden varken har epost eller glnadress tar jag till värdet PRINT

        Private Function GetInvoiceType(customerSyncData As CustomerSyncdata) As InvoiceType
            ' E-mail wins even when an e-invoice id is present. Whitespace-only values count as
            ' absent, so "  " falls through to the next check.
            If Not String.IsNullOrWhiteSpace(customerSyncData.str_invoice_email) Then
                Return InvoiceType.EMAIL
            End If
            If Not String.IsNullOrWhiteSpace(customerSyncData.str_einvoice_id) Then
                Return InvoiceType.EINVOICEE2B
            End If
            Return InvoiceType.PRINT
        End Function

        ''' <summary>
        ''' Checks run in order and the first match wins. A private customer that is also flagged
        ''' for build service still gets "PRIVAT". Only the exact string "1" counts for either flag.
        ''' </summary>
        Private Function GetTemplateCode(category As String, customerSyncData As CustomerSyncdata) As String
            Dim templateCode As String

            If customerSyncData.int_private_customer = "1" Then
                templateCode = "PRIVAT"
            ElseIf customerSyncData.int_buildservice = "1" Then
                templateCode = "BYGG FTG"
            ElseIf category = "JF42" Then
                ' Both insurance company categories share one template.
                templateCode = "FÖRSÄKRING"
            ElseIf category = "JF92" Then
                templateCode = "FÖRSÄKRING"
            Else
                templateCode = "FÖRETAGSTD"
            End If
            Return templateCode
        End Function

        ''' <summary>
        ''' Exact lookup with the default comparer, so case and spelling must match. "aktiebolag" in
        ''' lower case falls back to "JF10", as does blank input.
        ''' </summary>
        Public Function TranslateCustomerCategoryToCode(categoryName As String) As String
            If String.IsNullOrWhiteSpace(categoryName) Then
                Return "JF10"
            End If

            Dim categoryCode As String = Nothing
            ' Unmapped names also get the default code rather than an error.
            If CustomerCategoryMap.TryGetValue(categoryName, categoryCode) Then
                Return categoryCode
            End If

            Return "JF10"
        End Function

        ''' <summary>
        ''' Several company forms map to the same code, for example the three partnership names all
        ''' map to "JF31". Keys must stay unique, because a duplicate key makes this initializer
        ''' throw when the type is first used.
        ''' </summary>
        Private Shared ReadOnly CustomerCategoryMap As New Dictionary(Of String, String) From {
            {"Försäkringsaktiebolag", "JF42"},
            {"Bankaktiebolag", "JF93"},
            {"Aktiebolag", "JF49"},
            {"Enskild näringsidkare", "JF21"},
            {"Handelsbolag", "JF31"},
            {"Handelsbolag eller kommanditbolag", "JF31"},
            {"Kommanditbolag", "JF31"},
            {"Ekonomisk förening", "JF51"},
            {"Europakooperativ eller gruppering", "JF96"},
            {"Trossamfund", "JF63"},
            {"Ömsesidigit försäkringsbolag", "JF92"},
            {"Sparbank", "JF93"},
            {"Utländsk juridisk person", "JF96"},
            {"Övrig svensk juridisk person", "JF98"},
            {"Juridisk form ej utredd", "JF98"},
            {"Enkelt bolag", "JF21"},
            {"Ideell förening", "JF61"},
            {"Familjestiftelse", "JF72"},
            {"Statlig enhet", "JF81"},
            {"Landsting", "JF84"},
            {"Regional statlig myndighet", "JF81"},
            {"Värdepappersfond", "JF93"},
            {"Bostadsrättsförening", "JF53"},
            {"Fond eller stiftelse", "JF72"},
            {"Hypoteksförening", "JF51"},
            {"Oskiftat dödsbo", "JF98"},
            {"Partrederie", "JF98"},
            {"Europabolag", "JF96"},
            {"Kooperativ hyresrättsförening", "JF54"},
            {"Europakooperativ", "JF96"},
            {"Samfällighet", "JF62"},
            {"Kommun", "JF82"},
            {"Kommunalförbund", "JF83"},
            {"Offentlig korporation eller anstalt", "JF87"},
            {"Understödsförening", "JF51"},
            {"Arbetslöshetskassa", "JF98"}
           }

        ''' <summary>
        ''' Sends a GET and returns the response message as is. A non-success status code is
        ''' returned, not thrown, so callers must check it.
        ''' </summary>
        Public Async Function MakeRequest(requestUrl As String) As Task(Of HttpResponseMessage)
            Try
                Dim handler = GetHttpClientHandler()
                ' The second argument disposes the handler together with the client only when the
                ' handler was created by GetHttpClientHandler. An injected handler stays usable
                ' for later calls.
                Using client = New HttpClient(handler, _httpClientHandler Is Nothing)
                    ' GetAsync buffers the response body by default, so its content is still
                    ' readable after the client is disposed.
                    Return Await client.GetAsync(requestUrl)
                End Using
            Catch ex As WebException
                ' HttpClient failures such as HttpRequestException are not WebException, so they
                ' reach the general catch and get the "Error in MakeRequest" prefix.
                Throw New Exception($"Error on webrequest {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            Catch ex As Exception
                Throw New Exception($"Error in MakeRequest {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            End Try
        End Function

    End Class


End Namespace
