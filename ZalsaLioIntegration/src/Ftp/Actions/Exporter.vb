' Uploads local files whose names match a wildcard to an FTP location, then deletes or moves each
' uploaded local file. Helper turns the wildcard into an anchored regular expression. Exporter
' scans the source folder, uploads each match with the configured credentials and passes it
' straight to PostProcess.
Imports System.Text.RegularExpressions
Imports System.IO

Namespace Ftp.Actions
Public Class Helper
    ''' <summary>
    ''' For example, "*.csv" becomes "^.*\.csv$", so the whole name must match; each "?" stands for
    ''' exactly one character.
    ''' </summary>
    Public Shared Function WildCardToRegular(value As String) As String
        Return "^" + Regex.Escape(value).Replace("\?", ".").Replace("\*", ".*") + "$"
    End Function
End Class
Public Class Exporter

    Private log As Action(Of String)

    Private Property config As Models.ExportConfiguration

    Public Sub New(conf As Models.ExportConfiguration, logAction As Action(Of String))
        Me.config = conf
        log = logAction
    End Sub

    Public Sub Export()

        Dim result As New List(Of String)
        For Each f As String In Directory.GetFiles(Me.config.FromFolder)
            If Regex.IsMatch(Path.GetFileName(f), Helper.WildCardToRegular(Me.config.Predicate)) Then
                log($"Ftp export - uploading file: {f}")
                ' The remote target is ToUrl followed by a slash and the bare file name.
                My.Computer.Network.UploadFile(f, $"{Me.config.ToUrl}/{Path.GetFileName(f)}", Me.config.Username, Me.config.Password)
                Me.PostProcess(f, Me.config.LocalPostProcessAction)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Delete removes the local file. Move puts it into LocalFilePostProcessPath, creating that
    ''' folder if needed and replacing any same-named file already there. Any other value leaves the
    ''' file in place.
    ''' </summary>
    Private Sub PostProcess(fileName As String, remotePostProcessAction As Models.RemoteFilePostProcessAction)

        Select Case remotePostProcessAction
            Case models.RemoteFilePostProcessAction.Delete
                log($"Ftp export - Deleting local file: {fileName}")
                File.Delete(fileName)
            Case models.RemoteFilePostProcessAction.Move
                Dim moveToFile = $"{Path.Combine(Me.config.LocalFilePostProcessPath, Path.GetFileName(fileName))}"
                log($"Ftp export - Moving local file: {fileName} to: {moveToFile}")
                If Not Directory.Exists(Me.config.LocalFilePostProcessPath) Then
                    Directory.CreateDirectory(Me.config.LocalFilePostProcessPath)
                End If
                If File.Exists(moveToFile) Then
                    File.Delete(moveToFile)
                End If
                File.Move(fileName, moveToFile)
        End Select

    End Sub

End Class
End Namespace
