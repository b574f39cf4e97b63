''' <summary>
''' Entity for table object_value, keyed on id. int_parent is a plain nullable integer with no
''' navigation property, so a parent row must be loaded by a separate query on that value;
''' str_xmldata is unparsed text.
''' </summary>
Public Class object_value

    Public Property id As Integer
    Public Property int_property As Nullable(Of Integer)
    Public Property int_no As Nullable(Of Integer)
    Public Property str_name As String
    Public Property str_cssclass As String
    Public Property int_sort As Nullable(Of Integer)
    Public Property int_parent As Nullable(Of Integer)
    Public Property str_parameter As String
    Public Property str_access As String
    Public Property time_created As Nullable(Of Date)
    Public Property time_modified As Nullable(Of Date)
    Public Property str_icon As String
    Public Property str_xmldata As String

End Class
