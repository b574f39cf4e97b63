' Imports invoice files from a configured folder into the imported_invoice_file table, keeping one
' row per company and document number. SyncHandlerInvoiceFile acts only when the shared sync
' configuration has resource type 175. It scans the folder named by Parameter1 and stores each PDF
' as it is. For each XML envelope it decodes the base64 PDF attachments and merges them into one
' PDF with iTextSharp before storing it. A matching row is updated, otherwise one is inserted, and
' time_sync is stamped after each stored file. MoveFileToFolder then files each source into a
' processed or error subfolder, and StripCheckNumber trims trailing digits from XML document IDs
' as Parameter2 sets.
Imports System
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Serilog

Module InvoiceFileIntegration

    Public Sub SyncHandlerInvoiceFile()
        If __global__externalSyncConfig.ResourceType IsNot Nothing AndAlso __global__externalSyncConfig.ResourceType = 175 Then
            ' Forward slashes become backslashes so that the name split below, which looks for the
            ' last backslash, works on the listed paths.
            Dim filePath = Replace(__global__externalSyncConfig.Parameter1, "/", "\")
            Dim processedFolder As String = Path.Combine(filePath, "processed")
            Dim errorFolder As String = Path.Combine(filePath, "error")
            ' CreateDirectory does nothing when the folder already exists. GetFiles lists only
            ' top-level files, so files moved into these subfolders are not listed again.
            Directory.CreateDirectory(processedFolder)
            Directory.CreateDirectory(errorFolder)

            For Each file In Directory.GetFiles(filePath)
                ' InStrRev gives the 1-based position of the last backslash and Mid takes what
                ' follows it. For example, "C:\in\123.pdf" has its last backslash at 6, so Mid
                ' from 7 gives "123.pdf".
                Dim filename As String = Mid(file, InStrRev(file, "\") + 1)
                Try
                    If LCase(filename).EndsWith(".pdf") Then
                        ' A result of zero or less skips the file without moving it, so it stays
                        ' in the input folder.
                        Dim ras As Integer = toSQLint(numbers(filename))
                        If ras > 0 Then
                            ' This lookup only decides between updating the first matching row and
                            ' inserting a new one.
                            Dim reader = New SqlCommand(String.Format("select top 1 id from imported_invoice_file with(nolock) where int_company = {0} and int_documentno = {1}", __global__externalSyncConfig.Company, ras), conn2).ExecuteReader()
                            Dim cmd As SqlCommand
                            If reader.Read Then
                                cmd = New SqlCommand(String.Format("update imported_invoice_file set bin_invoice = @invoiceblob where id = {0}", reader("id")), conn3)
                            Else
                                cmd = New SqlCommand(String.Format("insert into imported_invoice_file (int_company, int_documentno, bin_invoice) values ({0}, {1}, @invoiceblob)", __global__externalSyncConfig.Company, ras), conn3)
                            End If
                            ' The reader is closed before conn2 runs the time_sync update, because
                            ' a SqlClient connection allows one open reader at a time unless MARS
                            ' is enabled.
                            reader.Close()
                            Using fStream As New FileStream(file, FileMode.Open, FileAccess.Read)
                            ' A file longer than Int32.MaxValue bytes makes Convert.ToInt32 throw
                            ' OverflowException, and the Catch then moves the file to the error
                            ' folder.
                            Dim contents As Integer = Convert.ToInt32(fStream.Length)
                            Dim fileData(contents - 1) As Byte
                            fStream.Read(fileData, 0, contents)
                            fStream.Close()
                            Dim currParam As New SqlParameter("@invoiceblob", SqlDbType.Binary, fileData.Length, ParameterDirection.Input.ToString)
                            currParam.Value = fileData
                            cmd.Parameters.Add(currParam)
                            cmd.ExecuteNonQuery()
                            End Using

                            ' The file is moved only after its row is written. Any exception
                            ' before this point goes to the Catch, which sends the file to the
                            ' error folder instead.
                            MoveFileToFolder(file, filename, processedFolder)

                            ' time_sync is stamped once for every stored file, not once per pass
                            ' over the folder.
                            query = New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn2)
                            query.ExecuteNonQuery()
                        End If
                    ElseIf LCase(filename).EndsWith(".xml") Then
                        Dim xmlDocument = XDocument.Load(file)
                        ' The namespace is written as "{uri}", so concatenating it with a local
                        ' name converts to an XName in that namespace.
                        Dim namespaces As String = "{urn:sfti:documents:ObjectEnvelope:1:0}"

                        ' Only a direct child of the root is searched for.
                        Dim objectEnvelope = xmlDocument.Root.Element(namespaces & "ObjectEnvelope")
                        If objectEnvelope Is Nothing Then
                            Log.Error($"XML has no attachments. ObjectEnvelope tag missing in '{filename}'")
                            ' An envelope-less XML has nothing to store, but it is still filed as
                            ' processed rather than as an error.
                            MoveFileToFolder(file, filename, processedFolder)
                            Continue For
                        End If

                        Dim documentReference = objectEnvelope.Element(namespaces & "DocumentReference")
                        Dim documentId = documentReference.Element(namespaces & "DocumentID").Value
                        ' VB compares a String with Nothing as an empty string, so an empty
                        ' DocumentID also skips the file and leaves it in the input folder. A
                        ' missing DocumentReference or DocumentID element throws instead, and the
                        ' Catch sends the file to the error folder.
                        If documentId = Nothing Then
                            Continue For
                        End If

                        Dim numToStrip As Integer
                        ' A blank Parameter2 means no digits are stripped. A non-numeric value
                        ' throws FormatException, and the Catch moves the file to the error
                        ' folder.
                        If String.IsNullOrWhiteSpace(__global__externalSyncConfig.Parameter2) Then
                            numToStrip = 0
                        Else
                            numToStrip = Convert.ToInt32(__global__externalSyncConfig.Parameter2)
                        End If
                        Dim number = StripCheckNumber(documentId, numToStrip)

                        Dim selectCommand As New SqlCommand(String.Format("select top 1 id from imported_invoice_file with(nolock) where int_company = {0} and int_documentno = @documentno", __global__externalSyncConfig.Company), conn2)
                        selectCommand.Parameters.AddWithValue("@documentno", number)
                        Dim reader As SqlDataReader = selectCommand.ExecuteReader()
                        Dim cmd As SqlCommand
                        If reader.Read Then
                            cmd = New SqlCommand(String.Format("update imported_invoice_file set bin_invoice = @invoiceblob where id = {0}", reader("id")), conn3)
                        Else
                            cmd = New SqlCommand(String.Format("insert into imported_invoice_file (int_company, int_documentno, bin_invoice) values ({0}, @documentno, @invoiceblob)", __global__externalSyncConfig.Company), conn3)
                            cmd.Parameters.AddWithValue("@documentno", number)
                        End If
                        reader.Close()

                        ' Only EncodedData elements marked BASE64 with mimeCode application/pdf
                        ' are kept. The Where runs lazily when the loop below enumerates it.
                        Dim attachings = objectEnvelope.Elements(namespaces & "EncodedObject").Where(Function(o)
                                                                                                         Dim pdfData = o.Element(namespaces & "EncodedData")
                                                                                                         Return pdfData IsNot Nothing _
                                                                                                             And pdfData?.Attribute("format")?.Value = "BASE64" _
                                                                                                             And pdfData?.Attribute("mimeCode")?.Value = "application/pdf"
                                                                                                     End Function)

                        ' The copy and document blocks end before mstream.ToArray, so the merged
                        ' PDF is complete in the stream when it is read.
                        Using mstream = New MemoryStream()
                            Using document As New Document()
                                Using copy As New PdfSmartCopy(document, mstream)
                                    document.Open()

                                    Dim fileData As New List(Of Byte())
                                    For Each attachment In attachings
                                        Dim base64 = attachment.Element(namespaces & "EncodedData").Value
                                        Dim content As Byte() = Convert.FromBase64String(base64)
                                        fileData.Add(content)

                                        ' The attachments are appended in envelope order, and each
                                        ' reader is closed once its pages are copied.
                                        Dim reader1 As New PdfReader(content) ' Lets just assume that the file is always pdf format
                                        copy.AddDocument(reader1)
                                        reader1.Close()
                                    Next

                                    document.Close()
                                End Using
                            End Using

                            Dim fileBuffer As Byte() = mstream.ToArray()
                            Dim currParam As New SqlParameter("@invoiceblob", SqlDbType.Binary, fileBuffer.Length, 1)
                            currParam.Value = fileBuffer
                            cmd.Parameters.Add(currParam)
                            cmd.ExecuteNonQuery()
                        End Using

                        MoveFileToFolder(file, filename, processedFolder)

                        query = New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn2)
                        query.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    ' Each file is caught separately, so one bad file does not stop the rest of
                    ' the folder from being processed.
                    Log.Error(ex, $"Failed to process file '{filename}'.")
                    MoveFileToFolder(file, filename, errorFolder)
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' File.Move fails when the target exists, so an earlier file with the same name is deleted
    ''' first. If the source is already gone, nothing happens.
    ''' </summary>
    Private Sub MoveFileToFolder(sourceFile As String, filename As String, destinationFolder As String)
        If File.Exists(sourceFile) Then
            Dim destinationPath = Path.Combine(destinationFolder, filename)
            If File.Exists(destinationPath) Then
                File.Delete(destinationPath)
            End If
            File.Move(sourceFile, destinationPath)
        End If
    End Sub

    ''' <summary>
    ''' The count sets how many trailing characters to drop. For example, "12345" gives "1234" with
    ''' 1 and "123" with 2. With a count of 1 or 2, an ID shorter than the count makes Substring
    ''' throw.
    ''' </summary>
    Private Function StripCheckNumber(documentNumber As String, ocrCheckNumberCount As Integer)
        Dim number
        Select Case ocrCheckNumberCount
            Case 1
                number = documentNumber.Substring(0, documentNumber.Length - 1)
            Case 2
                number = documentNumber.Substring(0, documentNumber.Length - 2)
            ' Any other count, including 0, returns the ID unchanged.
            Case Else
                number = documentNumber
        End Select
        Return number
    End Function

End Module
