' Supplies this module's database context and current time, and lets callers swap in a fixed
' context, a factory or a fixed time through the public properties.
Partial Module NavIntegration

    Public Property RekylContextOverride As ZalsaLio.Data.Models.RekylContext = Nothing
    Public Property RekylContextFactory As Func(Of ZalsaLio.Data.Models.RekylContext) = Nothing
    Public Property DateTimeOverride As DateTime? = Nothing

    Private Function CreateRekylContext() As ZalsaLio.Data.Models.RekylContext

        ' The factory wins when both are set; the override is used only when the factory is
        ' Nothing.
        If RekylContextOverride Is Nothing And RekylContextFactory Is Nothing Then
            Return New ZalsaLio.Data.Models.RekylContext(RekylCommon.dsn)
        ElseIf RekylContextFactory IsNot Nothing Then
            Return RekylContextFactory.Invoke()
        End If
        Return RekylContextOverride
    End Function

    Private Function GetDateTimeNow() As DateTime

        ' When set, the override returns the same fixed time on every call.
        If DateTimeOverride Is Nothing Then
            Return DateAndTime.Now
        End If
        Return DateTimeOverride.Value
    End Function

End Module
