Namespace Models

    ''' <summary>
    ''' Row of table article, keyed on id by EF convention. Every other column is nullable, so a
    ''' NULL price or category comes back as Nothing rather than zero.
    ''' </summary>
    Public Class article

        Public Property id As Integer
        Public Property str_no As String
        Public Property int_category As Nullable(Of Integer)
        Public Property str_name As String
        Public Property str_description As String
        Public Property int_unit As Nullable(Of Integer)
        Public Property dec_pricebuy As Nullable(Of Decimal)
        Public Property dec_price As Nullable(Of Decimal)
        Public Property int_producttype As Nullable(Of Integer)
        Public Property time_created As Nullable(Of Date)
        Public Property time_modified As Nullable(Of Date)
        ''' <summary>
        ''' A NULL here reads as Nothing, which is distinct from 0; a query filter such as
        ''' int_deleted = 0 leaves out rows where it is NULL.
        ''' </summary>
        Public Property int_deleted As Nullable(Of Integer)
        Public Property int_type As Nullable(Of Integer)
        Public Property int_supplier As Nullable(Of Integer)

    End Class

End Namespace
