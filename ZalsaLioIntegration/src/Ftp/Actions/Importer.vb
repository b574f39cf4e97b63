' Downloads files from an FTP folder into a local folder, then deletes or moves each downloaded
' file on the server. Import lists the remote directory and keeps the names that match the
' wildcard Predicate. For each match it calls DownloadFile and then PostProcess, so a remote file
' is changed only after its download has returned. DownloadFile logs and rethrows errors, which
' stops Import at that file. PostProcess catches and logs errors in each move step, but not in the
' delete case.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net

Namespace Ftp.Actions
Public Class Importer

    Private log As Action(Of String)
    Private Property config As Models.ImportConfiguration

    Public Sub New(conf As Models.ImportConfiguration, logAction As Action(Of String))
        Me.config = conf
        log = logAction
    End Sub

    ''' <summary>
    ''' Streams the remote file in binary mode into targetFolder, creating the folder if it is
    ''' missing. FileMode.Create overwrites any local file of the same name.
    ''' </summary>
    Private Sub DownloadFile(fileName As String, targetFolder As String, username As String, password As String)
        Try

            Dim reqFTP As FtpWebRequest
            ' Create FtpWebRequest object from the Uri provided
            reqFTP = DirectCast(FtpWebRequest.Create(fileName), FtpWebRequest)
            reqFTP.UseBinary = True

            ' Set the Method property of the request to Download.
            reqFTP.Method = WebRequestMethods.Ftp.DownloadFile
            reqFTP.Credentials = New NetworkCredential(username, password)
            ' Read the file from the server & write to destination
            Using response As FtpWebResponse = DirectCast(reqFTP.GetResponse, FtpWebResponse)
            Dim responseStream As IO.Stream = response.GetResponseStream
            Dim fileReader As New IO.StreamReader(responseStream)
            If Not Directory.Exists(targetFolder) Then
                Directory.CreateDirectory(targetFolder)
            End If
            Dim target As String = IO.Path.Combine(Path.GetFullPath(targetFolder), Path.GetFileName(fileName))
            Using fileStream As FileStream = New FileStream(target, FileMode.Create)

            Dim bytesSize As Integer
            Dim byteBuffer() As Byte
            ' ReDim with 2048 gives indexes 0 through 2048, so each 2048-byte read fits in the
            ' buffer.
            ReDim byteBuffer(2048)

            bytesSize = responseStream.Read(byteBuffer, 0, 2048)
            ' Read returns 0 only at end of stream. Each partial read is written with its actual
            ' length, so short chunks are copied exactly.
            Do While bytesSize > 0
                fileStream.Write(byteBuffer, 0, bytesSize)
                bytesSize = responseStream.Read(byteBuffer, 0, 2048)
            Loop

            fileStream.Close()
            responseStream.Close()
            End Using
            End Using
        Catch exc As System.Exception
            ' Logs the inner exception message and the stack trace, then rethrows with Throw so
            ' the original stack is kept.
            Dim msg = $"Error in Ftp import: {exc.Message} - {exc.InnerException?.Message} - {exc.StackTrace}"
            log(msg)
            Throw
        End Try

    End Sub

    Public Sub Import()
        Dim request As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create(config.FromUrl), FtpWebRequest)
        Dim resList As FtpWebResponse
        ' ListDirectory returns one entry per line, and each line is matched by its file-name part
        ' only.
        request.Method = WebRequestMethods.Ftp.ListDirectory
        request.Credentials = New NetworkCredential(config.Username, config.Password)

        resList = DirectCast((request.GetResponse), FtpWebResponse)

        Using resList
        Dim responseStream As Stream = resList.GetResponseStream
        Using sr As StreamReader = New StreamReader(responseStream)

        Dim fileToImport As String = sr.ReadLine
        Do While Not (fileToImport Is Nothing)
            If Regex.IsMatch(Path.GetFileName(fileToImport), Helper.WildCardToRegular(Me.config.Predicate)) Then
                ' This URL is used both for the download and for the later delete or rename on the
                ' server.
                Dim absolutePath = $"{Me.config.FromUrl}/{Path.GetFileName(fileToImport)}"
                log($"Ftp import - downloading file: {absolutePath}")
                Me.DownloadFile(absolutePath, $"{Me.config.ToFolder}", Me.config.Username, Me.config.Password)
                Me.PostProcess(absolutePath, Me.config.RemotePostProcessAction)
            End If
            fileToImport = sr.ReadLine()
        Loop

        sr.Close()
        resList.Close()
        End Using
        End Using

    End Sub

    ''' <summary>
    ''' Delete sends a delete request for the file's URL. Move renames the file into
    ''' RemoteFilePostProcessPath, first deleting any file of the same name already there. None
    ''' matches no case and leaves the file alone.
    ''' </summary>
    Private Sub PostProcess(fileName As String, remotePostProcessAction As Models.RemoteFilePostProcessAction)

        Select Case remotePostProcessAction
            Case models.RemoteFilePostProcessAction.Delete
                log($"Ftp import - Deleting remote file: {fileName}")
                Dim deleteFtpRequest As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create(fileName), FtpWebRequest)
                deleteFtpRequest.Method = WebRequestMethods.Ftp.DeleteFile
                deleteFtpRequest.Credentials = New NetworkCredential(Me.config.Username, Me.config.Password)
                Dim deleteFtpResponce As FtpWebResponse = DirectCast(deleteFtpRequest.GetResponse, FtpWebResponse)
                Dim deleteStatus As String = deleteFtpResponce.StatusDescription
                deleteFtpResponce.Close()

            Case models.RemoteFilePostProcessAction.Move
                ' Move the file to the post process folder
                Dim movedFileAbsolutePath = $"/{Me.config.RemoteFilePostProcessPath}/{Path.GetFileName(fileName)}"
                log($"Ftp import - Moving remote file: {fileName} to: {movedFileAbsolutePath}")

                Dim fileAlreadyPressent As Boolean = True
                Dim processInfoList As New List(Of String)
                'The fileAlreadyPressent check
                Dim fileAlreadyPressentInfo As String = $"Query for the file {fileName} in folder {Me.config.RemoteFilePostProcessPath}"
                Try
                    Dim checkFtpRequest As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create($"{Me.config.Host.TrimEnd("/"c)}/{movedFileAbsolutePath}"), FtpWebRequest)
                    checkFtpRequest.UseBinary = True
                    '"MDTM" is the simplest method if no directory listing is needed.
                    checkFtpRequest.Method = "MDTM"
                    checkFtpRequest.Credentials = New NetworkCredential(Me.config.Username, Me.config.Password)
                    Dim checkFtpResponse As FtpWebResponse = DirectCast(checkFtpRequest.GetResponse, FtpWebResponse)
                    fileAlreadyPressentInfo += ": File is allready pressent in post process folder"
                    log(fileAlreadyPressentInfo)
                    checkFtpResponse.Close()

                Catch ex As Exception
                    'An error occurs if the file is not found
                    log($"{ex.Message}")
                    fileAlreadyPressentInfo += ": File is not pressent in post process folder"
                    log(fileAlreadyPressentInfo)
                    ' Any failure of the check, not only a missing file, counts as absent, and the
                    ' delete step is then skipped.
                    fileAlreadyPressent = False
                End Try
                'Add the fileAlreadyPressentInfo to the processInfoList
                processInfoList.Add(fileAlreadyPressentInfo)

                Dim removeFileInfo As String = ""
                ' The existing copy is removed before the rename so that the newly processed file
                ' takes its place. A failed delete is only logged, and the rename still runs.
                If fileAlreadyPressent Then
                    'Remove the previous file
                    removeFileInfo = $"Remove the duplicate file {movedFileAbsolutePath} and replace it with the same processed file {fileName}"

                    Try
                        Dim deleteFtpRequest As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create($"{Me.config.Host.TrimEnd("/"c)}/{movedFileAbsolutePath}"), FtpWebRequest)
                        deleteFtpRequest.Method = WebRequestMethods.Ftp.DeleteFile
                        deleteFtpRequest.Credentials = New NetworkCredential(Me.config.Username, Me.config.Password)
                        Dim deleteFtpResponce As FtpWebResponse = DirectCast(deleteFtpRequest.GetResponse, FtpWebResponse)
                        Dim deleteStatus As String = deleteFtpResponce.StatusDescription
                        deleteFtpResponce.Close()

                    Catch ex As Exception
                        log($"{ex.Message}")
                    End Try

                    'Add the removeFileInfo to the processInfoList
                    processInfoList.Add(removeFileInfo)
                End If
                'Move the file to the post process folder
                Dim moveFileInfo = $"Move the file {fileName} to post process folder {Me.config.RemoteFilePostProcessPath}"
                ' Get the object used to communicate with the server.
                Try
                    Dim moveRequest As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create(fileName), FtpWebRequest)
                    moveRequest.Method = WebRequestMethods.Ftp.Rename
                    moveRequest.Credentials = New NetworkCredential(Me.config.Username, Me.config.Password)
                    ' RenameTo holds the rooted target path, so the rename moves the file into the
                    ' other server folder.
                    moveRequest.RenameTo = movedFileAbsolutePath

                    Dim moveResponse As FtpWebResponse = DirectCast(moveRequest.GetResponse, FtpWebResponse)
                    Dim moveStatus As String = moveResponse.StatusDescription
                    moveResponse.Close()

                Catch ex As Exception
                    log($"{ex.Message}")
                End Try

                'Add the moveFileInfo to the processInfoList
                processInfoList.Add(moveFileInfo)

                ' Every step description is logged together on one line, joined by "; ", whether
                ' or not each step succeeded.
                log(Join(processInfoList.ToArray(), "; "))
        End Select

    End Sub

End Class
End Namespace
