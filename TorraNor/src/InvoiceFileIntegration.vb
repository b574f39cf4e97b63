' Imports invoice files from a configured folder into the imported_invoice_file table, one row per
' company and document number. PDF files are stored as they are, under a number taken from the
' file name. XML envelopes have their base64 PDF attachments merged into one PDF, stored under the
' envelope's DocumentID. Each stored file is moved to a processed subfolder and the config's
' time_sync is updated. Files that throw are logged and moved to an error subfolder, and the loop
' goes on to the next file.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Linq
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports ZalsaLio.ExternalSync.Upsales
Imports Serilog

Module InvoiceFileIntegration

  Sub SyncHandlerInvoiceFile()
    ' Other resource types fall through and do nothing.
    If externalSyncConfig.ResourceType = ZalsaLio.Core.Types.__ExternalSync.ResourceType.JotDocumentOCR_PDF Then
      ' Forward slashes become backslashes; the file name below is taken after either.
      Dim root = Replace(externalSyncConfig.Parameter1, "/", "\")
      Dim processedFolder As String = Path.Combine(root, "processed")
      Dim errorFolder As String = Path.Combine(root, "error")

      ' CreateDirectory does nothing if the folder already exists.
      Directory.CreateDirectory(processedFolder)
      Directory.CreateDirectory(errorFolder)
      ' GetFiles lists only the top level, so the processed and error subfolders are not scanned
      ' again. Files that are neither .pdf nor .xml are left where they are.
      For Each file In Directory.GetFiles(root)
        Dim filename = IO.Path.GetFileName(file)


        Try
          If LCase(filename).EndsWith(".pdf") Then
            ' The number comes from the file name through numbers and toSQLint. If the result is
            ' not positive, the file is skipped and stays in the root.
            Dim invoice_no As Integer = CInt(toSQLint(numbers(filename)))
            If invoice_no > 0 Then
              Dim QueryFirst = New SqlClient.SqlCommand(String.Format("select top 1 id from imported_invoice_file with(nolock) where int_company = {0} and int_documentno = {1}", externalSyncConfig.Company, invoice_no), conn2)
              Dim reader As SqlDataReader = QueryFirst.ExecuteReader()
              Dim query As SqlCommand
              ' An existing row for this company and number is updated; otherwise a new row is
              ' inserted. Either way the command runs on conn3 while the reader is open on conn2.
              If reader.Read() Then
                query = New SqlCommand(String.Format("update imported_invoice_file set bin_invoice = @invoiceblob where id = {0}", reader("id")), conn3)
              Else
                query = New SqlCommand(String.Format("insert into imported_invoice_file (int_company, int_documentno, bin_invoice) values ({0}, {1}, @invoiceblob)", externalSyncConfig.Company, invoice_no), conn3)
              End If
              ' The reader must be closed before conn2 runs the time_sync update below, because an
              ' open reader blocks other commands on that connection.
              reader.Close()

              Dim theBlob() As Byte
              Using fileStream As New FileStream(file, FileMode.Open, FileAccess.Read)
                ' Convert.ToInt32 throws for files larger than Int32.MaxValue bytes, and the catch
                ' then moves the file to the error folder.
                Dim length As Integer = Convert.ToInt32(fileStream.Length)
                theBlob = New Byte(length - 1) {}
                fileStream.Read(theBlob, 0, length)
              End Using

              'Add the binary data Parameter(must use the actual size of the length)
              Dim BinParam As New SqlParameter("@invoiceblob", SqlDbType.Binary, theBlob.Length, ParameterDirection.Input.ToString)
              BinParam.Value = theBlob
              query.Parameters.Add(BinParam)
              'Put the file into the SQL's OLE column
              query.ExecuteNonQuery()

              ' The file is moved only after the database write succeeds, so a failed write sends
              ' it to the error folder instead.
              MoveFileToFolder(file, filename, processedFolder)

              'last configuration sync query
              MelroroCommon.query = New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn2)
              MelroroCommon.query.ExecuteNonQuery()
            End If
          ElseIf LCase(filename).EndsWith(".xml") Then
            Dim doc = XDocument.Load(file)
            Dim namespc = "{urn:sfti:documents:ObjectEnvelope:1:0}"
            ' The braces prefix turns the name into a namespaced XName.
            Dim envelope = doc.Root.Element($"{namespc}ObjectEnvelope")
            If envelope Is Nothing Then
              Log.Error($"XML has no attachments. ObjectEnvelope tag missing in '{filename}'")
              MoveFileToFolder(file, filename, processedFolder)
              Continue For
            End If
            Dim documentRef = envelope.Element($"{namespc}DocumentReference").Element($"{namespc}DocumentID").Value
            If documentRef = Nothing Then
              Continue For
            End If

            Dim ocrCheckNumberCount As Integer
            If String.IsNullOrWhiteSpace(externalSyncConfig.Parameter2) Then
              ocrCheckNumberCount = 0
            Else
              ' Parameter2 gives how many trailing check digits to drop from the ID.
              ocrCheckNumberCount = Convert.ToInt32(externalSyncConfig.Parameter2)
            End If
            Dim intDocumentno = StripCheckNumber(documentRef, ocrCheckNumberCount)

            Dim QueryFirst = New SqlClient.SqlCommand(String.Format("select top 1 id from imported_invoice_file with(nolock) where int_company = {0} and int_documentno = @documentno", externalSyncConfig.Company), conn2)
            QueryFirst.Parameters.AddWithValue("@documentno", intDocumentno)
            Dim reader As SqlDataReader = QueryFirst.ExecuteReader()
            Dim query As SqlCommand
            If reader.Read() Then
              query = New SqlCommand(String.Format("update imported_invoice_file set bin_invoice = @invoiceblob where id = {0}", reader("id")), conn3)
            Else
              query = New SqlCommand(String.Format("insert into imported_invoice_file (int_company, int_documentno, bin_invoice) values ({0}, @documentno, @invoiceblob)", externalSyncConfig.Company), conn3)
              query.Parameters.AddWithValue("@documentno", intDocumentno)
            End If
            reader.Close()

            ' Only EncodedData elements with format BASE64 and mimeCode application/pdf are kept.
            ' The ?. operators keep the non-short-circuit And from dereferencing a null.
            Dim encodedObjects = envelope.Elements($"{namespc}EncodedObject").Where(Function(o)
                                                                                       Dim encodedData = o.Element($"{namespc}EncodedData")
                                                                                       Return encodedData IsNot Nothing And
                                                                                              encodedData?.Attribute("format")?.Value = "BASE64" And
                                                                                              encodedData?.Attribute("mimeCode")?.Value = "application/pdf"
                                                                                     End Function)

            Using memoryStream As New System.IO.MemoryStream
              ' Each attachment's pages are appended in envelope order into one PDF held in
              ' memoryStream.
              Using doc1 As New Document
                Using CommonData = New PdfSmartCopy(doc1, memoryStream)
                  doc1.Open()
                  Dim documents As New List(Of Byte())
                  For Each encodedObject In encodedObjects
                    Dim data As Byte() = Convert.FromBase64String(encodedObject.Element($"{namespc}EncodedData").Value)
                    documents.Add(data)
                    Dim reader1 As New PdfReader(data)
                    CommonData.AddDocument(reader1)
                    reader1.Close()
                  Next
                  doc1.Close()
                End Using
              End Using
              ' This runs after the document is closed, so the PDF is complete.
              ' MemoryStream.ToArray still works after the stream is closed.
              Dim theBlob() As Byte = memoryStream.ToArray()

              'Add the binary data Parameter(must use the actual size of the length)
              Dim BinParam As New SqlParameter("@invoiceblob", SqlDbType.Binary, theBlob.Length, ParameterDirection.Input)
              BinParam.Value = theBlob
              query.Parameters.Add(BinParam)
              'Put the file into the SQL's OLE column
              query.ExecuteNonQuery()
            End Using


            MoveFileToFolder(file, filename, processedFolder)

            'last configuration sync query
            MelroroCommon.query = New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn2)
            MelroroCommon.query.ExecuteNonQuery()
          End If
        Catch ex As Exception
          Log.Error(ex, $"Failed to process file '{filename}'.")
          ' Any exception in the steps above lands here, so one bad file does not stop the loop.
          MoveFileToFolder(file, filename, errorFolder)
        End Try
      Next
    End If
  End Sub

  Private Sub MoveFileToFolder(sourceFile As String, filename As String, destinationFolder As String)
    ' If the source is already gone, nothing happens.
    If File.Exists(sourceFile) Then
      Dim destinationFile As String = Path.Combine(destinationFolder, filename)
      If File.Exists(destinationFile) Then
        ' An earlier file with the same name is overwritten.
        File.Delete(destinationFile)
      End If
      File.Move(sourceFile, destinationFile)
    End If
  End Sub

  ''' <summary>
  ''' Drops trailing check digits. For example, "12345" with count 1 gives "1234" and with count 2
  ''' gives "123". Any other count returns the input unchanged. A string shorter than the count
  ''' throws.
  ''' </summary>
  Private Function StripCheckNumber(documentNumber As String, ocrCheckNumberCount As Integer)
    Select Case ocrCheckNumberCount
      Case 1
        Return documentNumber.Substring(0, documentNumber.Length - 1)
      Case 2
        Return documentNumber.Substring(0, documentNumber.Length - 2)
      Case Else
        Return documentNumber
    End Select
  End Function

  ''' <summary>
  ''' iTextSharp 5's PdfCopy.AddDocument, which the served 4.1.6 API lacks: copies every page.
  ''' </summary>
  <System.Runtime.CompilerServices.Extension>
  Private Sub AddDocument(copy As PdfCopy, reader As PdfReader)
    ' PdfReader pages are numbered from 1, so this loop covers every page. It is called on the
    ' PdfSmartCopy instance, which derives from PdfCopy.
    For i = 1 To reader.NumberOfPages
      copy.AddPage(copy.GetImportedPage(reader, i))
    Next
  End Sub

End Module
