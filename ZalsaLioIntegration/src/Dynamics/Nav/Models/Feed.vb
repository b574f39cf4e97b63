Imports System.Xml.Linq
Namespace Dynamics.Nav.Models
''' <summary>
''' One OData Atom page as NavImporter reads it: each entry's m:properties become a Content.
''' </summary>
Public Class Feed
    Public Property Entries As New List(Of Content)

    Public Sub New()
    End Sub

    Public Sub New(xml As XDocument)
        Dim m As XNamespace = "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata"
        For Each props In xml.Descendants(m + "properties")
            Entries.Add(New Content(props))
        Next
    End Sub
End Class

''' <summary>
''' The d:* fields of one entry by local name; a field the entry lacks gives Nothing.
''' </summary>
Public Class Content
    Private ReadOnly _values As New Dictionary(Of String, String)

    Public Sub New(properties As XElement)
        For Each e In properties.Elements()
            _values(e.Name.LocalName) = e.Value
        Next
    End Sub

    Default Public ReadOnly Property Item(name As String) As String
        Get
            Dim value As String = Nothing
            _values.TryGetValue(name, value)
            Return value
        End Get
    End Property
End Class
End Namespace
