''' <summary>
''' Entity for table imported_account, keyed on id. int_inactive and int_nodelete are nullable
''' integers, so NULL is distinct from 0 in queries.
''' </summary>
Public Class imported_account

    Public Property id As Integer
    Public Property int_company As Nullable(Of Integer)
    Public Property str_number As String
    Public Property str_text As String
    Public Property int_projectallowed As Nullable(Of Integer)
    Public Property int_profitcentreallowed As Nullable(Of Integer)
    Public Property int_nodelete As Nullable(Of Integer)
    Public Property int_inactive As Nullable(Of Integer)

End Class
