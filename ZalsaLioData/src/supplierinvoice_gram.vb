' Plain property holder: an id, length-capped supplier number and field text, one unbounded text
' property, and four nullable integers that may stay unset.
Imports System.ComponentModel.DataAnnotations

Public Class supplierinvoice_gram

    Public Property id As Integer

    Public Property int_supplierinvoice As Nullable(Of Integer)

    <StringLength(16)>
    Public Property str_supplier_number As String

    <StringLength(50)>
    Public Property str_field As String

    ''' <summary>
    ''' No StringLength here, so no length rule is declared for it.
    ''' </summary>
    Public Property str_ngram As String

    Public Property int_processed As Nullable(Of Integer)

    Public Property int_n As Nullable(Of Integer)

    Public Property int_step As Nullable(Of Integer)

End Class
