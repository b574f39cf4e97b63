''' <summary>
''' Entity for table supplierinvoice, keyed on id; int_status may be Nothing.
''' </summary>
Public Class supplierinvoice

    Public Property id As Integer
    Public Property int_status As Nullable(Of Integer)
    Public Property str_supplier_number As String

End Class
