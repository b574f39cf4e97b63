' Moves supplier-invoice data between the database and an FTP server using a fixed folder layout
' on each side. syncHandlerPyramid reads its settings from __global__externalSyncConfig and
' branches on ResourceType. The export branch writes approved, unexported invoices into text
' files, marks them exported and calls PyramidFTPUpload, which sends each waiting file to
' folder_in/build/ and renames it into folder_in/work/. Each import branch first calls
' PyramidFTPDownload, which copies every file in folder_out/work/ to the local download folder and
' moves the server copy into proc/. The branch then parses the files carrying its own name prefix,
' upserts or deletes rows, archives the files under processed\ and stamps
' external_sync_config.time_sync.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports Serilog
Imports SupplierInvoiceStatusEnum = ZalsaLio.Core.Types.Enums.SupplierInvoiceStatus

''' <summary>
''' Declares no fields of its own. rs2, query, conn2, conn3, conn4 and the folder constants it uses
''' are defined outside this module, so every method here shares them with other code.
''' </summary>
Module RekylPyramid
    Public Function PyramidFTPDownload(syncid As Integer, target As String, credential As NetworkCredential, sync_pyramid_ftp_hostname As String, sync_pyramid_ftp_folder_out As String) As Boolean
        Log.Information("PyramidPDFDownload")
        Dim result = False

        Dim ftpStream As System.IO.Stream = Nothing
        Dim response As FtpWebResponse = Nothing

        Try

            ' Both local folders are created up front, so the Move into pyramid\ here and the
            ' import branches' moves into processed\ do not fail when the folders do not exist
            ' yet.
            If Not System.IO.Directory.Exists(DOWNLOAD_FOLDER & "pyramid\") Then
                System.IO.Directory.CreateDirectory(DOWNLOAD_FOLDER & "pyramid\")
            End If
            If Not System.IO.Directory.Exists(DOWNLOAD_FOLDER & "pyramid\processed\") Then
                System.IO.Directory.CreateDirectory(DOWNLOAD_FOLDER & "pyramid\processed\")
            End If

            Dim listRequest As FtpWebRequest = Nothing
            Try
                ' ListDirectory returns bare names, one per line, which the loop below reads.
                ' Every request in this method uses passive mode and binary transfer.
                listRequest = DirectCast(System.Net.WebRequest.Create(target + "work/"), FtpWebRequest)
                listRequest.Method = WebRequestMethods.Ftp.ListDirectory
                listRequest.Credentials = credential
                listRequest.UsePassive = True
                listRequest.UseBinary = True
            Catch ex As Exception
                Log.Error(ex, "FTPdownload error - Create listrequest: " & ex.Message)
                If listRequest IsNot Nothing Then
                    listRequest = Nothing
                End If
                result = False
                ' Exit Function returns result, which is False here, and no file has been touched
                ' yet.
                Exit Function
            End Try


            Dim streamReader As IO.StreamReader = Nothing
            Try
                ' The listing is read line by line while each file is fetched with its own
                ' request, so the listing response stays open for the whole loop.
                Dim ListStream = listRequest.GetResponse.GetResponseStream
                streamReader = New System.IO.StreamReader(ListStream)

                While Not streamReader.EndOfStream = True
                    Dim namn = streamReader.ReadLine
                    ' Blank lines are skipped. IsPlainFileName rejects names containing path or
                    ' invalid characters, and the "." and ".." entries, because namn is joined
                    ' straight into local paths and remote URLs.
                    If Trim(namn) <> "" AndAlso IsPlainFileName(namn) Then
                        Log.Information("FTP downloading file, " & target & "work/" & namn)
                        ' The download goes to TEMP_FOLDER first, so this method puts a file into
                        ' the download folder only after its copy loop has finished. A stale temp
                        ' copy from an earlier failed attempt is removed here.
                        If System.IO.File.Exists(TEMP_FOLDER & namn) Then
                            System.IO.File.Delete(TEMP_FOLDER & namn)
                        End If
                        Dim stream As New System.IO.FileStream(TEMP_FOLDER & namn, IO.FileMode.Create)

                        ' Each file gets its own download request carrying the same credential and
                        ' transfer settings as the listing request.
                        Dim ftpRequest As FtpWebRequest = DirectCast(System.Net.WebRequest.Create(target & "work/" & namn), FtpWebRequest)
                        ftpRequest.Method = WebRequestMethods.Ftp.DownloadFile
                        ftpRequest.Credentials = credential
                        ftpRequest.UsePassive = True
                        ftpRequest.UseBinary = True

                        Try
                            ' If the download request fails, the empty temp file is closed and the
                            ' loop moves to the next name. The server copy stays in work/, so a
                            ' later call tries it again.
                            response = DirectCast(ftpRequest.GetResponse(), FtpWebResponse)
                        Catch ex As Exception
                            If response IsNot Nothing Then
                                response.Close()
                            End If
                            Log.Error(ex, "FTPdownload error - FtpWebResponse: " & ex.Message)
                            stream.Close()
                            Continue While

                        End Try
                        Try
                            ' A failure opening the response stream is handled the same way:
                            ' response and temp file are closed and the name is skipped.
                            ftpStream = response.GetResponseStream()
                        Catch ex As Exception
                            If ftpStream IsNot Nothing Then
                                ftpStream.Close()
                            End If
                            Log.Error(ex, "FTPdownload error - ftpStream: " & ex.Message)
                            response.Close()
                            stream.Close()
                            Continue While

                        End Try

                        Dim numberOfByteToReadEveryTime = response.ContentLength

                        ' Copies in 2048-byte chunks until Read returns 0, which happens only at
                        ' end of stream. For a 5000-byte file the reads could return 2048, 2048
                        ' and 904 bytes, then 0.
                        Dim bufferSize As Integer = 2048
                        Dim buffer(bufferSize - 1) As Byte
                        Dim readCount As Integer

                        Try
                            readCount = ftpStream.Read(buffer, 0, bufferSize)

                            While readCount > 0
                                stream.Write(buffer, 0, readCount)
                                readCount = ftpStream.Read(buffer, 0, bufferSize)

                            End While
                        Catch ex As Exception
                            Log.Error(ex, "FTPdownload error - buffer reader: " & ex.Message)
                            ' Continue While still runs the Finally block, so both streams are
                            ' closed before the next name. The partial temp file is deleted on the
                            ' next attempt, and the server copy stays in work/ because the move
                            ' and rename below are skipped.
                            Continue While

                        Finally
                            ftpStream.Close()
                            stream.Close()

                        End Try

                        ' File.Move throws when the destination exists, so an earlier download
                        ' with the same name is deleted first and the newest copy replaces it.
                        If System.IO.File.Exists(DOWNLOAD_FOLDER & "pyramid\" & namn) Then
                            System.IO.File.Delete(DOWNLOAD_FOLDER & "pyramid\" & namn)
                        End If
                        Try
                            ' A failed local move is logged, and processing continues with the
                            ' remote rename below.
                            System.IO.File.Move(TEMP_FOLDER & namn, DOWNLOAD_FOLDER & "pyramid\" & namn)
                        Catch ex As Exception
                            Log.Error(ex, "FTPdownload error - Move the file: " & ex.Message)
                        End Try


                        Try
                            ' Any copy already in proc/ under the same name is deleted first, so
                            ' moving work/namn into proc/ does not collide. FTPRename gets the
                            ' destination path from the server root first and the URL of the file
                            ' being moved second, matching PyramidFTPUpload, where build/ moves
                            ' into work/.
                            If FTPFileExists("ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_out & "/proc/" & namn, credential) = True Then
                                FTPDelete("ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_out & "/proc/" & namn, credential)
                            End If
                            FTPRename("/" & sync_pyramid_ftp_folder_out & "/proc/" & namn, "ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_out & "/work/" & namn, credential)
                        Catch ex As Exception
                            Log.Error(ex, "FTPdownload error - Rename: " & ex.Message)

                        End Try

                    End If
                End While
                ' Reached after the last listing line. An exception that escapes the per-file
                ' handlers, such as creating the temp FileStream or the download request, lands in
                ' the Catch below and returns False. Files already handled in this call stay where
                ' they were moved.
                streamReader.Close()
            Catch ex As Exception
                Log.Error(ex, "FTPdownload error - StreamReader: " & ex.Message)
                If streamReader IsNot Nothing Then
                    streamReader.Close()
                End If
                If streamReader IsNot Nothing Then
                    streamReader.Dispose()
                End If

                result = False
                Exit Function
            End Try
        Catch ex As Exception
            ' Exceptions outside the inner handlers end here, for example a failure creating the
            ' local folders. Any open stream and response are closed, and execution continues to
            ' result = True below.
            Log.Error(ex, "FTPdownload error: " & ex.Message)
            If ftpStream IsNot Nothing Then
                Try
                    ftpStream.Close()
                    ftpStream.Dispose()
                Catch ex2 As Exception
                    Log.Error(ex2, "FTPdownload error - close and dispose of ftp stream: " & ex2.Message)
                End Try

            End If
            If response IsNot Nothing Then
                Try
                    response.Close()
                Catch ex2 As Exception
                    Log.Error(ex2, "FTPdownload error - close response object: " & ex2.Message)
                End Try
            End If
        End Try

        result = True

        Return result
    End Function

    ''' <summary>
    ''' Sends each file directly inside UPLOAD_FOLDER\pyramid\ to folder_in/build/ on the server,
    ''' renames it into folder_in/work/, and only then moves the local file to processed\. A new
    ''' NetworkCredential is built from the username and password for every FTP call.
    ''' </summary>
    Public Sub PyramidFTPUpload(syncid As Integer, sync_pyramid_ftp_hostname As String, sync_pyramid_ftp_username As String, sync_pyramid_ftp_password As String, sync_pyramid_ftp_folder_in As String)
        Log.Information("PyramidFTPUpload")

        ' The export branch creates this folder before calling. GetFiles is not recursive, so
        ' files already in processed\ are not listed.
        Dim buildFiles() As String = System.IO.Directory.GetFiles(UPLOAD_FOLDER & "pyramid\")

        For Each Fil As String In buildFiles
            Log.Information("Path: " & Fil)
            Dim namn = IO.Path.GetFileName(Fil)
            Log.Information("File: " & namn)
            Dim KORRLB = ""
            ' FTPUpload's reply is checked for 226, the FTP reply code for a completed transfer.
            ' Any other reply is logged and the upload is repeated. An exception is logged and
            ' ends the sub, so this file and the ones after it stay in the folder for the next
            ' call.
            Do Until Left(KORRLB, 3) = "226"
                Try
                    KORRLB = FTPUpload(Fil, "ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_in & "/build/" & namn, New NetworkCredential(sync_pyramid_ftp_username, sync_pyramid_ftp_password))
                Catch ex As Exception
                    Log.Error(ex, "Error PyramidFTPUpload - Upload: " & ex.Message)
                    KORRLB = ex.ToString
                    Exit Sub
                End Try
                If Left(KORRLB, 3) <> "226" Then
                    Log.Information("FTP upload " & Fil & ": " & KORRLB)
                End If
            Loop
            ' 250 is the FTP reply for a completed file action. Exceptions and other replies are
            ' logged and the sub ends, so this file and the ones after it stay for the next call.
            Do Until Left(KORRLB, 3) = "250"
                Try
                    KORRLB = FTPRename("/" & sync_pyramid_ftp_folder_in & "/work/" & namn, "ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_in & "/build/" & namn, New NetworkCredential(sync_pyramid_ftp_username, sync_pyramid_ftp_password))
                Catch ex As Exception
                    Log.Error(ex, "Error PyramidFTPUpload - Rename: " & ex.Message)
                    KORRLB = ex.ToString
                End Try
                If Left(KORRLB, 3) <> "250" Then
                    Log.Information("FTP rename " & Fil & ": " & KORRLB)
                    Exit Sub
                End If
            Loop
            ' The local move happens only after both reply codes came back. A same-named file
            ' already in processed\ is deleted first because File.Move does not overwrite.
            If System.IO.File.Exists(UPLOAD_FOLDER & "pyramid\processed\" & namn) Then
                System.IO.File.Delete(UPLOAD_FOLDER & "pyramid\processed\" & namn)
            End If
            Try
                System.IO.File.Move(UPLOAD_FOLDER & "pyramid\" & namn, UPLOAD_FOLDER & "pyramid\processed\" & namn)
            Catch ex As Exception
                Log.Error(ex, "Error PyramidFTPUpload - Move: " & ex.Message)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Runs one configured sync. Parameter1 to Parameter6 of __global__externalSyncConfig give the
    ''' hostname, username and password, a value compared with the invoice count per export file,
    ''' and the inbound and outbound folder names. ResourceType selects one of six branches. Any
    ''' other type matches no Case, and nothing happens.
    ''' </summary>
    Public Sub syncHandlerPyramid()
        Dim sync_pyramid_ftp_hostname = __global__externalSyncConfig.Parameter1
        Dim sync_pyramid_ftp_username = __global__externalSyncConfig.Parameter2
        Dim sync_pyramid_ftp_password = __global__externalSyncConfig.Parameter3
        Dim sync_pyramid_company = __global__externalSyncConfig.Parameter4
        Dim sync_pyramid_ftp_folder_in = __global__externalSyncConfig.Parameter5
        Dim sync_pyramid_ftp_folder_out = __global__externalSyncConfig.Parameter6

        Select Case __global__externalSyncConfig.ResourceType
            Case ZalsaLio.Core.Types.Enums.ExternalSyncType.ExportPyramidSupplierinvoice
                ' timesync stays "" unless at least one invoice row is read, which controls the
                ' time_sync update after the upload.
                Dim timesync = ""
                If Not System.IO.Directory.Exists(UPLOAD_FOLDER & "pyramid\") Then
                    System.IO.Directory.CreateDirectory(UPLOAD_FOLDER & "pyramid\")
                End If
                If Not System.IO.Directory.Exists(UPLOAD_FOLDER & "pyramid\processed\") Then
                    System.IO.Directory.CreateDirectory(UPLOAD_FOLDER & "pyramid\processed\")
                End If
                ' Selects this company's approved invoices that are not yet exported, in id order.
                ' For credit invoices (type 'K') the SQL negates total and VAT, so a credit stored
                ' as 100.00 is written as -100.00. The getdate() column is kept as the sync time.
                rs2 = New SqlCommand("select id, str_supplier_number, str_invoice_number, str_invoice_date, str_due_date, str_currency_code, case when str_type_of_invoice = 'K' then -dec_total else dec_total end as dec_total, case when str_type_of_invoice = 'K' then -dec_vat_amount else dec_vat_amount end as dec_vat_amount, getdate() as time_sync from supplierinvoiceview where int_company = " & __global__externalSyncConfig.Company & " and int_status = " & SupplierInvoiceStatusEnum.Approved & " and int_exported = 0 order by id", conn2).ExecuteReader
                Dim increment = 0
                Dim file = ""
                ' sw is declared without a type, so its calls are late-bound. It stays Nothing
                ' until the first row opens a file.
                Dim sw = Nothing
                Do While rs2.Read
                    ' A new file starts on the first row and whenever the running count equals
                    ' sync_pyramid_company as a string. With the value "3", rows 1 to 3 go to file
                    ' A. At row 4 the count of 3 matches: A is closed and moved to the upload
                    ' folder, the count resets to 0, and file B is opened and receives row 4.
                    If increment = 0 Or CStr(increment) = sync_pyramid_company Then
                        If CStr(increment) = sync_pyramid_company Then
                            increment = 0
                            sw.Close()
                            System.IO.File.Move(TEMP_FOLDER & file, UPLOAD_FOLDER & "pyramid\" & file)
                        End If
                        ' Files are written in TEMP_FOLDER and moved into the upload folder only
                        ' once closed, so the upload step never sees a half-written file.
                        ' UtcNow.Ticks keeps two files started in the same run distinct even
                        ' though they share the date part.
                        file = "impinvoicepyr_" & Date.Now.Date & "_" & DateTime.UtcNow.Ticks & ".txt"
                        sw = New System.IO.StreamWriter(TEMP_FOLDER & file, False, Encoding.Default)
                    End If
                    ' Counts invoices in the current file. The header record starts "01" and holds
                    ' the supplier number padded to 10, the invoice number to 16, invoice and due
                    ' dates at 6, and total and VAT through padcurrency at 12, all passed to pad
                    ' with 125. A date stored as YYYY-MM-DD loses its dashes and first two
                    ' characters, giving YYMMDD.
                    increment += 1
                    'hrad
                    sw.WriteLine(pad(pad("01", 10) & pad(rs2("str_supplier_number"), 10) & pad(rs2("str_invoice_number"), 16) & pad(Mid(Replace(rs2("str_invoice_date"), "-", ""), 3), 6) & pad(Mid(Replace(rs2("str_due_date"), "-", ""), 3), 6) & padcurrency(rs2("dec_total"), 12) & padcurrency(rs2("dec_vat_amount"), 12), 125))
                    ' Four tagged records follow each header, carrying the currency code and the
                    ' total twice. Each is also passed to pad with width 125.
                    sw.WriteLine(pad("#11391;AU", 125))
                    sw.WriteLine(pad("#11383;" & rs2("str_currency_code"), 125))
                    sw.WriteLine(pad("#11387;" & padcurrency(rs2("dec_total"), 12), 125))
                    sw.WriteLine(pad("#11351;" & padcurrency(rs2("dec_total"), 12), 125))
                    ' Invoice lines are read on conn3 while rs2 is still open on conn2, because a
                    ' SqlConnection without multiple active result sets allows only one open
                    ' reader.
                    Dim rs3 = New SqlCommand("select * from supplierinvoice_line where int_supplierinvoice = " & rs2("id") & " " &
                                             "order by id", conn3).ExecuteReader
                    Do While rs3.Read
                        ' Each invoice line becomes a record starting "21". The prefix and account
                        ' number together are padded to 8, the amount to 12 through padcurrency,
                        ' the project to 8 and the profit centre to 4. Null columns become an
                        ' empty string, or "0" for the amount, before padding.
                        sw.WriteLine(pad(pad("21" & IIf(IsDBNull(rs3("str_account_number")), "", rs3("str_account_number")), 8) & padcurrency(IIf(IsDBNull(rs3("dec_amount")), "0", rs3("dec_amount")), 12) & pad(IIf(IsDBNull(rs3("str_project")), "", rs3("str_project")), 8) & pad(IIf(IsDBNull(rs3("str_profit_centre")), "", rs3("str_profit_centre")), 4), 125))
                    Loop
                    rs3.Close()

                    ' The last row read supplies the value stored in time_sync after the upload.
                    timesync = rs2("time_sync")

                    ' Each invoice is flagged as exported on conn4 right after its records are
                    ' written, before any upload, so later runs will not select it again.
                    query = New SqlCommand("update supplierinvoice set int_exported = 1 where id = " & rs2("id"), conn4)
                    query.ExecuteNonQuery()
                Loop
                rs2.Close()

                ' A positive count means the last file is still open, so it is closed and moved
                ' here. When no rows were read, no file exists.
                If increment > 0 Then
                    sw.Close()
                    System.IO.File.Move(TEMP_FOLDER & file, UPLOAD_FOLDER & "pyramid\" & file)
                End If

                ' Uploads every file waiting in the upload folder, including ones left by earlier
                ' calls.
                PyramidFTPUpload(__global__externalSyncConfig.Id, sync_pyramid_ftp_hostname, sync_pyramid_ftp_username, sync_pyramid_ftp_password, sync_pyramid_ftp_folder_in)
                ' time_sync is written only when at least one invoice was exported in this call.
                If timesync <> "" Then
                    query = New SqlCommand("update external_sync_config set time_sync = @time_sync where id = " & __global__externalSyncConfig.Id, conn3)
                    query.Parameters.AddWithValue("@time_sync", timesync)
                    query.ExecuteNonQuery()
                End If
            Case ZalsaLio.Core.Types.Enums.ExternalSyncType.ImportPyramidSupplier
                ' Each import branch downloads the whole work/ folder but handles only files with
                ' its own name prefix. Files with other prefixes stay in the download folder for
                ' the branch that reads them. The block runs only when PyramidFTPDownload returns
                ' True.
                If PyramidFTPDownload(__global__externalSyncConfig.Id, "ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_out & "/", New NetworkCredential(sync_pyramid_ftp_username, sync_pyramid_ftp_password), sync_pyramid_ftp_hostname, sync_pyramid_ftp_folder_out) = True Then
                    Dim timesync2 = ""
                    Dim filesImporttyp = System.IO.Directory.GetFiles(DOWNLOAD_FOLDER & "pyramid\")
                    For Each FilImporttyp As String In filesImporttyp
                        Dim namn = IO.Path.GetFileName(FilImporttyp)
                        ' Each line is split on "|". Field 0 is the supplier number, field 1 the
                        ' name, fields 3 and 5 the telephones, fields 6 and 7 the pgiro and bgiro.
                        ' A line with fewer than eight fields throws on the index. The Finally
                        ' blocks close both readers, the exception leaves this method, and the
                        ' file stays unmoved.
                        If namn.StartsWith("impsupplier_") Then
                            Dim rs1 = New System.IO.StreamReader(FilImporttyp, Encoding.Default)
                            Try
                            Do Until rs1.EndOfStream
                                Dim arr = rs1.ReadLine.Split("|")

                                ' Looks up the supplier by company and number. A match is updated;
                                ' otherwise a row is inserted with an empty
                                ' str_our_customer_number.
                                Dim selectCommand = New SqlCommand("select id from imported_supplier where int_company = " & __global__externalSyncConfig.Company & " and str_number = @number", conn3)
                                selectCommand.Parameters.AddWithValue("@number", Left(arr(0), 16))
                                Dim rs2 = selectCommand.ExecuteReader
                                Try
                                If rs2.Read Then
                                    query = New SqlCommand("update imported_supplier set str_name = @name, str_organisation_number = @organisation_number, str_telephone = @telephone, str_telephone2 = @telephone2, str_bgiro = @bgiro, str_pgiro = @pgiro, time_modified = getdate() where int_company = " & __global__externalSyncConfig.Company & " and id = " & rs2("id"), conn4)
                                Else
                                    query = New SqlCommand("insert into imported_supplier (int_company, str_number, str_name, str_organisation_number, str_telephone, str_telephone2, str_bgiro, str_pgiro, str_our_customer_number, time_created, time_modified ) values (" &
                                                           __global__externalSyncConfig.Company & ", " &
                                                           "@number, " &
                                                           "@name, " &
                                                           "@organisation_number, " &
                                                           "@telephone, " &
                                                           "@telephone2, " &
                                                           "@bgiro, " &
                                                           "@pgiro, " &
                                                           "'', " &
                                                           "getdate(), " &
                                                           "getdate()" & ")", conn4)
                                End If
                                ' One parameter set serves both the update and the insert. Each
                                ' value is cut with Left to the width shown, and
                                ' @organisation_number is also taken from field 0.
                                query.Parameters.AddWithValue("@number", Left(arr(0), 16))
                                query.Parameters.AddWithValue("@name", Left(arr(1), 50))
                                query.Parameters.AddWithValue("@organisation_number", Left(arr(0), 14))
                                query.Parameters.AddWithValue("@telephone", Left(arr(3), 20))
                                query.Parameters.AddWithValue("@telephone2", Left(arr(5), 20))
                                query.Parameters.AddWithValue("@bgiro", Left(arr(7), 34))
                                query.Parameters.AddWithValue("@pgiro", Left(arr(6), 13))

                                query.ExecuteNonQuery()
                                Finally
                                rs2.Close()
                                End Try
                            Loop
                            Finally
                            rs1.Close()
                            End Try
                            ' An archived file replaces any same-named copy in processed\.
                            ' timesync2 is set only after a file has been read to the end without
                            ' an exception.
                            If System.IO.File.Exists(DOWNLOAD_FOLDER & "pyramid\processed\" & namn) Then
                                System.IO.File.Delete(DOWNLOAD_FOLDER & "pyramid\processed\" & namn)
                            End If
                            System.IO.File.Move(FilImporttyp, DOWNLOAD_FOLDER & "pyramid\processed\" & namn)

                            timesync2 = Now
                        End If
                    Next
                    ' time_sync changes only if at least one matching file was imported in this
                    ' call.
                    If timesync2 <> "" Then
                        query = New SqlCommand("update external_sync_config set time_sync = @time_sync where id = " & __global__externalSyncConfig.Id, conn3)
                        query.Parameters.AddWithValue("@time_sync", timesync2)
                        query.ExecuteNonQuery()
                    End If
                End If
            Case ZalsaLio.Core.Types.Enums.ExternalSyncType.ImportPyramidAccount
                If PyramidFTPDownload(__global__externalSyncConfig.Id, "ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_out & "/", New NetworkCredential(sync_pyramid_ftp_username, sync_pyramid_ftp_password), sync_pyramid_ftp_hostname, sync_pyramid_ftp_folder_out) = True Then
                    Dim timesync2 = ""
                    Dim filesImporttyp = System.IO.Directory.GetFiles(DOWNLOAD_FOLDER & "pyramid\")
                    For Each FilImporttyp As String In filesImporttyp
                        Dim namn = IO.Path.GetFileName(FilImporttyp)
                        ' Account lines carry the number in field 0 (up to 6 characters), the text
                        ' in field 1 (up to 59) and a flag in field 2. With flag "1", the account
                        ' is updated or inserted with projects and profit centres both allowed.
                        ' Any other flag deletes the existing row unless int_nodelete is set, and
                        ' does nothing when no row exists.
                        If namn.StartsWith("impaccountrekyl_") Then
                            Dim rs1 = New System.IO.StreamReader(FilImporttyp, Encoding.Default)
                            Try
                            Do Until rs1.EndOfStream
                                Dim arr = rs1.ReadLine.Split("|")

                                Dim selectCommand = New SqlCommand("select id from imported_account where int_company = " & __global__externalSyncConfig.Company & " and str_number = @number", conn3)
                                selectCommand.Parameters.AddWithValue("@number", Left(arr(0), 6))
                                Dim rs2 = selectCommand.ExecuteReader
                                Try
                                If rs2.Read Then
                                    If arr(2) = "1" Then
                                        query = New SqlCommand("update imported_account set str_text = @text, int_projectallowed = 1, int_profitcentreallowed = 1, time_modified = getdate() where int_company = " & __global__externalSyncConfig.Company & " and id = " & rs2("id"), conn4)
                                        query.Parameters.AddWithValue("@text", Left(arr(1), 59))
                                    Else
                                        ' The isnull test treats a null int_nodelete as 0, so only
                                        ' rows with a nonzero int_nodelete survive the delete.
                                        query = New SqlCommand("delete from imported_account where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company & " and id = " & rs2("id"), conn4)
                                    End If
                                    query.ExecuteNonQuery()
                                ElseIf arr(2) = "1" Then
                                    query = New SqlCommand("insert into imported_account (int_company, str_number, str_text, int_projectallowed, int_profitcentreallowed, time_created, time_modified ) values (" &
                                                           __global__externalSyncConfig.Company & ", " &
                                                           "@number, " &
                                                           "@text, " &
                                                           "1, " &
                                                           "1, " &
                                                           "getdate(), " &
                                                           "getdate()" & ")", conn4)
                                    query.Parameters.AddWithValue("@number", Left(arr(0), 6))
                                    query.Parameters.AddWithValue("@text", Left(arr(1), 59))
                                    query.ExecuteNonQuery()
                                End If
                                Finally
                                rs2.Close()
                                End Try
                            Loop
                            Finally
                            rs1.Close()
                            End Try
                            If System.IO.File.Exists(DOWNLOAD_FOLDER & "pyramid\processed\" & namn) Then
                                System.IO.File.Delete(DOWNLOAD_FOLDER & "pyramid\processed\" & namn)
                            End If
                            System.IO.File.Move(FilImporttyp, DOWNLOAD_FOLDER & "pyramid\processed\" & namn)

                            timesync2 = Now
                        End If
                    Next

                    If timesync2 <> "" Then
                        query = New SqlCommand("update external_sync_config set time_sync = @time_sync where id = " & __global__externalSyncConfig.Id, conn3)
                        query.Parameters.AddWithValue("@time_sync", timesync2)
                        query.ExecuteNonQuery()
                    End If
                End If
            Case ZalsaLio.Core.Types.Enums.ExternalSyncType.ImportPyramidProfitcentre
                If PyramidFTPDownload(__global__externalSyncConfig.Id, "ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_out & "/", New NetworkCredential(sync_pyramid_ftp_username, sync_pyramid_ftp_password), sync_pyramid_ftp_hostname, sync_pyramid_ftp_folder_out) = True Then
                    Dim timesync2 = ""
                    Dim filesImporttyp = System.IO.Directory.GetFiles(DOWNLOAD_FOLDER & "pyramid\")
                    For Each FilImporttyp As String In filesImporttyp
                        Dim namn = IO.Path.GetFileName(FilImporttyp)
                        ' Profit-centre lines with fewer than three fields are skipped. Other
                        ' lines follow the account rule: flag "1" updates or inserts the code (6)
                        ' and name (255), and any other flag deletes a matching row that lacks
                        ' int_nodelete.
                        If namn.StartsWith("impdepartmentrekyl_") Then
                            Dim rs1 = New System.IO.StreamReader(FilImporttyp, Encoding.Default)
                            Do Until rs1.EndOfStream
                                Dim arr = rs1.ReadLine.Split("|")
                                If arr.Length >= 3 Then
                                    Dim selectCommand = New SqlCommand("select id from imported_profitcentre where int_company = " & __global__externalSyncConfig.Company & " and str_code = @code", conn3)
                                    selectCommand.Parameters.AddWithValue("@code", Left(arr(0), 6))
                                    Dim rs2 = selectCommand.ExecuteReader
                                    If rs2.Read Then
                                        If arr(2) = "1" Then
                                            query = New SqlCommand("update imported_profitcentre set str_name = @name, time_modified = getdate() where int_company = " & __global__externalSyncConfig.Company & " and id = " & rs2("id"), conn4)
                                            query.Parameters.AddWithValue("@name", Left(arr(1), 255))
                                        Else
                                            query = New SqlCommand("delete from imported_profitcentre where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company & " and id = " & rs2("id"), conn4)
                                        End If
                                        query.ExecuteNonQuery()
                                    ElseIf arr(2) = "1" Then
                                        query = New SqlCommand("insert into imported_profitcentre (int_company, str_code, str_name, time_created, time_modified ) values (" &
                                                               __global__externalSyncConfig.Company & ", " &
                                                               "@code, " &
                                                               "@name, " &
                                                               "getdate(), " &
                                                               "getdate()" & ")", conn4)
                                        query.Parameters.AddWithValue("@code", Left(arr(0), 6))
                                        query.Parameters.AddWithValue("@name", Left(arr(1), 255))
                                        query.ExecuteNonQuery()
                                    End If
                                    rs2.Close()
                                End If
                            Loop
                            rs1.Close()
                            If System.IO.File.Exists(DOWNLOAD_FOLDER & "pyramid\processed\" & namn) Then
                                System.IO.File.Delete(DOWNLOAD_FOLDER & "pyramid\processed\" & namn)
                            End If
                            System.IO.File.Move(FilImporttyp, DOWNLOAD_FOLDER & "pyramid\processed\" & namn)

                            timesync2 = Now
                        End If
                    Next
                    If timesync2 <> "" Then
                        query = New SqlCommand("update external_sync_config set time_sync = @time_sync where id = " & __global__externalSyncConfig.Id, conn3)
                        query.Parameters.AddWithValue("@time_sync", timesync2)
                        query.ExecuteNonQuery()
                    End If
                End If
            Case ZalsaLio.Core.Types.Enums.ExternalSyncType.ImportPyramidProject
                If PyramidFTPDownload(__global__externalSyncConfig.Id, "ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_out & "/", New NetworkCredential(sync_pyramid_ftp_username, sync_pyramid_ftp_password), sync_pyramid_ftp_hostname, sync_pyramid_ftp_folder_out) = True Then
                    Dim timesync2 = ""
                    Dim filesImporttyp = System.IO.Directory.GetFiles(DOWNLOAD_FOLDER & "pyramid\")
                    For Each FilImporttyp As String In filesImporttyp
                        Dim namn = IO.Path.GetFileName(FilImporttyp)
                        ' Project lines carry the project code in field 0 (up to 10), the name in
                        ' field 1 (up to 50) and the flag in field 2. They follow the same update,
                        ' insert and delete rule as accounts.
                        If namn.StartsWith("impobjectrekyl_") Then
                            Dim rs1 = New System.IO.StreamReader(FilImporttyp, Encoding.Default)
                            Try
                            Do Until rs1.EndOfStream
                                Dim arr = rs1.ReadLine.Split("|")

                                Dim selectCommand = New SqlCommand("select id from imported_project where int_company = " & __global__externalSyncConfig.Company & " and str_code_of_project = @code", conn3)
                                selectCommand.Parameters.AddWithValue("@code", Left(arr(0), 10))
                                Dim rs2 = selectCommand.ExecuteReader
                                Try
                                If rs2.Read Then
                                    If arr(2) = "1" Then
                                        query = New SqlCommand("update imported_project set str_name = @name, time_modified = getdate() where int_company = " & __global__externalSyncConfig.Company & " and id = " & rs2("id"), conn4)
                                        query.Parameters.AddWithValue("@name", Left(arr(1), 50))
                                    Else
                                        query = New SqlCommand("delete from imported_project where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company & " and id = " & rs2("id"), conn4)
                                    End If
                                    query.ExecuteNonQuery()
                                ElseIf arr(2) = "1" Then
                                    query = New SqlCommand("insert into imported_project (int_company, str_code_of_project, str_name, time_created, time_modified ) values (" &
                                                           __global__externalSyncConfig.Company & ", " &
                                                           "@code, " &
                                                           "@name, " &
                                                           "getdate(), " &
                                                           "getdate()" & ")", conn4)
                                    query.Parameters.AddWithValue("@code", Left(arr(0), 10))
                                    query.Parameters.AddWithValue("@name", Left(arr(1), 50))
                                    query.ExecuteNonQuery()
                                End If
                                Finally
                                rs2.Close()
                                End Try
                            Loop
                            Finally
                            rs1.Close()
                            End Try
                            If System.IO.File.Exists(DOWNLOAD_FOLDER & "pyramid\processed\" & namn) Then
                                System.IO.File.Delete(DOWNLOAD_FOLDER & "pyramid\processed\" & namn)
                            End If
                            System.IO.File.Move(FilImporttyp, DOWNLOAD_FOLDER & "pyramid\processed\" & namn)

                            timesync2 = Now
                        End If
                    Next
                    If timesync2 <> "" Then
                        query = New SqlCommand("update external_sync_config set time_sync = @time_sync where id = " & __global__externalSyncConfig.Id, conn3)
                        query.Parameters.AddWithValue("@time_sync", timesync2)
                        query.ExecuteNonQuery()
                    End If
                End If
            Case ZalsaLio.Core.Types.Enums.ExternalSyncType.ImportPyramidSupplierinvoice
                If PyramidFTPDownload(__global__externalSyncConfig.Id, "ftp://" & sync_pyramid_ftp_hostname & "/" & sync_pyramid_ftp_folder_out & "/", New NetworkCredential(sync_pyramid_ftp_username, sync_pyramid_ftp_password), sync_pyramid_ftp_hostname, sync_pyramid_ftp_folder_out) = True Then
                    Dim timesync2 = ""
                    Dim filesImporttyp = System.IO.Directory.GetFiles(DOWNLOAD_FOLDER & "pyramid\")
                    For Each FilImporttyp As String In filesImporttyp
                        Dim namn = IO.Path.GetFileName(FilImporttyp)
                        ' Final-booking lines carry the supplier number, invoice number and
                        ' document number in fields 0 to 2. The document number goes through
                        ' toSQLint into the statement text. The isnull(int_documentno, 0) = 0
                        ' filter leaves rows that already hold a nonzero number untouched, so
                        ' re-reading a file changes nothing for them.
                        If namn.StartsWith("impfinalbookingrekyl_") Then
                            Dim rs1 = New System.IO.StreamReader(FilImporttyp, Encoding.Default)
                            Try
                            Do Until rs1.EndOfStream
                                Dim arr = rs1.ReadLine.Split("|")

                                query = New SqlCommand("update supplierinvoice set int_documentno = " & toSQLint(arr(2)) & " " &
                                                        "where int_company = " & __global__externalSyncConfig.Company & " " &
                                                        "and isnull(int_documentno, 0) = 0 " &
                                                        "and str_supplier_number = @supplier_number " &
                                                        "and str_invoice_number = @invoice_number", conn4)
                                query.Parameters.AddWithValue("@supplier_number", Left(arr(0), 16))
                                query.Parameters.AddWithValue("@invoice_number", Left(arr(1), 16))
                                query.ExecuteNonQuery()

                            Loop
                            Finally
                            rs1.Close()
                            End Try
                            If System.IO.File.Exists(DOWNLOAD_FOLDER & "pyramid\processed\" & namn) Then
                                System.IO.File.Delete(DOWNLOAD_FOLDER & "pyramid\processed\" & namn)
                            End If
                            System.IO.File.Move(FilImporttyp, DOWNLOAD_FOLDER & "pyramid\processed\" & namn)

                            timesync2 = Now
                        End If
                    Next
                    If timesync2 <> "" Then
                        query = New SqlCommand("update external_sync_config set time_sync = @time_sync where id = " & __global__externalSyncConfig.Id, conn3)
                        query.Parameters.AddWithValue("@time_sync", timesync2)
                        query.ExecuteNonQuery()
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' True when the name contains none of the characters the platform forbids in file names, which
    ''' include the path separator, and is not "." or ".." after trimming. "a/b.txt" and " .. "
    ''' return False; "impsupplier_1.txt" returns True.
    ''' </summary>
    Private Function IsPlainFileName(name As String) As Boolean
        Return name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0 AndAlso
            name.Trim() <> "." AndAlso name.Trim() <> ".."
    End Function

End Module
