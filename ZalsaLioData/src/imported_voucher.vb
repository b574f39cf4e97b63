''' <summary>
''' Entity for table imported_voucher, keyed on id. time_date is stored as text, so EF leaves it
''' unparsed. int_deleted and int_nodelete are nullable integers, so filters comparing them with 0
''' leave out rows where they are NULL.
''' </summary>
Public Class imported_voucher

    Public Property id As Integer
    Public Property int_documentno As Nullable(Of Integer)
    Public Property str_type As String
    Public Property int_company As Nullable(Of Integer)
    Public Property time_date As String
    Public Property str_info As String
    Public Property dec_sum As Nullable(Of Decimal)
    Public Property int_project0 As Nullable(Of Integer)
    Public Property int_project1 As Nullable(Of Integer)
    Public Property int_project2 As Nullable(Of Integer)
    Public Property int_verification As Nullable(Of Integer)
    Public Property int_row As Nullable(Of Integer)
    Public Property int_nodelete As Nullable(Of Integer)
    Public Property str_account_number As String
    Public Property int_deleted As Nullable(Of Integer)
    Public Property str_project As String

End Class
