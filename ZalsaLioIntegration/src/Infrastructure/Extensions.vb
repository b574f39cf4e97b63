' Provides a String-to-nullable-date parsing extension.
Namespace Infrastructure
Public Module Extensions
    <System.Runtime.CompilerServices.Extension>
    Public Function ToNullableDate(value As String) As DateTime?
        Dim result As DateTime
        ' Comparing a DateTime to Nothing checks against DateTime.MinValue, so a parsed MinValue
        ' also yields Nothing.
        If DateTime.TryParse(value, result) And (result <> Nothing) Then
            Return result
        Else
            Return Nothing
        End If
    End Function
End Module
End Namespace
