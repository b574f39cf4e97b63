''' <summary>
''' Entity for table company, keyed on id; str_trashcustomerno may be Nothing.
''' </summary>
Public Class company

    Public Property id As Integer
    Public Property str_trashcustomerno As String

End Class
