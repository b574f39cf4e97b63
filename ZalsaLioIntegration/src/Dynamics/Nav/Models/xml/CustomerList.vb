Namespace Dynamics.Nav.Models.xml
''' <summary>
''' Customer posted with PostCustomerXml.
''' </summary>
Public Class CustomerList
    ''' <summary>
    ''' The root holds a single Customer, not a collection, so one post carries one customer.
    ''' </summary>
    Public Property Customer As Customer
End Class

Public Class Customer
    Public Property No As String
    Public Property Name As String
    Public Property SearchName As String
    Public Property Address As String
    Public Property Address2 As String
    Public Property PostCode As String
    Public Property City As String
    Public Property PhoneNo As String
    Public Property EMail As String
    Public Property EMailOnInvoice As String
    Public Property GLNNo As String
    Public Property CustomerCategory As String
    Public Property PriceList As String
    Public Property RegistrationNo As String
    Public Property VATRegistrationNo As String
    Public Property TemplateCode As String
    Public Property InvoiceType As InvoiceType
    ''' <summary>
    ''' Because this is a Boolean, XmlSerializer always writes it, as false when never set. A String
    ''' member left Nothing is left out of the output instead.
    ''' </summary>
    Public Property FetchplannerCustomer As Boolean
End Class

''' <summary>
''' The replies are read as XML text (ParseTransactionResult); these types carry nothing.
''' </summary>
Public Class PostSalesInvoiceResponse
End Class

Public Class PostPurchaseInvoiceResponse
End Class
End Namespace
