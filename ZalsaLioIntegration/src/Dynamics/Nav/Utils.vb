Imports System.Xml.Serialization
Namespace Dynamics.Nav
Public Class Utils
    ''' <summary>
    ''' Reads a sync data document whose root element is named after T.
    ''' </summary>
    Public Shared Function CreateSyncData(Of T)(xml As XDocument) As T
        Return CType(New XmlSerializer(GetType(T)).Deserialize(xml.CreateReader()), T)
    End Function
End Class
End Namespace
