''' <summary>
''' Entity for table imported_pricelist, keyed on id by EF convention; guid_id is a separate
''' nullable Guid, not the key.
''' </summary>
Public Class imported_pricelist

    Public Property id As Integer
    Public Property str_no As String
    Public Property str_name As String
    Public Property int_company As Nullable(Of Integer)
    Public Property int_nodelete As Nullable(Of Integer)
    Public Property guid_id As Nullable(Of Guid)
    Public Property str_note As String

End Class
