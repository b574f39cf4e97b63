Imports System.IO
Imports System.Text
Namespace DeDu
''' <summary>
''' A StringWriter that reports the given encoding, so XML written to it declares that encoding
''' (StringWriter alone always says utf-16).
''' </summary>
Public Class StringWriterWithEncoding
    Inherits StringWriter
    Private ReadOnly _encoding As Encoding

    Public Sub New(sb As StringBuilder, encoding As Encoding)
        MyBase.New(sb)
        _encoding = encoding
    End Sub

    Public Overrides ReadOnly Property Encoding As Encoding
        Get
            Return _encoding
        End Get
    End Property
End Class
End Namespace
