''' <summary>
''' Entity for table imported_project, keyed on id. Its beginning and end dates are text columns, so
''' EF neither parses nor validates them; int_closed and int_nodelete are nullable integers, so NULL
''' differs from 0 in filters.
''' </summary>
Public Class imported_project

    Public Property id As Integer
    Public Property int_company As Nullable(Of Integer)
    Public Property str_code_of_project As String
    Public Property str_name As String
    Public Property str_date_of_beginning As String
    Public Property str_date_of_end As String
    Public Property str_responsible_of_project As String
    Public Property str_customer_number As String
    Public Property str_customer_name As String
    Public Property str_customer_order_number As String
    Public Property str_customer_reference_name As String
    Public Property str_telephone As String
    Public Property int_closed As Nullable(Of Integer)
    Public Property int_nodelete As Nullable(Of Integer)

End Class
