''' <summary>
''' Holds a count paired with a period string, both fixed when the object is built.
''' </summary>
Public Class AccrualInvoiceTimesAndPeriodRespons
    Public Property Times As Integer
    Public Property Period As String

    Public Sub New(times As Integer, period As String)
        Me.Times = times
        Me.Period = period
    End Sub

End Class
