Imports System.Xml.Serialization
Namespace Dynamics.Nav.Models.xml
''' <summary>
''' Supplier invoice posted with PostPurchaseInvoiceXml.
''' </summary>
Public Class PurchaseInvoice
    ''' <summary>
    ''' There is one header per document, and the lines hang off the header, not off this root.
    ''' </summary>
    Public Property PurchaseHeader As PurchaseInvoicePurchaseHeader
End Class

Public Class PurchaseInvoicePurchaseHeader
    Public Property DokumentType As String
    Public Property No As String
    Public Property BuyFromVendorNo As String
    Public Property PostingDate As String
    Public Property DueDate As String
    Public Property REKYLNO As String
    ''' <summary>
    ''' Both totals are Doubles, so they are always written, as 0 when unset, unlike the string
    ''' amounts on the lines.
    ''' </summary>
    Public Property TotalAmount As Double
    Public Property TotalAmountInclVAT As Double
    Public Property VendorInvoiceNo As String
    Public Property DocumentDate As String
    Public Property KID As String
    Public Property CurrencyCode As String
    Public Property URL As String
    Public Property Maculate As String
    ''' <summary>
    ''' XmlElement makes each line a repeated PurchaseLine element directly under the header, with
    ''' no wrapping element. Two lines give two sibling PurchaseLine elements, and a Nothing array
    ''' gives none.
    ''' </summary>
    <XmlElement("PurchaseLine")>
    Public Property PurchaseLine As PurchaseInvoicePurchaseHeaderPurchaseLine()
End Class

Public Class PurchaseInvoicePurchaseHeaderPurchaseLine
    Public Property LineNo As Integer
    Public Property Number As String
    Public Property Type As String
    Public Property Description As String
    ''' <summary>
    ''' Every amount on a line is a string, so the caller formats the numbers itself.
    ''' </summary>
    Public Property DirectUnitCostExVAT As String
    Public Property UnitCost As String
    Public Property Amount As String
    Public Property AmountInclVAT As String
    Public Property UnitPrice As String
    Public Property ProjectTaskNo As String
    Public Property ExpenseCode As String
    Public Property OutstandingAmount As String
    Public Property FunctionCode As String
    Public Property ProjectNumber As String
    Public Property PeriodicStartingDate As String
    Public Property PeriodicTemplateCode As String
    Public Property PeriodicInterimAccount As String
    ''' <summary>
    ''' This is the only Boolean on a line, so it is written as false when unset.
    ''' </summary>
    Public Property Additionally As Boolean
End Class
End Namespace
