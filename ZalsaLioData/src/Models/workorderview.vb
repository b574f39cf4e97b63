Namespace Models

    ''' <summary>
    ''' EF reads this by the name workorderview, keyed on id. Here int_status is nullable, so a NULL
    ''' status reads as Nothing instead of failing.
    ''' </summary>
    Public Class workorderview

        Public Property id As Integer
        Public Property int_project0 As Nullable(Of Integer)
        Public Property int_project1 As Nullable(Of Integer)
        Public Property int_project2 As Nullable(Of Integer)
        Public Property int_company As Nullable(Of Integer)
        Public Property int_status As Nullable(Of Integer)

    End Class

End Namespace
