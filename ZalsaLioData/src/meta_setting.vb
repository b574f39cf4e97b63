''' <summary>
''' Entity for table meta_setting, keyed on id; each row pairs a str_property string with a
''' str_value string, and either may be Nothing.
''' </summary>
Public Class meta_setting

    Public Property id As Integer
    Public Property str_property As String
    Public Property str_value As String
    Public Property time_created As Nullable(Of Date)
    Public Property time_modified As Nullable(Of Date)
    Public Property int_fieldtype As Nullable(Of Integer)
    Public Property str_description As String

End Class
