' Runs one external sync job as either an FTP import or an FTP export, depending on the shared
' RekylCommon.externalSyncConfig resource type. Each branch builds its configuration, validates
' it, reports an invalid result through HandleSynkException, and then runs an Importer or Exporter
' that logs through Serilog.
Imports System.Data.SqlClient
Imports ZalsaLio.Integration.Ftp.Models
Imports ZalsaLio.Integration.Ftp.Actions
Imports Serilog
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Public Module RekylFtp
    Public Sub syncHandlerFtp(externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)
        ' Replaces the shared RekylCommon.conn with a new, unopened connection built from
        ' RekylCommon.dsn on every call.
        RekylCommon.conn = New SqlConnection(RekylCommon.dsn)

        ' Any resource type other than these two skips both branches, so only the connection is
        ' reset.
        If RekylCommon.externalSyncConfig.ResourceType = ExternalSyncType.ImportFtpFiles Then

            Dim importConfig As ImportConfiguration = New ImportConfiguration(externalSyncConfig)
            Dim validationResult As FtpConfigurationValidationResult = importConfig.Validate()

            If Not validationResult.Valid Then

                HandleSynkException(externalSyncConfig, validationResult.Message)

            End If

            ' Passing Log.Information as the callback sends the importer's messages to Serilog at
            ' Information level.
            Dim ftpImporter As Importer = New Importer(importConfig, New Action(Of String)(AddressOf Log.Information))
            ftpImporter.Import()

        ElseIf RekylCommon.externalSyncConfig.ResourceType = ExternalSyncType.ExportFtpFiles Then

            Dim exportConfig As ExportConfiguration = New ExportConfiguration(RekylCommon.externalSyncConfig)
            Dim validationResult As FtpConfigurationValidationResult = exportConfig.Validate()

            If Not validationResult.Valid Then

                HandleSynkException(externalSyncConfig, validationResult.Message)
            End If

            Dim ftpExporter As Exporter = New Exporter(exportConfig, New Action(Of String)(AddressOf Log.Information))
            ftpExporter.Export()

        End If

    End Sub

End Module
