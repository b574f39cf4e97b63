Namespace Models

    ''' <summary>
    ''' Row of table project, keyed on id; int_project0 to int_project2 are three separate nullable
    ''' integer columns.
    ''' </summary>
    Public Class project

        Public Property id As Integer
        Public Property int_project0 As Nullable(Of Integer)
        Public Property int_project1 As Nullable(Of Integer)
        Public Property int_project2 As Nullable(Of Integer)
        Public Property int_company As Nullable(Of Integer)
        Public Property str_workingsite As String
        Public Property int_status As Nullable(Of Integer)
        ''' <summary>
        ''' time_end is text, not a date, so EF does no date conversion on it and any comparison on
        ''' it is a string comparison.
        ''' </summary>
        Public Property time_end As String
        Public Property time_created As Nullable(Of Date)
        Public Property time_modified As Nullable(Of Date)
        Public Property int_manager As Nullable(Of Integer)

    End Class

End Namespace
