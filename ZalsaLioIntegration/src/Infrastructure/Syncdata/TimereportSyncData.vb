Imports System.Xml.Serialization
Namespace Infrastructure.Syncdata
''' <summary>
''' Time report sync data read by Export.TimereportMapping. Like CustomerSyncdata every field is text, named as its
''' element in external_sync.str_data.
''' </summary>
Public Class TimereportSyncData
    Public Property id As String
    Public Property str_project As String
    Public Property str_description As String
    Public Property time_date As String
    Public Property int_salesman As String
    Public Property int_office As String
    Public Property str_project_custom3_xmldata As String
    <XmlElement("row")>
    Public Property row As TimereportSyncdataRow()
End Class

Public Class TimereportSyncdataRow
    Public Property str_article_no As String
    Public Property str_category As String
    Public Property str_unit As String
    Public Property dec_quantity As String
    Public Property dec_price As String
    Public Property dec_pricebuy As String
    Public Property int_nocost As String
End Class
End Namespace
