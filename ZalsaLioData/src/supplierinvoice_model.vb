' Plain property holder: a supplier id capped at 50 characters, an unbounded text property and two
' nullable integers.
Imports System.ComponentModel.DataAnnotations

Public Class supplierinvoice_model

    Public Property id As Integer

    <StringLength(50)>
    Public Property str_supplier_id As String

    Public Property str_index As String

    Public Property int_n As Nullable(Of Integer)

    Public Property int_step As Nullable(Of Integer)

End Class
