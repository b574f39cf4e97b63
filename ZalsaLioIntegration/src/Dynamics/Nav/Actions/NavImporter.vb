' Fetches one OData resource over HTTP and turns the XML reply into a feed model. GetResources
' builds the query string from the paging and filter values, then sends it through a client. That
' client wraps either an injected message handler or a new one carrying the Domain, UserName and
' Password credentials. The raw text is checked by ValidateResult before it is parsed. A failed
' check or a timeout gives an empty feed, while any other failure is logged and rethrown with the
' URL.
Imports System.Net.Http
Imports System.Threading
Imports ZalsaLio.Integration.Dynamics.Nav.Actions.Endpoints
Namespace Dynamics.Nav.Actions

Public Class NavImporter
    ''' <summary>
    ''' When this is Nothing, each request builds its own credentialed handler, so the credential
    ''' properties must be set before calling GetResources.
    ''' </summary>
    Private ReadOnly _httpClientHandler As HttpMessageHandler = Nothing
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _debugEnabled As Boolean
    Public Property BaseUrl As String
    Public Property UserName As String
    Public Property Password As String
    Public Property Domain As String
    Public Property TempFolder As Object = ""
    Public Property Resync As Boolean = False

    ''' <summary>
    ''' Chains to the other constructor first, so the log action, debug flag and default BaseUrl are
    ''' set before the handler is stored.
    ''' </summary>
    Public Sub New(httpClientHandler As HttpMessageHandler, logAction As Action(Of String), Optional debugEnabled As Boolean = False)
        Me.New(logAction, debugEnabled)
        _httpClientHandler = httpClientHandler
    End Sub

    Public Sub New(logAction As Action(Of String), Optional debugEnabled As Boolean = False)
        _log = logAction
        BaseUrl = "http://nav-test.example:7048/TEST_2017/OData"
        _debugEnabled = debugEnabled
    End Sub

    ''' <summary>
    ''' Returns the injected handler unchanged. Otherwise it creates a new handler on every call, so
    ''' credential changes take effect on the next request.
    ''' </summary>
    Public Function GetHttpClientHandler() As HttpMessageHandler
        If _httpClientHandler IsNot Nothing Then Return _httpClientHandler
        Dim credentials As New Net.NetworkCredential
        credentials.Domain = Domain
        credentials.UserName = UserName
        credentials.Password = Password
        Dim handler = New Net.Http.HttpClientHandler With {
            .Credentials = credentials
        }
        Return handler
    End Function

    ''' <summary>
    ''' Appends ".resync.txt" to the name when Resync is on and ".txt" otherwise, so "Item" becomes
    ''' "Item.resync.txt". clearFile deletes the file first, and appendToFile chooses between
    ''' appending and overwriting.
    ''' </summary>
    Private Sub WriteDumpFile(fileName As String, result As String, clearFile As Boolean, appendToFile As Boolean)
        Dim resyncPart = String.Empty
        If Me.Resync Then
            resyncPart = "resync."
        End If
        If clearFile Then
            IO.File.Delete($"{fileName}.{resyncPart}txt")
        End If
        If appendToFile Then
            IO.File.AppendAllText($"{fileName}.{resyncPart}txt", result)
        Else
            IO.File.WriteAllText($"{fileName}.{resyncPart}txt", result)
        End If
    End Sub

    ''' <summary>
    ''' Uses plain substring checks on the raw text, not XML parsing. Any occurrence of "error"
    ''' fails, as does a missing id, title, updated or link, and then a missing "entry". Only the
    ''' last case is logged solely under debug.
    ''' </summary>
    Private Function ValidateResult(result As String)
        If result.Contains("error") Then
            _log($"Error in result: {result}")
            Return False
        End If
        If Not (result.Contains("id") And result.Contains("title") And result.Contains("updated") And result.Contains("link")) Then
            _log($"No id, title, updated or link tags in result: {result}")
            Return False
        End If
        If Not result.Contains("entry") Then
            If _debugEnabled Then
                _log($"No entry tags in result: {result}")
            End If
            Return False
        End If
        Return True
    End Function

    Public Async Function GetResources(endpointBase As Endpoints.NavEndpointBase, paginationInfo As PaginationInfo, Optional appendToFile As Boolean = False, Optional clearFile As Boolean = False, Optional logUrl As Boolean = True) As Threading.Tasks.Task(Of Models.Feed)
        Dim filters As New List(Of String)
        ' Paging is added only when both Top and Skip have values. For example, Top=100, Skip=200
        ' and filter X give a URL ending "?$top=100&$skip=200&$filter=X". With no paging and no
        ' filter, the URL ends in a bare "?".
        If (paginationInfo.Top.HasValue And paginationInfo.Skip.HasValue) Then
            filters.Add($"$top={paginationInfo.Top}&$skip={paginationInfo.Skip}")
        End If
        If Not String.IsNullOrWhiteSpace(paginationInfo.Filters) Then filters.Add($"$filter={paginationInfo.Filters}")
        Dim filterstr = String.Join("&", filters)
        Dim url = $"{BaseUrl}/{endpointBase.ResourceName}?{filterstr}"
        If logUrl Then
            _log($"url = {url}")
        End If
        Dim odataFeed As New Models.Feed
        ' An injected handler stays open for the next page, as in Export.MakeRequest.
        Dim httpClient As New System.Net.Http.HttpClient(GetHttpClientHandler, _httpClientHandler Is Nothing)
        Using (httpClient)
            ' When this limit expires, the request surfaces as the TaskCanceledException caught
            ' below.
            httpClient.Timeout = TimeSpan.FromMinutes(30)

            Dim result As String = ""
            Try
                Dim response As Net.Http.HttpResponseMessage = Await httpClient.GetAsync(url)
                result = Await response.Content.ReadAsStringAsync()

                If 0 And Not String.IsNullOrWhiteSpace(TempFolder) Then
                    Dim tempFile = IO.Path.Combine(TempFolder, endpointBase.ResourceName)
                    WriteDumpFile(tempFile, result, clearFile, appendToFile)
                End If
                ' A rejected reply returns an empty feed rather than throwing.
                If Not ValidateResult(result) Then
                    Return odataFeed
                End If

                If result IsNot Nothing Then
                    Dim xml As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(result)
                    odataFeed = New Models.Feed(xml)
                End If
            Catch ex2 As TaskCanceledException
                ' A timeout is logged and the method returns the empty feed instead of throwing.
                If Not ex2.CancellationToken.IsCancellationRequested Then
                    _log($"The request timed out")
                End If
            Catch ex As Exception
                ' Any other failure is logged with its stack trace, then wrapped with the URL so
                ' the caller sees which request failed.
                _log($"Error fetching data, {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}")
                Throw New Exception($"Error on fetching data {url}", ex)
            End Try

        End Using
        Return odataFeed
    End Function

End Class

Public Class PaginationInfo
    Public Property Top As Integer?
    Public Property Skip As Integer?
    Public Property Filters As String
End Class
End Namespace
