' Builds FTP export settings from either a data record (columns str_parameter1 to str_parameter10)
' or an ExternalSyncConfig (Parameter1 to Parameter10), mapping the same numbered slots to the
' same properties in both constructors; slots 7 and 8 are not read. Host, Username and Password go
' to the base class. ToUrl is derived last from Host and ToFolder and is not recomputed if either
' changes later.
Namespace Ftp.Models
Public Class ExportConfiguration
    Inherits BaseFtpConfiguration

    Sub New(ByVal rs1 As IDataRecord)
        Me.FromFolder = rs1("str_parameter1")
        Me.ToFolder = rs1("str_parameter2")
        Me.Host = rs1("str_parameter3")
        Me.Username = rs1("str_parameter4")
        Me.Password = rs1("str_parameter5")
        Me.Predicate = rs1("str_parameter6")
        ' Slot 9 equal to "1" selects Move; any other value selects Delete.
        Me.LocalPostProcessAction = IIf(rs1("str_parameter9") = "1", RemoteFilePostProcessAction.Move, RemoteFilePostProcessAction.Delete)
        Me.LocalFilePostProcessPath = rs1("str_parameter10")
        ' VB string equality treats Nothing as empty, so a null or empty ToFolder yields the bare
        ' host: Host "h" with ToFolder "out" gives "h/out", and with "" gives "h".
        If Me.ToFolder = String.Empty Then
            Me.ToUrl = String.Format("{0}", Me.Host)
        Else
            Me.ToUrl = String.Format("{0}/{1}", Me.Host, Me.ToFolder)
        End If

    End Sub

    ''' <summary>
    ''' The same settings from the sync config the program runs (RekylFtp, resource type 174).
    ''' </summary>
    Sub New(ByVal externalSyncConfig As Core.Types.__ExternalSync.ExternalSyncConfig)
        Me.FromFolder = externalSyncConfig.Parameter1
        Me.ToFolder = externalSyncConfig.Parameter2
        Me.Host = externalSyncConfig.Parameter3
        Me.Username = externalSyncConfig.Parameter4
        Me.Password = externalSyncConfig.Parameter5
        Me.Predicate = externalSyncConfig.Parameter6
        Me.LocalPostProcessAction = IIf(externalSyncConfig.Parameter9 = "1", RemoteFilePostProcessAction.Move, RemoteFilePostProcessAction.Delete)
        Me.LocalFilePostProcessPath = externalSyncConfig.Parameter10
        Me.ToUrl = If(String.IsNullOrEmpty(Me.ToFolder), Me.Host, $"{Me.Host}/{Me.ToFolder}")
    End Sub

    Public Property ToUrl As String
    ''' <summary>
    ''' Local folder
    ''' </summary>
    Public Property FromFolder As String
    ''' <summary>
    ''' Remote Folder
    ''' </summary>
    Public Property ToFolder As String

    Public Property Predicate As String

    Public Property LocalPostProcessAction As RemoteFilePostProcessAction

    Public Property LocalFilePostProcessPath As String
End Class
End Namespace
