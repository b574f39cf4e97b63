Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Xml.Serialization
Imports ZalsaLio.Integration.DeDu.Models
Namespace DeDu.Actions
''' <summary>
''' Calls the DeDu API: the task goes as XML in a POST to {url}/{action} ("CreateTask" or
''' "UpdateTask") with basic authentication. The caller sets log and url before each call.
''' </summary>
Public Class Requests
    Public Shared log As Action(Of String)
    Public Shared url As String

    Public Shared Async Function TaskAsync(action As String, task As DeDuTask, user As String, password As String) As Task(Of HttpResponseMessage)
        Dim xml As New StringWriterWithEncoding(New StringBuilder(), Encoding.UTF8)
        Call New XmlSerializer(GetType(DeDuTask)).Serialize(xml, task)
        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes($"{user}:{password}")))
            Dim target = $"{url.TrimEnd("/"c)}/{action}"
            log?.Invoke($"DeDu {action}: {target}")
            Dim response = Await client.PostAsync(target, New StringContent(xml.ToString(), Encoding.UTF8, "application/xml"))
            response.EnsureSuccessStatusCode()
            Return response
        End Using
    End Function
End Class
End Namespace
