Imports System.Xml.Serialization
Namespace Infrastructure.Syncdata
''' <summary>
''' Project sync data read by Export.WorkorderMapping. Like CustomerSyncdata every field is text, named as its
''' element in external_sync.str_data.
''' </summary>
Public Class ProjectSyncData
    ''' <summary>
    ''' Every field is String, so deserialisation accepts any text; a missing element leaves Nothing
    ''' and an empty one gives an empty string.
    ''' </summary>
    Public Property str_no As String
    Public Property str_project As String
    Public Property str_workingsite As String
    ''' <summary>
    ''' The time_* fields are dates held as text; turning them into Date is left to whoever reads
    ''' them.
    ''' </summary>
    Public Property time_created As String
    Public Property time_modified As String
    Public Property time_start As String
    Public Property time_end As String
    Public Property str_pricelist As String
    ''' <summary>
    ''' The int_* fields are numbers or codes held as text, parsed only where a reader needs them.
    ''' </summary>
    Public Property int_status As String
    Public Property int_office As String
    Public Property int_project1 As String
    Public Property int_debitmethod As String
    Public Property int_price As String
    Public Property int_manager As String
    Public Property int_terminatedwithoutfinalinvoice As String
    ''' <summary>
    ''' The two xmldata fields each hold a whole XML fragment as one string.
    ''' </summary>
    Public Property str_custom1_xmldata As String
    Public Property str_custom3_xmldata As String
    Public Property str_customer_category As String
    Public Property str_assigner As String
    Public Property str_invoice_name As String
    Public Property str_invoice_address1 As String
    Public Property str_invoice_address2 As String
    Public Property str_invoice_postcode As String
    Public Property str_city As String
    Public Property str_buyername As String
    Public Property str_buyeremail As String
    Public Property str_buyerphone As String
    Public Property str_invoicemarking As String
End Class
End Namespace
