' Moves invoice attachments and projects from the local database to Fortnox. GetAttachmentFile
' reads one attachment's bytes and filename over the shared connection conn3 and wraps them as a
' merge document named after the invoice. TryUploadSupplierInvoiceFile uploads a file to the
' Fortnox archive root folder, then lists that folder again to find the new file's archive id.
' ExportProject builds a Fortnox project from the current row in rs2, whose XML column str_data
' supplies the fields, and creates or updates it. Every failure goes through HandleSynkException
' before an exception is raised to the caller.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Newtonsoft.Json
Imports System.Net.Http
Imports ZalsaLio.Core.SharedKernel.Configuration
Imports ZalsaLio.Core.Types.[Shared]
Imports ZalsaLio.Integration.Services.Projects
Imports ZalsaLio.Integration.Jobs
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Imports Serilog
Imports ZalsaLio.Core.Types.Invoices
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.__ExternalSync
Imports System.Data
Imports ZalsaLio.Core.Types.Projects
Imports ZalsaLio.InvokeSync.Services
Imports Melroro.Tools.Pdf.AutoMerge
Imports System.Linq

Partial Module MelroroFortnox3

    ''' <summary>
    ''' This limit also caps the project Description in ExportProject.
    ''' </summary>
    ' (FortnoxProjectLeaderMaxLength = 50 is declared in MelroroFortnox3.vb.)

    Private Function GetAttachmentFile(attachmentId As Integer, invoiceDocumentNumber As String) As List(Of MergeDocument)
        ' The list always holds exactly one document, even when no row matches the id; in that
        ' case Data stays Nothing and only the name is set.
        Dim result As New List(Of MergeDocument)

        'Get the PDF
        Dim attachmentFileSqlCommand As New SqlCommand("SELECT bin_attachment, str_filename FROM attachment
                                    WHERE id = @id", conn3)
        attachmentFileSqlCommand.Parameters.AddWithValue("@id", attachmentId)
        Dim attachmentFileDataReader As SqlDataReader = attachmentFileSqlCommand.ExecuteReader

        Dim mergeDocument As New MergeDocument
        Dim attachmentFileName = String.Empty
        ' If the query returned several rows, the values of the last row read would win.
        While attachmentFileDataReader.Read()
            attachmentFileName = If(IsDBNull(attachmentFileDataReader.Item("str_filename")), String.Empty, CStr(attachmentFileDataReader.Item("str_filename")))
            mergeDocument.Data = If(IsDBNull(attachmentFileDataReader.Item("bin_attachment")), Nothing, DirectCast(attachmentFileDataReader.Item("bin_attachment"), Byte()))
        End While
        attachmentFileDataReader.Close()
        ' Falls back to the numeric id so the name is never blank; the Integer converts implicitly
        ' to String, so id 17 with no filename and invoice "A-5" gives "attachment_17
        ' Invoice_A-5".
        If String.IsNullOrEmpty(attachmentFileName) = True Then
            attachmentFileName = attachmentId
        End If
        ' The "Invoice_<number>" part has the same shape as the lowercase "invoice_<number>" that
        ' TryUploadSupplierInvoiceFile searches for in archive file names.
        mergeDocument.Name = $"attachment_{attachmentFileName} Invoice_{invoiceDocumentNumber}"
        result.Add(mergeDocument)
        Return result
    End Function

    ''' <summary>
    ''' archiveFileID is returned ByRef and becomes Nothing when no archived file name matches the
    ''' invoice number.
    ''' </summary>
    Private Sub TryUploadSupplierInvoiceFile(filePath As String, invoiceDocumentNumber As String, externalSyncConfig As ExternalSyncConfig, ByRef archiveFileID As String)
        'UPLOAD FILE 
        Dim connector = New ArchiveConnector()
        connector.RequestXml = True
        connector.ResponseXml = True
        ' The root Archive folder is looked up first because its Id is the upload target.
        Dim fortnoxArchiveFolder As Entities.Folder = connector.Find(ArchiveConnector.RootFolder.Archive)
        If connector.HasError Then
            Dim externalSyncObjecttypePreInvoice = $"Fortnox Error on uploading file/pdf data - externalSyncObjecttypePreInvoice {invoiceDocumentNumber}"
            Dim mailDescription As String = $" {externalSyncObjecttypePreInvoice} FN3 {connector.Error?.Error} - {connector.Error?.Message} - {connector.Error?.Code}"
            HandleSynkException(externalSyncConfig, externalSyncObjecttypePreInvoice)
            Throw New CustomFortnoxExportInvoiceException(externalSyncObjecttypePreInvoice, "Failed to attach files to invoice", mailDescription, invoiceDocumentNumber)
        Else
            connector.UploadFile(filePath, fortnoxArchiveFolder.Id)
        End If

        ' Each connector call is followed by a HasError check, since failures are reported on the
        ' connector rather than thrown here.
        If connector.HasError Then
            Dim externalSyncObjecttypeInvoice = $"Fortnox Error on uploading file/pdf data - externalSyncObjecttypePreInvoice {invoiceDocumentNumber}"
            Dim mailDescription As String = $" {externalSyncObjecttypeInvoice} FN3 {connector.Error?.Error} - {connector.Error?.Message} - {connector.Error?.Code}"
            HandleSynkException(externalSyncConfig, externalSyncObjecttypeInvoice)
            Throw New CustomFortnoxExportInvoiceException(externalSyncObjecttypeInvoice, "Failed to attach files to invoice", mailDescription, invoiceDocumentNumber)
        End If

        Dim archiveFolder As Entities.Folder
        ' The folder is fetched again after the upload so that its file listing includes the file
        ' just sent.
        archiveFolder = connector.Find(ArchiveConnector.RootFolder.Archive)

        If connector.HasError Then
            Dim externalSyncObjecttypePreInvoice = $"Error on find uploaded file/pdf data - externalSyncObjecttypePreInvoice: {invoiceDocumentNumber}"
            Dim mailDescription As String = $"FN3 {connector.Error?.Error} - {connector.Error?.Message} - {connector.Error?.Code}"
            HandleSynkException(externalSyncConfig, mailDescription)
            Throw New CustomFortnoxExportInvoiceException(externalSyncObjecttypePreInvoice, "Failed to attach files to invoice", mailDescription, invoiceDocumentNumber)
        End If
        ' The match is a case-insensitive substring and the first hit wins, so searching for
        ' invoice "12" also matches a file named "Invoice_123"; an older file with the same number
        ' can be picked before the new one.
        archiveFileID = archiveFolder.Files.File.Where(Function(f) f.Name.ToLower().Contains("invoice_" + invoiceDocumentNumber.ToLower())).FirstOrDefault()?.ArchiveFileId
    End Sub

#Region " Exportera projektet till kärnsystemet "
    Private Function ExportProject(externalSyncConfig As ExternalSyncConfig, str_debugdata As String) As String

        ' Credentials come from RekylCommon.externalSyncConfig, while errors are reported through
        ' the externalSyncConfig parameter.
        SetConnectionCredentials(RekylCommon.externalSyncConfig)

        If RekylCommon.sync_debug Then Log.Information("Entry type is PROJECT")
        If RekylCommon.sync_debug Then Log.Information("Setting fields")

        ' Each field set on the project is also logged here, so error messages and the returned
        ' debug text show what was sent.
        Dim localDebugData As New List(Of String)

        ' Mandatory field
        Dim uniqueProjectID As String = If(IsDBNull(rs2("str_updateid")), "", rs2("str_updateid"))
        ' Both paths send this fixed start date, an empty end date and status ONGOING.
        Dim str_startdate As String = "2010-01-01"
        Dim str_finishdate As String = ""

        ' Kollar om kopplingsID redan finns, om den gör det uppdaterar vi datan.
        Dim bln_update As Boolean = Not (IsDBNull(rs2("str_updateid")))

        ' Create connections to entities
        Dim connector = New ProjectConnector()
        connector.RequestXml = True
        connector.ResponseXml = True
        Dim e As New Project


        ' A non-null str_updateid means the project already exists in Fortnox and is updated under
        ' that number; otherwise it is created under str_project from the XML.
        If bln_update Then

            Try

                Dim str_projectnumber As String = rs2("str_updateid")
                e.ProjectNumber = str_projectnumber
                localDebugData.Add($"ProjectNumber: {str_projectnumber}")
                ' On update, Description, ProjectLeader and Comments are only overwritten when
                ' their XML node is non-empty, so blank local values leave the Fortnox values
                ' untouched.
                If nodeContent(rs2("str_data"), "str_workingsite", "") <> "" Then
                    ' Truncated to FortnoxProjectLeaderMaxLength characters, so a 60-character
                    ' working site is sent as its first 50.
                    e.Description = Left(nodeContent(rs2("str_data"), "str_workingsite", ""), FortnoxProjectLeaderMaxLength)
                    localDebugData.Add($"Description: {Left(nodeContent(rs2("str_data"), "str_workingsite", ""), FortnoxProjectLeaderMaxLength)}")
                End If
                If nodeContent(rs2("str_data"), "str_manager_name", "") <> "" Then
                    e.ProjectLeader = FortnoxProjectLeader(nodeContent(rs2("str_data"), "str_manager_name", ""))
                    localDebugData.Add($"ProjectLeader: {e.ProjectLeader}")
                End If
                If nodeContent(rs2("str_data"), "str_comment", "") <> "" Then
                    e.Comments = FortnoxProjectComment(nodeContent(rs2("str_data"), "str_comment", ""))
                    localDebugData.Add($"Comments: {e.Comments}")
                End If
                e.EndDate = str_finishdate
                localDebugData.Add($"EndDate: {str_finishdate}")
                e.Status = ProjectConnector.Status.ONGOING
                localDebugData.Add($"Status: {ProjectConnector.Status.ONGOING.ToString()}")
                e.StartDate = str_startdate
                localDebugData.Add($"StartDate: {str_startdate}")

                connector.Update(e)

            Catch ex As Exception
                ' The message carries the debug lines gathered before the failure, which shows the
                ' last field that was set successfully.
                Dim mailDescription As String = $"Error on Uppdate - externalSyncObjecttypeProject: {Join(localDebugData.ToArray(), vbCrLf)}"
                HandleSynkException(externalSyncConfig, mailDescription)
                Throw New Exception(mailDescription, ex)
            End Try

        Else

            Try

                ' Creation needs a project number from the XML; without one the Throw is caught
                ' below and reported the same way as a failed insert.
                If CStr(nodeContent(rs2("str_data"), "str_project", "")) = "" Then
                    Throw New Exception("Projekt måsta ha ett projektnummer innan man kan exportera det")
                End If
                e.ProjectNumber = nodeContent(rs2("str_data"), "str_project", "")
                localDebugData.Add("ProjectNumber: " & nodeContent(rs2("str_data"), "str_project", ""))
                ' Unlike the update path, creation sends these fields even when they are empty.
                e.Description = Left(nodeContent(rs2("str_data"), "str_workingsite", ""), FortnoxProjectLeaderMaxLength)
                localDebugData.Add($"Description: {Left(nodeContent(rs2("str_data"), "str_workingsite", ""), FortnoxProjectLeaderMaxLength)}")

                e.ProjectLeader = FortnoxProjectLeader(nodeContent(rs2("str_data"), "str_manager_name", ""))
                localDebugData.Add($"ProjectLeader: {e.ProjectLeader}")
                e.Status = ProjectConnector.Status.ONGOING
                localDebugData.Add($"Status: {ProjectConnector.Status.ONGOING.ToString()}")
                e.StartDate = str_startdate
                localDebugData.Add($"StartDate: {str_startdate}")
                e.EndDate = str_finishdate
                localDebugData.Add($"EndDate: {str_finishdate}")
                e.Comments = FortnoxProjectComment(nodeContent(rs2("str_data"), "str_comment", ""))
                localDebugData.Add(($"Comments: {e.Comments}"))

                connector.Create(e)

            Catch ex As Exception

                Dim mailDescription As String = $"Error on Insert - externalSyncObjecttypeProject: {Join(localDebugData.ToArray(), vbCrLf)}"
                HandleSynkException(externalSyncConfig, mailDescription)
                Throw New Exception(mailDescription, ex)

            End Try

        End If

        ' The Try blocks catch only thrown exceptions; errors that the Fortnox API reports come
        ' back through HasError and are handled here.
        If connector.HasError Then

            Dim externalSyncObjecttypeProject = $"ERROR FN3 project insert/update with code {connector.Error.Code.ToString()} : {connector.Error.Message} : {Join(localDebugData.ToArray(), vbCrLf)}"
            HandleSynkException(externalSyncConfig, externalSyncObjecttypeProject)
            Throw New Exception(externalSyncObjecttypeProject)

        End If

        ' str_debugdata is passed ByVal, so the caller only sees the result through the return
        ' value; the lines are appended with no separator, so "x" followed by "ProjectNumber: P1"
        ' gives "xProjectNumber: P1".
        str_debugdata += Join(localDebugData.ToArray(), vbCrLf)
        Return str_debugdata

    End Function
#End Region

End Module
