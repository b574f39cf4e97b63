' Reads a stored attachment into a PDF merge document, uploads a file to the Fortnox archive and
' reports its archive file id, and creates or updates a Fortnox project from the current sync
' record. Project export reads the shared record MelroroCommon.rs2, pulling most values out of its
' str_data column with nodeContent, and logs each field set into debug lines. Every failure is
' first passed to MelroroCommon.HandleSynkException and then rethrown, so callers get both the
' sync log entry and an exception. The collected debug lines are appended to the debug text the
' caller passes in and returned.
Imports System.Data.SqlClient
Imports Melroro.Tools.Pdf.AutoMerge
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports Serilog

Partial Module MelroroFortnox3
    ''' <summary>
    ''' Upper bound applied with Left to the project Description; a 60-character working site keeps
    ''' its first 50 characters, and a shorter one passes through whole.
    ''' </summary>
    Friend Const FortnoxProjectLeaderMaxLength As Integer = 50

    ''' <summary>
    ''' Always returns a one-item list, even when no row matches; in that case Data stays Nothing
    ''' and the name falls back to the id. The query runs on the shared connection conn3, which must
    ''' already be open.
    ''' </summary>
    Private Function GetAttachmentFile(attachmentId As Integer, invoiceDocumentNumber As String) As List(Of MergeDocument)
        Dim documents As New List(Of MergeDocument)
        Dim command As New SqlCommand("SELECT bin_attachment, str_filename FROM attachment" & vbCrLf & "                                    WHERE id = @id", MelroroCommon.conn3)
        command.Parameters.AddWithValue("@id", attachmentId)
        Dim reader As SqlDataReader = command.ExecuteReader()
        Dim document As New MergeDocument()
        Dim fileName As String = String.Empty
        Try
            While reader.Read()
                ' DBNull columns become an empty name or Nothing data; if several rows came back,
                ' the last row's values would be kept.
                fileName = If(IsDBNull(reader("str_filename")), String.Empty, CStr(reader("str_filename")))
                document.Data = If(IsDBNull(reader("bin_attachment")), Nothing, CType(reader("bin_attachment"), Byte()))
            End While
        Finally
            ' Closing in Finally frees the shared connection for later commands even when reading
            ' throws.
            reader.Close()
        End Try
        ' With no stored file name the id stands in, so id 17 and invoice 1001 give the name
        ' "attachment_17 Invoice_1001".
        If String.IsNullOrEmpty(fileName) Then
            fileName = CStr(attachmentId)
        End If
        document.Name = String.Format("attachment_{0} Invoice_{1}", fileName, invoiceDocumentNumber)
        documents.Add(document)
        Return documents
    End Function

    ''' <summary>
    ''' The result is returned through archiveFileID. The steps are: find the folder, upload into
    ''' it, list that folder again, then match on the uploaded file's Id. Each connector error is
    ''' logged and raised as CustomFortnoxExportInvoiceException. Building that exception uses CInt
    ''' on the invoice number, so a non-numeric number throws InvalidCastException instead.
    ''' </summary>
    Private Sub TryUploadSupplierInvoiceFile(filePath As String, invoiceDocumentNumber As String, externalSyncConfig As ExternalSyncConfig, ByRef archiveFileID As String)
        Dim uploadedFile As File = Nothing
        Dim connector As New ArchiveConnector()
        connector.RequestXml = CStr(True)
        connector.ResponseXml = CStr(True)
        Dim rootFolder As Folder = connector.Find(CType(4, ArchiveConnector.RootFolder))
        Dim refreshedFolder As Folder
        If connector.HasError Then
            Dim errorMessage As String = String.Format("Fortnox Error on uploading file/pdf data - externalSyncObjecttypePreInvoice {0}", invoiceDocumentNumber)
            Dim errorDetails As String = String.Format(" {0} FN3 {1} - {2} - {3}", errorMessage, connector.Error?.Error, connector.Error?.Message, connector.Error?.Code)
            MelroroCommon.HandleSynkException(externalSyncConfig, errorMessage)
            Throw New CustomFortnoxExportInvoiceException(errorMessage, "Failed to attach files to invoice", errorDetails, CInt(invoiceDocumentNumber))
        End If
        ' The upload target is the Id of the folder just found, so the first Find must succeed
        ' before this call.
        uploadedFile = connector.UploadFile(filePath, rootFolder.Id)
        If connector.HasError Then
            Dim errorMessage As String = String.Format("Fortnox Error on uploading file/pdf data - externalSyncObjecttypePreInvoice {0}", invoiceDocumentNumber)
            Dim errorDetails As String = String.Format(" {0} FN3 {1} - {2} - {3}", errorMessage, connector.Error?.Error, connector.Error?.Message, connector.Error?.Code)
            MelroroCommon.HandleSynkException(externalSyncConfig, errorMessage)
            Throw New CustomFortnoxExportInvoiceException(errorMessage, "Failed to attach files to invoice", errorDetails, CInt(invoiceDocumentNumber))
        End If
        ' The archive file id is taken from a fresh listing of the folder rather than from the
        ' object returned by the upload.
        refreshedFolder = connector.Find(CType(4, ArchiveConnector.RootFolder))
        If connector.HasError Then
            Dim errorMessage As String = String.Format("Error on find uploaded file/pdf data - externalSyncObjecttypePreInvoice: {0}", invoiceDocumentNumber)
            Dim errorDetails As String = String.Format("FN3 {0} - {1} - {2}", connector.Error?.Error, connector.Error?.Message, connector.Error?.Code)
            ' Unlike the two checks above, this one passes the connector error details, not the
            ' message, to the sync log.
            MelroroCommon.HandleSynkException(externalSyncConfig, errorDetails)
            Throw New CustomFortnoxExportInvoiceException(errorMessage, "Failed to attach files to invoice", errorDetails, CInt(invoiceDocumentNumber))
        End If
        ' If the fresh listing has no file with the uploaded Id, FirstOrDefault yields Nothing,
        ' and reading ArchiveFileId throws NullReferenceException.
        archiveFileID = refreshedFolder.Files.File.Where(Function(f) f.Id = uploadedFile.Id).FirstOrDefault().ArchiveFileId
    End Sub

    ''' <summary>
    ''' A non-null str_updateid means an existing project with that number is updated; otherwise a
    ''' new project is created from str_project, which must not be empty. Credentials come from the
    ''' global sync config, while the externalSyncConfig argument is only used for error reporting.
    ''' </summary>
    Private Function ExportProject(externalSyncConfig As ExternalSyncConfig, str_debugdata As String) As String
        SetConnectionCredentials(MelroroCommon.__global__externalSyncConfig)
        If MelroroCommon.sync_debug Then
            Log.Information("Entry type is PROJECT")
        End If
        If MelroroCommon.sync_debug Then
            Log.Information("Setting fields")
        End If
        Dim debugLines As New List(Of String)
        ' Both branches send this fixed start date and an empty end date.
        Dim startDate As String = "2010-01-01"
        Dim endDate As String = ""
        Dim hasUpdateId As Boolean = Not IsDBNull(MelroroCommon.rs2("str_updateid"))
        Dim connector As New ProjectConnector()
        connector.RequestXml = CStr(True)
        connector.ResponseXml = CStr(True)
        Dim project As New Project()
        If hasUpdateId Then
            Try
                Dim projectNumber As String = CStr(MelroroCommon.rs2("str_updateid"))
                project.ProjectNumber = projectNumber
                debugLines.Add("ProjectNumber: " & projectNumber)
                ' When updating, Description, ProjectLeader and Comments are only assigned when
                ' their str_data value is non-empty, whereas the create branch assigns all three
                ' unconditionally.
                If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_workingsite", "") <> "" Then
                    project.Description = Left(CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_workingsite", "")), FortnoxProjectLeaderMaxLength)
                    debugLines.Add("Description: " & Left(CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_workingsite", "")), FortnoxProjectLeaderMaxLength))
                End If
                If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_manager_name", "") <> "" Then
                    project.ProjectLeader = FortnoxProjectLeader(CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_manager_name", "")))
                    debugLines.Add("ProjectLeader: " & project.ProjectLeader)
                End If
                If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_comment", "") <> "" Then
                    project.Comments = FortnoxProjectComment(CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_comment", "")))
                    debugLines.Add("Comments: " & project.Comments)
                End If
                project.EndDate = endDate
                debugLines.Add("EndDate: " & endDate)
                project.Status = ProjectConnector.Status.Ongoing
                debugLines.Add("Status: " & ProjectConnector.Status.Ongoing.ToString())
                project.StartDate = startDate
                debugLines.Add("StartDate: " & startDate)
                ' API-level failures are read from connector.HasError after both branches. The
                ' Catch here handles exceptions thrown while building or sending the project.
                connector.Update(project)
            Catch ex As Exception
                ' Because debugLines grows field by field, the message shows every value set
                ' before the failure.
                Dim errorMessage As String = "Error on Uppdate - externalSyncObjecttypeProject: " & Join(debugLines.ToArray(), vbCrLf)
                MelroroCommon.HandleSynkException(externalSyncConfig, errorMessage)
                Throw New Exception(errorMessage, ex)
            End Try
        Else
            Try
                ' This exception is caught by the Catch below, so it is reported with the "Error
                ' on Insert" prefix and wrapped again.
                If CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project", "")) = "" Then
                    Throw New Exception("Projekt måsta ha ett projektnummer innan man kan exportera det")
                End If
                project.ProjectNumber = CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project", ""))
                debugLines.Add(CStr("ProjectNumber: " & MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_project", "")))
                project.Description = Left(CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_workingsite", "")), FortnoxProjectLeaderMaxLength)
                debugLines.Add("Description: " & Left(CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_workingsite", "")), FortnoxProjectLeaderMaxLength))
                project.ProjectLeader = FortnoxProjectLeader(CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_manager_name", "")))
                debugLines.Add("ProjectLeader: " & project.ProjectLeader)
                project.Status = ProjectConnector.Status.Ongoing
                debugLines.Add("Status: " & ProjectConnector.Status.Ongoing.ToString())
                project.StartDate = startDate
                debugLines.Add("StartDate: " & startDate)
                project.EndDate = endDate
                debugLines.Add("EndDate: " & endDate)
                project.Comments = FortnoxProjectComment(CStr(MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "str_comment", "")))
                debugLines.Add("Comments: " & project.Comments)
                connector.Create(project)
            Catch ex As Exception
                Dim errorMessage As String = "Error on Insert - externalSyncObjecttypeProject: " & Join(debugLines.ToArray(), vbCrLf)
                MelroroCommon.HandleSynkException(externalSyncConfig, errorMessage)
                Throw New Exception(errorMessage, ex)
            End Try
        End If
        ' This check covers both Update and Create, and it assumes connector.Error is set whenever
        ' HasError is true.
        If connector.HasError Then
            Dim debugText As String = Join(debugLines.ToArray(), vbCrLf)
            Dim errorMessage As String = String.Format("ERROR FN3 project insert/update with code {0} : {1} : {2}", connector.Error.Code.ToString(), connector.Error.Message, debugText)
            MelroroCommon.HandleSynkException(externalSyncConfig, errorMessage)
            Throw New Exception(errorMessage)
        End If
        ' The lines are appended with no separator. For example, "X" plus an update of project 12
        ' with no optional fields gives "XProjectNumber: 12", then the EndDate, Status and
        ' StartDate lines, each joined by CRLF.
        str_debugdata &= Join(debugLines.ToArray(), vbCrLf)
        Return str_debugdata
    End Function
End Module
