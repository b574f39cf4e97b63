' Holds one fixed asset record: number, name, VAT number, blocked flag and ETag.
Namespace Dynamics.Nav.Models
Class Cust_FixedAsset
    Public Property No As String
    Public Property Name As String
    Public Property VAT_Registration_No As String
    Public Property Blocked As Boolean
    Public Property ETag As String
End Class
End Namespace
