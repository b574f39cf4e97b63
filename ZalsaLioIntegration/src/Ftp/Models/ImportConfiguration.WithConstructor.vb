' Builds FTP import settings from an ExternalSyncConfig, using the same slot layout as the export
' settings but deriving FromUrl from Host and FromFolder instead.
Namespace Ftp.Models
Public Class ImportConfiguration
    Inherits BaseFtpConfiguration

    Sub New(ByVal externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig)
        Me.FromFolder = externalSyncConfig.Parameter1
        Me.ToFolder = externalSyncConfig.Parameter2
        Me.Host = externalSyncConfig.Parameter3
        Me.Username = externalSyncConfig.Parameter4
        Me.Password = externalSyncConfig.Parameter5
        Me.Predicate = externalSyncConfig.Parameter6

        ' Slot 9 "1" selects Move and "2" selects Nothing; any other value, including empty or
        ' Nothing, falls to Delete.
        Select Case externalSyncConfig.Parameter9
            Case "1"
                Me.RemotePostProcessAction = RemoteFilePostProcessAction.Move
            Case "2"
                Me.RemotePostProcessAction = RemoteFilePostProcessAction.Nothing
            Case Else
                Me.RemotePostProcessAction = RemoteFilePostProcessAction.Delete
        End Select
        Me.RemoteFilePostProcessPath = externalSyncConfig.Parameter10
        ' Unlike ToUrl on the export side, the slash is always added, so an empty FromFolder with
        ' Host "h" gives "h/".
        Me.FromUrl = String.Format("{0}/{1}", Me.Host, Me.FromFolder)
    End Sub


    Public Property FromUrl As String
    Public Property Predicate As String
    Public Property FromFolder As String
    Public Property ToFolder As String
    Public Property RemotePostProcessAction As RemoteFilePostProcessAction
    Public Property RemoteFilePostProcessPath As String
End Class
End Namespace
