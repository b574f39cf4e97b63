Namespace Models

    ''' <summary>
    ''' Row of table workorder, keyed on id by EF convention.
    ''' </summary>
    Public Class workorder

        Public Property id As Integer
        Public Property int_project0 As Nullable(Of Integer)
        Public Property int_project1 As Nullable(Of Integer)
        Public Property int_project2 As Nullable(Of Integer)
        Public Property int_company As Nullable(Of Integer)
        Public Property str_workingsite As String
        ''' <summary>
        ''' Unlike in workorderview, int_status is a plain Integer, so it maps to a required column
        ''' and EF cannot materialize a row whose int_status is NULL. A new workorder saved without
        ''' setting it stores 0.
        ''' </summary>
        Public Property int_status As Integer
        ''' <summary>
        ''' time_end is text, so EF does no date conversion on it, and ordering on it is textual.
        ''' </summary>
        Public Property time_end As String
        Public Property time_created As Nullable(Of Date)
        Public Property time_modified As Nullable(Of Date)
        Public Property str_description As String
        Public Property str_contactperson As String
        Public Property str_contactphone As String
        Public Property int_ordertype As Nullable(Of Integer)
        Public Property int_manager As Nullable(Of Integer)
        Public Property str_contactemail As String
        Public Property str_external_reference As String
        Public Property int_custom2 As Nullable(Of Integer)
        Public Property int_custom6 As Nullable(Of Integer)
        Public Property str_external_system As String

    End Class

End Namespace
