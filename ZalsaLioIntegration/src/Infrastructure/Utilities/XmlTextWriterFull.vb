Imports System.IO
Imports System.Xml
Namespace Infrastructure.Utilities
''' <summary>
''' An XmlTextWriter that always closes elements in full, so an empty field is written as
''' &lt;a&gt;&lt;/a&gt; and never as &lt;a /&gt;.
''' </summary>
Public Class XmlTextWriterFull
    Inherits XmlTextWriter

    Public Sub New(writer As TextWriter)
        MyBase.New(writer)
    End Sub

    Public Overrides Sub WriteEndElement()
        MyBase.WriteFullEndElement()
    End Sub
End Class
End Namespace
