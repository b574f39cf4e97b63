Namespace DynamicsNav
''' <summary>
''' Request and reply bodies of WS_ImportXMLToNav_Port: each Post*Xml operation takes the XML
''' text as txtXml and answers with return_value (see Export.MakeSoapXml and the reply parsing
''' in the callers). get_IsSingleInstance takes nothing.
''' </summary>
Public Class NavXmlRequest
    Public txtXml As String
End Class

Public Class NavXmlResult
    Public return_value As String
End Class

Public Class get_IsSingleInstance
End Class

Public Class get_IsSingleInstance_Result
    Public return_value As Boolean
End Class

Public Class PostSalesInvoiceXml
    Inherits NavXmlRequest
End Class

Public Class PostSalesInvoiceXml_Result
    Inherits NavXmlResult
End Class

Public Class PostProjectJournalLineXml
    Inherits NavXmlRequest
End Class

Public Class PostProjectJournalLineXml_Result
    Inherits NavXmlResult
End Class

Public Class PostProjectXml
    Inherits NavXmlRequest
End Class

Public Class PostProjectXml_Result
    Inherits NavXmlResult
End Class

Public Class PostPurchaseInvoiceXml
    Inherits NavXmlRequest
End Class

Public Class PostPurchaseInvoiceXml_Result
    Inherits NavXmlResult
End Class
End Namespace
