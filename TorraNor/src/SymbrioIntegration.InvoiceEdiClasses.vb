' Maps Symbrio extended invoice XML, with every element looked up in one fixed namespace, into the
' program's EDI header and row objects, and declares plain data classes for invoice heads, invoice
' lines and account lines. The header classes parse the whole XML document from the first string
' of the first header array, take the first InvoiceHead element and copy selected fields into
' inherited properties. The row classes take one line element, round-trip it through XmlDocument
' back to XElement, and read the article, price, quantity and unit. The invoice and order variants
' differ in which elements feed the date, marking and order number, and in how numbers are parsed.
' The customer and supplier predicates parse a raw line on their own and run a case-insensitive
' substring test.
#Region "Imports"

Imports System.Web
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Xml
Imports System.Net.Mail
Imports TorraNor.Rekyl.Pricelist
Imports ZalsaLio.Container
Imports ZalsaLio.Services
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Integration.Types
#End Region

Partial Public Module SymbrioIntegration

    Partial Public Class SymbrioInvoiceHead

        ''' <summary>
        ''' XmlElement on a list makes the serializer write each line as a repeated InvoiceLine
        ''' element directly under the head, with no wrapping list element.
        ''' </summary>
        <System.Xml.Serialization.XmlElement(ElementName:="InvoiceLine")>
        Public Property InvoiceLineList As List(Of SymbrioInvoicLine)

        Public Property InvoiceDate As DateTime
        Public Property ArrivalDate As DateTime
        Public Property InvoiceDueDate As DateTime
        Public Property TotalSum As Double
        Public Property VatSum As Double
        Public Property NetSum As Double
        Public Property NetAjustment As Double
        Public Property Currency As String
        Public Property PaymentReference As String
        Public Property AccountHolder1 As String
        Public Property AccountHolder2 As String
        Public Property PurchaserCompanyCode As String
        Public Property PurchaserCompanyName As String
        Public Property PurchaserIdentification As String
        Public Property PurchaserDivisionCode As String

        Public Property PurchaserAddress As String
        Public Property PurchaserPostalCode As String
        Public Property PurchaserCity As String
        Public Property PurchaserCountry As String
        Public Property SupplierIdentification As String
        Public Property SupplierCompanyName As String
        Public Property SupplierAddress As String
        Public Property SupplierPostalCode As String
        Public Property SupplierCity As String
        Public Property SupplierCountry As String
        Public Property DeliveryReceiver As String
        Public Property DeliveryAddress As String
        Public Property DeliveryPostalCode As String
        Public Property DelivetCity As String
        Public Property DeliveryCountry As String
        Public Property PurchaserReference As String
        Public Property SupplierNote As String
        Public Property InvoiceSourse As String
        Public Property OrderHeadId As String
        Public Property SupplierOrderNo As String
        Public Property SupplierDeliveryNoteNo As String
        Public Property OrderType As String
        Public Property WorkorderNo As String

    End Class

    ''' <summary>
    ''' One invoice line, used as the element type of InvoiceLineList; AccountLine nests the account
    ''' allocation for the line.
    ''' </summary>
    Public Class SymbrioInvoicLine
        Public Property InvoiceLineId As String
        Public Property ArticleNo As String
        Public Property ArticleBranchNo As String
        Public Property ArticleName As String
        Public Property Quantity As Double
        Public Property QuantityMeasurement As String
        Public Property DeliveryDate As DateTime
        Public Property NetPrice As Double
        Public Property LineSum As Double
        Public Property Vat As Double
        Public Property BranchName As String
        Public Property SupplierNote As String
        Public Property OrderLinePosition As String
        Public Property AccountLine As SymbrioAccountLine

    End Class


    Partial Public Class SymbrioInvoiceEdiHeader
        Inherits EdiHeader

        ''' <summary>
        ''' Only headerLines.First.First is read, so the whole XML document must arrive as the first
        ''' string of the first array; an empty list throws from First.
        ''' </summary>
        Public Overrides Sub Parser(headerLines As List(Of String()))
            Dim edifil As New XDocument
            edifil = XDocument.Parse(headerLines.First.First)
            Dim myDeclares = SymbrioExtInvoice.FromXml(edifil)
            Dim elements As IEnumerable(Of XElement)
            elements = edifil.Root.Descendants(
                    XName.Get("Routing", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))
            ' After this assignment, elements holds the InvoiceHead descendants. Every field below
            ' is read from the first of them, and a document without InvoiceHead throws at First.
            elements = edifil.Root.Descendants(
                    XName.Get("InvoiceHead", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))
            Dim lineElements As IEnumerable(Of XElement)
            lineElements = edifil.Root.Descendants(
                        XName.Get("InvoiceLine", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))

            ' Value on the matched sequence gives the text of the first InvoiceDate, or Nothing
            ' when there is none; the If then yields an empty string, which CDate cannot convert,
            ' so a missing date throws rather than leaving Date unset. CDate reads the text with
            ' the current culture.
            [Date] = CDate(If(elements.First.Descendants(
                    XName.Get("InvoiceDate", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, ""))

            ' Each If falls back to an empty string, so a missing element leaves these string
            ' properties empty rather than Nothing.
            OurRef = If(elements.First.Descendants(
                XName.Get("PurchaserReference", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")
            ' XName matching is case-sensitive, so the element must be spelled WorkOrderNo exactly
            ' for OurMarking to be filled.
            OurMarking = If(elements.First.Descendants(
                    XName.Get("WorkOrderNo", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")
            OrderNumber = If(elements.First.Descendants(
                    XName.Get("SupplierOrderNo", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")
            OurRef = If(elements.First.Descendants(
                    XName.Get("PurchaserReference", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")

            Suppliername = If(elements.First.Descendants(
                    XName.Get("SupplierCompanyName", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")
        End Sub

        ''' <summary>
        ''' Parses one raw line as a full XML document and checks, ignoring case, whether the first
        ''' PurchaserCompanyCode contains the test value; for example, code "AB1234" with test "b12"
        ''' returns True. A line without that element gives Nothing, and calling ToLower on it
        ''' throws.
        ''' </summary>
        Public Overrides Function CustomerNumberPredicate(line As String, customerNumberTest As String) As Boolean
            Dim edifil As New XDocument
            edifil = XDocument.Parse(line)

            Return edifil.Root.Descendants(
                    XName.Get("PurchaserCompanyCode", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).
                Value.ToLower.Contains(customerNumberTest.ToLower)
        End Function

        ''' <summary>
        ''' Returns the same array, so later steps see the file lines exactly as they were read.
        ''' </summary>
        Public Overrides Function PreProcessEdiFile(fileLines() As String) As String()
            Return fileLines
        End Function

        ''' <summary>
        ''' Despite its name, this matches against SupplierIdentification, not SupplierCompanyName,
        ''' using the same case-insensitive substring test and throwing the same way when the
        ''' element is absent.
        ''' </summary>
        Public Overrides Function SupplierNamePredicate(line As String, supplierNameTest As String) As Boolean
            Dim edifil As New XDocument
            edifil = XDocument.Parse(line)

            Return edifil.Root.Descendants(
                    XName.Get("SupplierIdentification", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).
                Value.ToLower.Contains(supplierNameTest.ToLower)
        End Function
    End Class

    Partial Public Class SymbrioInvoiceEdiRow
        Inherits EdiRow


        Public Sub New()
        End Sub

        ''' <summary>
        ''' Turns the LINQ node into text and loads it into an XmlDocument so that the XmlNode
        ''' overload of Parser can run; Parser then rebuilds an XElement from OuterXml. For an
        ''' element node, FirstChild is that element, because XNode text has no XML declaration in
        ''' front of it.
        ''' </summary>
        Public Sub New(row As XNode)
            Dim doc As New XmlDocument
            doc.LoadXml(row.ToString)
            Dim node = doc.FirstChild
            Parser(node)

        End Sub

        ''' <summary>
        ''' The string-array overload does nothing; rows of this type are filled through the XmlNode
        ''' overload.
        ''' </summary>
        Public Overrides Sub Parser(rowLines As List(Of String()))
        End Sub

        ''' <summary>
        ''' Descendants skips the row element itself and searches all nested levels. Each field
        ''' takes its first match, and a missing ArticleNo, ArticleName or QuantityMeasurement
        ''' leaves that property Nothing.
        ''' </summary>
        Public Overrides Sub Parser(rowLines As XmlNode)
            Dim row As XElement
            row = XElement.Parse(rowLines.OuterXml)
            ArtNo = row.Descendants(
                XName.Get("ArticleNo", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value
            Description = row.Descendants(
                XName.Get("ArticleName", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value

            ' The toSQLdec result is converted with the invariant culture, so a dot is always the
            ' decimal separator. For example, "12.50" reads as 12.5 in every culture.
            Pricebuy = Convert.ToDouble(toSQLdec(row.Descendants(
                XName.Get("NetPrice", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value), System.Globalization.CultureInfo.InvariantCulture)

            ' Qty goes through the same toSQLdec step and invariant conversion as Pricebuy.
            Qty = Convert.ToDouble(toSQLdec(row.Descendants(
                XName.Get("Quantity", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value), System.Globalization.CultureInfo.InvariantCulture)

            Unit = row.Descendants(
                XName.Get("QuantityMeasurement", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value
        End Sub

    End Class


    Partial Public Class SymbrioOrderEdiHeader
        Inherits EdiHeader

        ''' <summary>
        ''' Handles the document the same way as the invoice header, with the same First calls that
        ''' throw on an empty list or a missing InvoiceHead.
        ''' </summary>
        Public Overrides Sub Parser(headerLines As List(Of String()))
            Dim edifil As New XDocument
            edifil = XDocument.Parse(headerLines.First.First)
            Dim myDeclares = SymbrioExtInvoice.FromXml(edifil)
            Dim elements As IEnumerable(Of XElement)
            elements = edifil.Root.Descendants(
                    XName.Get("Routing", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))
            elements = edifil.Root.Descendants(
                    XName.Get("InvoiceHead", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))
            Dim lineElements As IEnumerable(Of XElement)
            lineElements = edifil.Root.Descendants(
                        XName.Get("InvoiceLine", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151"))

            ' Here Date comes from ArrivalDate instead of InvoiceDate; an absent ArrivalDate again
            ' reaches CDate as an empty string and throws.
            [Date] = CDate(If(elements.First.Descendants(
                    XName.Get("ArrivalDate", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, ""))

            OurRef = If(elements.First.Descendants(
                    XName.Get("PurchaserReference", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")
            ' OurMarking comes from AccountRef and OrderNumber from OrderHeadID; XName matching is
            ' case-sensitive, so both names must match exactly.
            OurMarking = If(elements.First.Descendants(
                    XName.Get("AccountRef", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")
            OrderNumber = If(elements.First.Descendants(
                    XName.Get("OrderHeadID", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")

            Suppliername = If(elements.First.Descendants(
                    XName.Get("SupplierCompanyName", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, "")
        End Sub

        ''' <summary>
        ''' Runs the same test as the invoice header's customer predicate: a case-insensitive
        ''' substring match on the first PurchaserCompanyCode.
        ''' </summary>
        Public Overrides Function CustomerNumberPredicate(line As String, customerNumberTest As String) As Boolean
            Dim edifil As New XDocument
            edifil = XDocument.Parse(line)

            Return edifil.Root.Descendants(
                    XName.Get("PurchaserCompanyCode", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).
                Value.ToLower.Contains(customerNumberTest.ToLower)
        End Function

        Public Overrides Function PreProcessEdiFile(fileLines() As String) As String()

            Return fileLines
        End Function

        ''' <summary>
        ''' Like the invoice variant, this reads SupplierIdentification, and ToLower throws when
        ''' that element is absent.
        ''' </summary>
        Public Overrides Function SupplierNamePredicate(line As String, supplierNameTest As String) As Boolean
            Dim edifil As New XDocument
            edifil = XDocument.Parse(line)

            Return edifil.Root.Descendants(
                    XName.Get("SupplierIdentification", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).
                Value.ToLower.Contains(supplierNameTest.ToLower)
        End Function
    End Class

    Partial Public Class SymbrioOrderEdiRow
        Inherits EdiRow


        Public Sub New()
        End Sub

        ''' <summary>
        ''' Runs the same XmlDocument round trip as the invoice row before parsing.
        ''' </summary>
        Public Sub New(row As XNode)
            Dim doc As New XmlDocument
            doc.LoadXml(row.ToString)
            Dim node = doc.FirstChild
            Parser(node)

        End Sub

        Public Overrides Sub Parser(rowLines As List(Of String()))
        End Sub

        ''' <summary>
        ''' Reads the same elements as the invoice row; only the number parsing differs.
        ''' </summary>
        Public Overrides Sub Parser(rowLines As XmlNode)
            Dim row As XElement
            row = XElement.Parse(rowLines.OuterXml)
            ArtNo = row.Descendants(
                XName.Get("ArticleNo", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value
            Description = row.Descendants(
                XName.Get("ArticleName", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value


            ' CDbl reads the text with the current culture after each dot is replaced by a comma;
            ' a value CDbl cannot convert throws here, before the invariant parse below runs.
            Pricebuy = CDbl(toSQLdec(Replace(row.Descendants(
                XName.Get("NetPrice", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, ".", ",")))

            Qty = CDbl(toSQLdec(Replace(row.Descendants(
                XName.Get("Quantity", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, ".", ",")))


            ' Double.Parse reads the value with the invariant culture, so a dot is the decimal
            ' separator. An empty or absent value throws.
            Pricebuy = Double.Parse(row.Descendants(
                XName.Get("NetPrice", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, System.Globalization.CultureInfo.InvariantCulture)

            ' With the default number styles, a comma is read as a thousands separator, so
            ' "1,000.5" gives 1000.5 and "2,5" gives 25.
            Qty = Double.Parse(row.Descendants(
                XName.Get("Quantity", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value, System.Globalization.CultureInfo.InvariantCulture)


            ' Unit keeps the raw measurement text, or Nothing when QuantityMeasurement is absent.
            Unit = row.Descendants(
                XName.Get("QuantityMeasurement", "http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151")).Value
        End Sub

    End Class


    ''' <summary>
    ''' Account allocation attached to an invoice line: an amount, the authorizer's name, email and
    ''' code, and a nested SymbrioAccountRef.
    ''' </summary>
    Public Class SymbrioAccountLine

        Public Property Amount As Double

        Public Property AuthorizerFirstName As String


        Public Property AuthorizerLastName As String

        Public Property AuthorizerEmail As String

        Public Property AuthorizerPlCode As String

        Public Property AccountRef As SymbrioAccountRef

    End Class

End Module
