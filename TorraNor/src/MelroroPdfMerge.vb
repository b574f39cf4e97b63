Imports System.Threading.Thread
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Module MelroroPdfMerge
    ' _in folders whose cycle failed; they wait until no other folder is pending.
    Dim failed As New List(Of String)
    Public Sub pdfmergemainloop()

        Dim merge_base_path As String = MelroroCommon.system_basepath_web
        Dim merge_std_folder As String = "shared\pdfmerge\"

        ' Creating the watch folder up front keeps GetDirectories from throwing on first start.
        If Directory.Exists(merge_base_path & merge_std_folder) = False Then
            Directory.CreateDirectory(merge_base_path & merge_std_folder)
        End If

        Do While True

            Dim foundinfolder As Boolean = False
            Dim foundoutfolder As Boolean = False
            Dim infolder As String = ""
            Dim outfolder As String = ""
            Dim tempfolder As String = ""
            Dim outfoldertemp As String = ""
            Dim foldersfound As String()
            Dim index As Integer = 0

            Dim ms1 As Byte() = Nothing
            Try
                'Loops folders and locates any in folders without their out folder
                foldersfound = Directory.GetDirectories(merge_base_path & merge_std_folder).Select(Function(dir) dir).Where(Function(dir) Text.RegularExpressions.Regex.IsMatch(dir, "_in$")).ToArray


                ' Stops at the first free _in folder or after the last entry, so at most one
                ' folder is merged per cycle.
                Do Until foundinfolder Or foldersfound.Count <= 0

                    infolder = foldersfound(index)
                    ' For example, "x_in" maps to "x_out" and "x_out_temp".
                    outfolder = Left$(infolder, Len(infolder) - Len("_in")) & "_out"
                    tempfolder = Left$(infolder, Len(infolder) - Len("_in")) & "_out_temp"

                    ' An _in folder is claimed only if neither its _out nor its _out_temp folder
                    ' exists. The _out_temp folder marks work in progress, so a folder is never
                    ' picked twice.
                    If Directory.Exists(outfolder) = True Or Directory.Exists(tempfolder) = True Or failed.Contains(infolder) Then

                    Else
                        outfoldertemp = tempfolder
                        foundinfolder = True
                        foundoutfolder = True
                    End If

                    index += 1
                    If index = foldersfound.Count Then
                        foundinfolder = True
                    End If

                Loop
                If foundoutfolder = False Then failed.Clear()


                If foundoutfolder = True Then

                    'create folder in temp
                    Directory.CreateDirectory(outfoldertemp)
                    'grab all pdf files in inpath
                    Dim pdfs As String() = Directory.GetFiles(infolder, "*.pdf")

                    ' The merge is written under the temp name and renamed to _out only
                    ' afterwards.
                    Dim mergepath As String = outfoldertemp & "\merged.pdf"
                    'merge pdf files in inpath
                    MergeFiles(mergepath, pdfs)

                    'move from temp to outpath
                    Directory.Move(outfoldertemp, outfolder)

                    mergepath = outfolder & "\merged.pdf"

                    ' The record id comes from the folder name after the base path. For example,
                    ' "sig-contract-42_out" becomes "sig-contract-42", which splits into "sig",
                    ' "contract" and "42".
                    Dim idparts() As String = Split(Split(Mid(outfolder, Len(merge_base_path & merge_std_folder) + 1), "_")(0), "-")

                    ' With fewer than three dash parts the merged file is still published but no
                    ' record is updated.
                    If UBound(idparts) >= 2 Then

                        Dim doctype As String = idparts(0)
                        Dim doctable As String = idparts(1)
                        Dim docid As String = idparts(2)

                        If doctable = "contract" Or doctable = "document" Then
                            Try
                                Dim fstream As New IO.FileStream(mergepath, IO.FileMode.Open, IO.FileAccess.Read)
                                ' A file larger than Int32.MaxValue bytes makes Convert.ToInt32
                                ' throw, which the catch below logs.
                                Dim binStorageSize As Integer = Convert.ToInt32(fstream.Length)
                                ReDim ms1(binStorageSize - 1)
                                fstream.Read(ms1, 0, binStorageSize)
                                fstream.Close()
                            Catch exblob As Exception
                                Serilog.Log.Error(exblob, $"Error reading pdf for blob update in pdfmerge from file at path {mergepath}")
                            End Try

                            Using sqlcon As New SqlClient.SqlConnection(MelroroCommon.dsn)

                            sqlcon.Open()
                            Dim BlobCommand As SqlClient.SqlCommand
                            Dim BlobParameter As New SqlClient.SqlParameter("@fieldblob", SqlDbType.Binary, ms1.Length, ParameterDirection.Input.ToString)
                            BlobParameter.Value = ms1
                            Dim binaryfieldname As String = ""
                            If doctable = "contract" Then
                                binaryfieldname = "bin_contract_signed"
                            ElseIf doctable = "document" Then
                                binaryfieldname = "bin_document_with_appendix"
                            End If

                            ' For "contract" and id 42 this runs "update contract_blob set
                            ' bin_contract_signed = @fieldblob where int_contract = 42".
                            BlobCommand = New SqlClient.SqlCommand(String.Format("update {0}_blob set {1} = @fieldblob where int_{2} = {3}", doctable, binaryfieldname, doctable, MelroroCommon.toSQLint(docid)), sqlcon)
                            BlobCommand.Parameters.Add(BlobParameter)
                            BlobCommand.ExecuteNonQuery()
                            sqlcon.Close()
                            End Using
                        End If

                    End If

                End If

            Catch ex As Exception
                ' A cycle that fails before the move removes its _out_temp folder, so that _in
                ' folder is tried again once no other folder is pending. The outer loop keeps
                ' running.
                Serilog.Log.Error(ex, "Error pdfmerge: " & ex.Message)
                Serilog.Log.Information("in folder: " & infolder)
                Serilog.Log.Information("out folder: " & outfolder)
                If outfoldertemp <> "" AndAlso Directory.Exists(outfoldertemp) Then
                    failed.Add(infolder)
                    Try
                        Directory.Delete(outfoldertemp, True)
                    Catch cleanupEx As Exception
                        Serilog.Log.Error(cleanupEx, "Could not remove temp folder: " & outfoldertemp)
                    End Try
                End If
            End Try

            ' Polls every two seconds.
            Sleep(2000)
        Loop
    End Sub

    ''' <summary>
    ''' Merge pdf files.
    ''' </summary>
    ''' <param name="destinationFile">The destination file path.</param>
    ''' <param name="sourceFiles">The list of files to be concatenated.</param>
    Public Sub MergeFiles(destinationFile As String, sourceFiles As String())
        ' Page order follows an ordinal, case-insensitive sort of the paths, so "10.pdf" comes
        ' before "2.pdf".
        Array.Sort(sourceFiles, StringComparer.OrdinalIgnoreCase)
        Try

            ' creating a stream
            Using fileStream As New FileStream(destinationFile, FileMode.Create)
                Dim documentResult As New Document()
                ' creating a writer that listens to the document
                ' and directs a PDF-stream to a file
                Dim writerResult As PdfCopy = New PdfCopy(documentResult, fileStream)

                ' opening the document
                documentResult.Open()

                For Each sourceFile As String In sourceFiles

                    ' FlattenForms may close the reader it receives and return a new one, so only
                    ' the returned reader is used below.
                    Dim thereader = FlattenForms(New PdfReader(sourceFile), sourceFile)
                    Try

                        ' PdfReader pages are numbered from 1, hence i + 1.
                        For i As Integer = 0 To thereader.NumberOfPages - 1
                            writerResult.AddPage(writerResult.GetImportedPage(thereader, i + 1))

                        Next
                        ' Releases this reader's data from the writer before the reader is closed.
                        writerResult.FreeReader(thereader)

                    Finally
                        ' closing the reader
                        thereader.Close()
                    End Try
                Next

                documentResult.Close()
            End Using

        Catch ex As Exception
            Serilog.Log.Error(ex, ex.Message)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Flattens Acroform in a PdfReader to allow merging with iTextSharp.
    ''' Without it merging can fail with the following iTextSharp Error:
    ''' System.Exception: Serious error!  getAsArray: Key NeedAppearances has already been used.
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <param name="sourceFile"></param>
    ''' <returns>A PdfReader instance of the flattened document, or the 
    ''' origin PdfReader instance passed in if there are no Acroforms
    ''' or of a Flattening error was encountered.</returns>
    Private Function FlattenForms(reader As PdfReader, sourceFile As String) As PdfReader

        ' Check if the document has any Acroforms
        If reader.AcroFields.Fields.Count = 0 Then
            ' No Acroforms, so just return the Reader without any changes.
            Return reader
        End If

        Try
            ' Create a stream to manipulate the Acroforms in for Flattening.
            Dim stream = New MemoryStream()

            ' Create a stamper to flatten the Acroforms.
            Dim stamper = New PdfStamper(reader, stream)

            If stamper.AcroFields.Xfa.XfaPresent Then
                ' E.g. generated from templates:
                reader.Catalog.GetAsDict(PdfName.ACROFORM).Remove(PdfName.XFA)
                stamper.AcroFields.Xfa.XfaPresent = False
            End If

            ' IMPORTANT OR YOU GET the error:  getAsArray: Key NeedAppearances has already been used.
            Dim needAppearances As PdfBoolean = DirectCast(reader.AcroForm, PdfDictionary).GetAsBoolean(PdfName.NEEDAPPEARANCES)
            If needAppearances IsNot Nothing AndAlso needAppearances.BooleanValue Then

                stamper.AcroFields.GenerateAppearances = True

                ' Only text, list and combo fields are set again before flattening,
                ' so that signature fields are not touched.
                For Each vFieldName As String In stamper.AcroFields.Fields.Keys
                    Select Case stamper.AcroFields.GetFieldType(vFieldName)

                        ' Setting a field to its own value makes the stamper rebuild its
                        ' appearance, so the value stays visible after flattening.
                        Case AcroFields.FIELD_TYPE_TEXT,
                                 AcroFields.FIELD_TYPE_LIST,
                                 AcroFields.FIELD_TYPE_COMBO
                            ' Flatten it:
                            stamper.AcroFields.SetField(vFieldName, stamper.AcroFields.GetField(vFieldName))
                    End Select
                Next
            End If
            stamper.FormFlattening = True

            ' IMPORTANT OR YOU GET the error:  getAsArray: Key NeedAppearances has already been used.
            stamper.Close()
            ' The flattened bytes now live in the memory stream, so the original reader is no
            ' longer needed.
            reader.Close()

            Return New PdfReader(stream.ToArray())
        Catch ex As Exception
            ' Just use it as it is if could not be flattened.
            Serilog.Log.Warning(ex, "pdfmerge: could not flatten the form in {SourceFile}, merging it as it is", sourceFile)
            reader.Close()

            ' Reopens the file from disk, because the reader passed in has just been closed.
            Return New PdfReader(sourceFile)
        End Try
    End Function

End Module
