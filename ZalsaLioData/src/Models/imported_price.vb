Namespace Models

    ''' <summary>
    ''' Row of table imported_price, keyed on id by EF convention.
    ''' </summary>
    Public Class imported_price

        Public Property id As Integer
        Public Property str_pricelist As String
        Public Property str_no As String
        Public Property dec_price As Nullable(Of Decimal)
        Public Property int_company As Nullable(Of Integer)
        Public Property int_nodelete As Nullable(Of Integer)
        Public Property guid_id As Nullable(Of Guid)
        ''' <summary>
        ''' Both date bounds are nullable. A filter like date_start &lt;= today drops rows whose
        ''' date_start is NULL, since SQL comparisons with NULL are never true.
        ''' </summary>
        Public Property date_start As Nullable(Of Date)
        Public Property date_end As Nullable(Of Date)
        Public Property date_modified As Nullable(Of Date)

    End Class

End Namespace
