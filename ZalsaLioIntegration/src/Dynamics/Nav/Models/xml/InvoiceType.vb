' Invoice kinds marked serializable, typed in XML with an empty namespace.
Namespace Dynamics.Nav.Models.xml
<Serializable()>
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="")>
Public Enum InvoiceType
    [PRINT]
    EMAIL
    EINVOICEEHF
    EINVOICEE2B
End Enum
End Namespace
