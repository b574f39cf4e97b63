Imports System.Xml.Serialization
Namespace Infrastructure.Syncdata
''' <summary>
''' Supplier invoice sync data read by Export.SupplierinvoiceMapping. Like CustomerSyncdata every field is text, named as its
''' element in external_sync.str_data.
''' </summary>
Public Class SupplierinvoiceSyncdata
    ''' <summary>
    ''' Header fields of one supplier invoice, all text; the dec_* amounts are kept as written,
    ''' decimal separator included.
    ''' </summary>
    Public Property int_status As String
    Public Property str_type_of_invoice As String
    Public Property str_supplier_number As String
    Public Property str_organisation_number As String
    Public Property str_invoice_number As String
    Public Property str_invoice_date As String
    Public Property str_due_date As String
    Public Property str_currency_code As String
    Public Property dec_total As String
    Public Property dec_vat_amount As String
    Public Property document As String
    ''' <summary>
    ''' XmlElement makes each row a repeated row element directly under the root; without it
    ''' XmlSerializer would expect one wrapping element holding the items.
    ''' </summary>
    <XmlElement("row")>
    Public Property row As SupplierinvoiceSyncdataRow()
End Class

''' <summary>
''' One posting line of the invoice: account, project, amount and per-row flags, all as text.
''' </summary>
Public Class SupplierinvoiceSyncdataRow
    Public Property str_account_number As String
    Public Property str_account_text As String
    Public Property str_project As String
    Public Property str_profit_centre As String
    Public Property dec_amount As String
    Public Property dec_chargepercent As String
    Public Property int_insertspcs As String
    Public Property int_exclude As String
    Public Property int_debitmethod As String
    Public Property int_project_debitmethod As String
    Public Property int_workorder As String
    ''' <summary>
    ''' Accrual settings of the row: start date, number of months and counter account.
    ''' </summary>
    Public Property time_accrual_start_date As String
    Public Property int_accrual_months As String
    Public Property str_accrual_counter_account As String
End Class
End Namespace
