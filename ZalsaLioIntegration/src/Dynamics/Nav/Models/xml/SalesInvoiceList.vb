Imports System.Xml.Serialization
Namespace Dynamics.Nav.Models.xml
''' <summary>
''' Sales invoice posted with PostSalesInvoiceXml.
''' </summary>
Public Class SalesInvoiceList
    ''' <summary>
    ''' There is exactly one header per post; its lines and time report ids are repeated elements
    ''' inside it.
    ''' </summary>
    Public Property SalesInvoiceHeader As SalesInvoiceListSalesInvoiceHeader
End Class

Public Class SalesInvoiceListSalesInvoiceHeader
    Public Property SellToCustomerNo As String
    Public Property BillToCustomerNo As String
    Public Property BillToCustomerName As String
    Public Property BillToCustomerAddress As String
    Public Property BillToCustomerAddress2 As String
    Public Property BillToCity As String
    Public Property YourReference As String
    ''' <summary>
    ''' PostingDate and DocumentDate are strings, so their format is set by the code filling them.
    ''' </summary>
    Public Property PostingDate As String
    Public Property ShortcutDimension1Code As String
    Public Property ShortcutDimension2Code As String
    Public Property ManuallyInvoice As String
    Public Property GenBusPostingGroup As String
    Public Property SellToCustomerName As String
    Public Property SellToCustomerAddress As String
    Public Property SellToCustomerAddress2 As String
    Public Property SellToCity As String
    Public Property BillToPostCode As String
    Public Property SellToPostCode As String
    Public Property DocumentDate As String
    Public Property InvoiceReceiver As String
    Public Property ProjectNo As String
    Public Property ProjectManagerCode As String
    ''' <summary>
    ''' MelroroNo is an Integer, so it is always written, as 0 when unset, unlike the string
    ''' members, which are left out when Nothing.
    ''' </summary>
    Public Property MelroroNo As Integer
    Public Property InvoiceRemark As String
    Public Property SalespersonCode As String
    ''' <summary>
    ''' XmlElement flattens the array: each line becomes its own SalesInvoiceLine element directly
    ''' inside the header, so three lines give three siblings and no wrapper.
    ''' </summary>
    <XmlElement("SalesInvoiceLine")>
    Public Property SalesInvoiceLine As SalesInvoiceListSalesInvoiceHeaderSalesInvoiceLine()
    ''' <summary>
    ''' Time report ids are flattened the same way: each string becomes a TimereportIdLine element
    ''' with the id as its text, and a Nothing array writes none.
    ''' </summary>
    <XmlElement("TimereportIdLine")>
    Public Property TimereportIdLine As String()
End Class

Public Class SalesInvoiceListSalesInvoiceHeaderSalesInvoiceLine
    Public Property LineNo As Integer
    Public Property Type As String
    Public Property Number As String
    Public Property Description As String
    Public Property Description2 As String
    ''' <summary>
    ''' Quantity, unit price, amount and discount percentage are all strings, so the caller sets
    ''' their number format; LineNo is the only numeric member on a line.
    ''' </summary>
    Public Property Quantity As String
    Public Property UnitPriceExVat As String
    Public Property Amount As String
    Public Property DepartmentCode As String
    Public Property FunctionCode As String
    Public Property ProjectNumber As String
    Public Property UnitOfMeasureCode As String
    Public Property LineDiscountPct As String
End Class
End Namespace
