Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net
Imports Serilog
Imports WorkorderStatus = ZalsaLio.Core.Types.Enums.WorkorderStatus
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType


''' <summary>
''' Runs one configured external sync job, chosen by externalSyncConfig.ResourceType: a general
''' text-file import, a workorder export or a project export. The import takes files from a folder,
''' or from one file downloaded over HTTP. It matches each line against a placeholder template and
''' turns the line into an update, or an update followed by an insert, on the table named in
''' Parameter1. Each file then moves to a processed or error subfolder, and copies older than 14
''' days are purged. The exports read up to 1000 rows with ids above the stored sync key, append one
''' templated text per row to a file, and record each exported id so the next call resumes there.
''' Failures are logged and written to the config row's str_syncerror column.
''' </summary>
Module MelroroImportExportGeneral

    ''' <summary>
    ''' Deletes files in the directory that match the pattern and were created longer ago than
    ''' keepTime.
    ''' </summary>
    Public Sub PurgeOldFiles(ByVal directory As DirectoryInfo, ByVal filePattern As String, ByVal keepTime As TimeSpan)
        ' A missing directory is not an error here, because the processed or error folder may
        ' never have been created.
        If Not directory.Exists Then Return

        ' GetFiles uses the same wildcard mask that selected the import files, so other files in
        ' the folder are left alone.
        For Each f As FileInfo In directory.GetFiles(filePattern)
            ' The comparison uses fractional days and is strictly greater. With a 14-day keep
            ' time, a file created 14.5 days ago is deleted and one created exactly 14 days ago is
            ' kept. Creation time and Now are both local time.
            If Now.Subtract(f.CreationTime).TotalDays > keepTime.TotalDays Then
                f.Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Dispatches on ResourceType. Only the three branches below do anything; any other type
    ''' returns without touching the database.
    ''' </summary>
    Public Sub syncHandlerImportExportGeneral()
        ' Import branch. Parameter1 is used as the target table name, not a directory, even though
        ' the variable is called folder.
        If externalSyncConfig.ResourceType = ExternalSyncType.ImportGeneralFile Then
            ' Import general file

            Dim folder As String = externalSyncConfig.Parameter1
            ' Comma-separated column names, compared exactly with no trimming. They build the
            ' WHERE filter and are left out of the SET list of the update.
            Dim keyFields As String = externalSyncConfig.Parameter2
            Dim filespec As String = externalSyncConfig.Parameter3
            ' Wildcard mask for GetFiles and PurgeOldFiles. The HTTP path replaces it with
            ' "*_import.txt".
            Dim fileextFilemask As String = externalSyncConfig.Parameter4
            ' When this equals "1", the first line of each file is treated as a header and
            ' skipped.
            Dim filetype As String = externalSyncConfig.Parameter5
            ' Lines of the form column=value separated by CR LF. Every imported row starts with
            ' these constant values.
            Dim fieldmapping As String = externalSyncConfig.Parameter7
            ' Line template. Each %%...%% placeholder names one or more target columns and becomes
            ' a capture group in the line regex.
            Dim syntax As String = externalSyncConfig.Parameter8
            ' When this equals "1", rows whose update touches nothing are not inserted, so only
            ' existing rows are updated.
            Dim ignoreDuplicate As String = externalSyncConfig.Parameter9

            ' Any failure outside the per-file handler, such as a missing folder or a failed
            ' download, skips the rest of the run and lands in str_syncerror. time_sync is then
            ' left unchanged.
            Try
                ' A URL is downloaded to a temporary folder, and from there the same folder-based
                ' processing handles it.
                If filespec.StartsWith("HTTP", StringComparison.OrdinalIgnoreCase) OrElse filespec.StartsWith("HTTPS", StringComparison.Ordinal) Then
                    ' HTTP download
                    Dim filespec_url As String = filespec
                    Dim httpclient As New WebClient()

                    ' Path.Combine with a trailing backslash leaves filespec ending in "\". The
                    ' later string concatenations such as filespec & "processed" rely on that
                    ' ending.
                    filespec = Path.Combine(TEMP_FOLDER, "httpimport\")
                    IO.Directory.CreateDirectory(filespec)

                    Dim fileextHttp As String = "_import.txt"
                    ' Forcing the mask to the download suffix makes the loop below, and the purge,
                    ' handle only downloaded files in the temp folder.
                    fileextFilemask = "*" & fileextHttp

                    ' The timestamp goes down to ten-thousandths of a second, so repeated
                    ' downloads get distinct names instead of overwriting each other.
                    Dim downloadName As String = Now.ToString("yyyy'-'MM'-'dd'T'HH'\''mm'\''ss'\''ffff") & fileextHttp
                    Dim filepath As String = Path.Combine(filespec, downloadName)

                    ' DownloadFile throws on an HTTP or network error, which goes to the outer
                    ' handler before any file is processed.
                    httpclient.DownloadFile(filespec_url, filepath)
                Else
                    ' Local paths are normalised to backslashes and given a trailing "\", because
                    ' the processed and error paths below are built by plain concatenation.
                    filespec = Replace(filespec, "/", "\")
                    If Right(filespec, 1) <> "\" Then
                        filespec = filespec & "\"
                    End If
                End If

                ' Checked after the HTTP branch too, but that branch has just created its folder,
                ' so in practice this only fails for a configured local folder.
                If Not Directory.Exists(filespec) Then
                    Throw New Exception(String.Format("{0} does not exists", filespec))
                End If

                ' The processed subfolder has to exist before File.Move runs at the end of each
                ' file.
                If Not Directory.Exists(filespec & "processed") Then
                    Directory.CreateDirectory(filespec & "processed")
                End If

                Dim fields As New List(Of String)
                ' Collects the placeholder names in template order. The pattern only allows
                ' lower-case letters, digits, _, #, $ and commas, so a placeholder with upper-case
                ' letters or spaces is not recognised and stays literal text. For example,
                ' "%%str_name%%;%%int_no#%%" gives str_name and int_no#.
                fields = Regex.Matches(syntax, "%%([a-z0-9_#$,]*)%%").OfType(Of Match).Select(Function(m) m.Groups(0).Value).ToList
                fields = fields.Select(Function(item) _
                                               item.Replace("%%", "").Replace(" ", "")).ToList

                ' Every placeholder becomes a greedy (.*) group and the rest of the template is
                ' kept as regex syntax. The example above becomes "(.*);(.*)", so group i lines up
                ' with fields(i - 1).
                Dim regexp As String = Regex.Replace(syntax, "%%([a-z0-9_#$,]*)%%", "(.*)")

                Dim filetime As String = ""
                ' Files are handled one at a time. An error inside one file is caught below, so
                ' the remaining files are still processed.
                For Each filename As String In Directory.GetFiles(filespec, fileextFilemask)
                    Try
                        ' viewname is the bare file name. fileext starts at the last dot, so
                        ' "orders.csv" gives ".csv". A name with no dot makes Mid receive start 0
                        ' and throw, which sends the file to the error folder.
                        Dim viewname As String = Mid(filename, InStrRev(filename, "\") + 1)
                        Dim fileext As String = Mid(viewname, InStrRev(viewname, "."))


                        ' Files are read with the system default ANSI encoding, not detected from
                        ' the file.
                        Using reader = New StreamReader(filename, Encoding.Default)
                            Dim first As Boolean = True
                            Do Until reader.EndOfStream
                                Dim line As String = reader.ReadLine()

                                ' Not is applied to first before Or. A line is processed unless it
                                ' is the first line of a type "1" file.
                                If Not first Or filetype <> "1" Then
                                    ' csv header
                                    Dim row As New Dictionary(Of String, String)

                                    ' parse fieldmapning
                                    For Each field In Split(fieldmapping, vbCrLf)
                                        ' Splits on the first "=" only, so a value may itself
                                        ' contain "=". Lines without "=" are ignored.
                                        Dim setup() As String = Split(field, "=", 2)
                                        If UBound(setup) = 1 Then
                                            row(setup(0)) = setup(1)
                                        End If
                                    Next

                                    ' The regex is not anchored, so it may match only part of a
                                    ' line. A line that does not match is logged and skipped, and
                                    ' the rest of the file carries on.
                                    Dim lineMatch As Match = Regex.Match(line, regexp)
                                    If Not lineMatch.Success Then
                                        Log.Information("externalSyncImportGeneralFile: Line not matching in " & filename & ": " & line)
                                        Continue Do
                                    End If

                                    ' Group 0 is the whole match, so captures start at 1. An empty
                                    ' placeholder name such as %%%% captures text but writes no
                                    ' column.
                                    For i = 1 To lineMatch.Groups.Count - 1
                                        If Trim(fields(i - 1)) <> "" Then
                                            ' A placeholder such as "str_a,str_b" writes the same
                                            ' captured value into both columns.
                                            Dim colnames() As String = Split(fields(i - 1), ",")

                                            For Each colname In colnames
                                                ' The $ and # markers control value cleaning and are
                                                ' stripped to get the real column name.
                                                Dim colnameNoSigns = Replace(Replace(colname, "$", ""), "#", "")
                                                Dim valuenameNoSigns = lineMatch.Groups(i).Value
                                                ' $ removes every digit from the value. For example,
                                                ' "AB12" becomes "AB".
                                                If InStr(colname, "$") > 0 Then ' text
                                                    valuenameNoSigns = Regex.Replace(valuenameNoSigns, "\d", "")
                                                End If
                                                ' # removes every non-digit character. For example,
                                                ' "A-12 " becomes "12". A column with both markers
                                                ' ends up empty.
                                                If InStr(colname, "#") > 0 Then ' numbers
                                                    valuenameNoSigns = Regex.Replace(valuenameNoSigns, "\D", "")
                                                End If
                                                ' A column already set by the field mapping, or by
                                                ' an earlier placeholder, gets the new value
                                                ' appended after a space. A mapping str_note=Imp
                                                ' plus a captured "x" gives "Imp x".
                                                If row.Keys.Contains(colnameNoSigns) Then
                                                    row(colnameNoSigns) += " " & Trim(valuenameNoSigns)
                                                Else
                                                    row(colnameNoSigns) = Trim(valuenameNoSigns)
                                                End If
                                            Next
                                        End If
                                    Next

                                    ' sqlkeys collects the SET assignments for non-key columns,
                                    ' sqlfields and sqlvalues the insert column list and values.
                                    ' All three follow the dictionary's order.
                                    Dim sqlkeys As String = ""
                                    Dim sqlfields As String = ""
                                    Dim sqlvalues As String = ""

                                    For Each field In row
                                        If field.Key <> "" Then
                                            Dim foundKey As Boolean = False
                                            ' A column counts as a key only when it equals one of
                                            ' the configured names exactly. Key columns are
                                            ' matched in the WHERE clause and are not updated.
                                            For Each key In keyFields.Split(CChar(","))
                                                If field.Key = key Then
                                                    foundKey = True
                                                    Exit For
                                                End If
                                            Next

                                            ' Every non-empty column, key or not, takes part in
                                            ' the insert.
                                            sqlfields = sqlfields & IIf(sqlfields = "", "", ", ") & field.Key

                                            ' The SQL type is taken from the first three
                                            ' characters of the column name. "int" columns go
                                            ' through toSQLint, "dec" columns through toSQLdec,
                                            ' and anything else becomes a quoted toSQLstr value.
                                            Select Case Left(field.Key, 3)
                                                Case "int"
                                                    If Not foundKey Then
                                                        sqlkeys = sqlkeys & IIf(sqlkeys = "", "", ", ") & field.Key & " = " & toSQLint(field.Value)
                                                    End If
                                                    sqlvalues = sqlvalues & IIf(sqlvalues = "", "", ", ") & toSQLint(field.Value)
                                                Case "dec"
                                                    If Not foundKey Then
                                                        sqlkeys = sqlkeys & IIf(sqlkeys = "", "", ", ") & field.Key & " = " & toSQLdec(field.Value)
                                                    End If
                                                    sqlvalues = sqlvalues & IIf(sqlvalues = "", "", ", ") & toSQLdec(field.Value)
                                                Case Else
                                                    If Not foundKey Then
                                                        sqlkeys = sqlkeys & IIf(sqlkeys = "", "", ", ") & field.Key & " = '" & toSQLstr(field.Value) & "'"
                                                    End If
                                                    sqlvalues = sqlvalues & IIf(sqlvalues = "", "", ", ") & "'" & toSQLstr(field.Value) & "'"
                                            End Select
                                        End If
                                    Next

                                    ' The filter is built only from key columns present in this
                                    ' row, using the same int/dec/string prefix rule and joined
                                    ' with "and".
                                    Dim sqlfilter As String = ""
                                    For Each key In keyFields.Split(CChar(","))
                                        If row.ContainsKey(key) Then
                                            Select Case Left(key, 3)
                                                Case "int"
                                                    sqlfilter = sqlfilter & IIf(sqlfilter = "", "", " and ") & key & " = " & toSQLint(row(key))
                                                Case "dec"
                                                    sqlfilter = sqlfilter & IIf(sqlfilter = "", "", " and ") & key & " = " & toSQLdec(row(key))
                                                Case Else
                                                    sqlfilter = sqlfilter & IIf(sqlfilter = "", "", " and ") & key & " = '" & toSQLstr(row(key)) & "'"
                                            End Select
                                        End If
                                    Next

                                    ' With no key column in the row, the exception ends this file.
                                    ' The file goes to the error folder, but rows already written
                                    ' from earlier lines stay in the database.
                                    If sqlfilter = "" Then
                                        Throw New Exception("Giltiga nyckelfält saknas")
                                    End If

                                    ' The update always runs first. The insert runs only when the
                                    ' update touched zero rows and ignoreDuplicate is not "1", so
                                    ' an existing key is updated in place.
                                    If New SqlCommand("update " & folder & " set " & sqlkeys & " where " & sqlfilter, conn3).ExecuteNonQuery = 0 And ignoreDuplicate <> "1" Then
                                        Call New SqlCommand("insert into " & folder & " (" & sqlfields & ") values (" & sqlvalues & ")", conn3).ExecuteNonQuery()
                                    End If
                                End If

                                first = False
                            Loop
                        End Using

                        ' move processed file
                        If File.Exists(filespec & "processed\" & viewname) Then
                            ' If a file of the same name was already processed, the new copy gets
                            ' "-yyyyMMdd-HHmmss" inserted before its extension. For example,
                            ' "orders.csv" becomes "orders-<stamp>.csv". The move happens only
                            ' after the whole file has been read and the reader closed.
                            File.Move(filename, filespec & "processed\" & Left(viewname, Len(viewname) - Len(fileext)) & "-" & Now.ToString("yyyyMMdd-HHmmss") & fileext)
                        Else
                            File.Move(filename, filespec & "processed\" & viewname)
                        End If
                    Catch ex As Exception
                        ' The error move has its own Try, so a failure there is only logged. The
                        ' file then stays in place and is picked up again on the next run.
                        Try
                            ' CreateDirectory returns the existing folder when it is already
                            ' there, so this runs safely for every failed file.
                            Dim errorDir = Directory.CreateDirectory(Path.Combine(filespec, "error"))
                            Log.Error(ex, $"Failed to process file. Moving {filename} to {errorDir.FullName}")

                            Dim destFilePath = Path.Combine(errorDir.FullName, Path.GetFileName(filename))
                            ' The same collision rule as the processed folder: a timestamp goes
                            ' between the name and the extension.
                            If File.Exists(destFilePath) Then
                                ' Handle filename collisions by appending a time stamp
                                Dim timeStamp = Now.ToString("yyyyMMdd-HHmmss")
                                destFilePath = Path.Combine(errorDir.FullName,
                                                            $"{Path.GetFileNameWithoutExtension(filename)}-{timeStamp}{Path.GetExtension(filename)}")
                            End If
                            File.Move(filename, destFilePath)
                        Catch ex2 As Exception
                            Log.Error(ex2, $"Failed to move '{filename}' to error directory.")
                        End Try
                    End Try
                Next

                ' The purge uses the import mask, so only files that match it are removed, from
                ' both subfolders.
                PurgeOldFiles(New DirectoryInfo(Path.Combine(filespec, "processed")), fileextFilemask, TimeSpan.FromDays(14))
                PurgeOldFiles(New DirectoryInfo(Path.Combine(filespec, "error")), fileextFilemask, TimeSpan.FromDays(14))

                ' time_sync is written only after every file has been attempted, including files
                ' that went to the error folder.
                filetime = Now

                query = New SqlCommand("update external_sync_config set time_sync = '" & filetime & "' where id = " & externalSyncConfig.Id, conn3)
                query.ExecuteNonQuery()


            Catch ex As Exception
                ' The error report has its own Try, so a broken connection while writing
                ' str_syncerror is only logged and never escapes the sync handler.
                Try
                    Log.Error(ex, "externalSyncImportGeneralFile: " + ex.Message + vbCrLf + ex.InnerException?.Message + vbCrLf + ex.StackTrace)
                    ' The stored text is the message, the inner message and the stack trace,
                    ' separated by CR LF.
                    query = New SqlCommand("update external_sync_config set str_syncerror = '" & toSQLstr(ex.Message & vbCrLf & ex.InnerException?.Message & vbCrLf & ex.StackTrace) & "' where id = " & externalSyncConfig.Id, conn3)
                    query.ExecuteNonQuery()
                Catch ex2 As Exception
                    Log.Error(ex2, "externalSyncImportGeneralFile: An error occurred during execution and writing the error to the database failed.")
                End Try

            End Try


        ElseIf externalSyncConfig.ResourceType = ExternalSyncType.ExportGeneralFileWorkorder Then
            ' Export general file

            Try
                ' Workorder export. Parameter1 is a directory here and gets a trailing "\",
                ' because the file path is built by concatenation.
                Dim folder As String = Replace(externalSyncConfig.Parameter1, "/", "\")
                If Right(folder, 1) <> "\" Then
                    folder = folder & "\"
                End If

                Dim fieldmapping As String = externalSyncConfig.Parameter7

                ' Fetches at most 1000 non-deleted workorders of the config's company. Rows are
                ' ordered by id and, when SyncKey is set, limited to ids above it. Lookup names
                ' and XML for the custom fields, project data and manager contact data are joined
                ' in. filetimestamp is fixed once when the query text is built, so every row in
                ' one batch carries the same value.
                Dim query2 As String = "select top 1000 wv.*, manager.*, wv.id as int_workorder, pv.id as int_project, pv.str_workingsite as str_project_workingsite, format(wv.time_start, 'yyMMdd') as time_start_short, custom1.str_name as str_custom1, custom2.str_name as str_custom2, custom3.str_name as str_custom3, custom4.str_name as str_custom4, custom5.str_name as str_custom5, custom6.str_name as str_custom6, custom7.str_name as str_custom7, custom8.str_name as str_custom8, custom9.str_name as str_custom9, custom1.str_xmldata as str_custom1_xmldata, custom2.str_xmldata as str_custom2_xmldata, custom3.str_xmldata as str_custom3_xmldata, custom4.str_xmldata as str_custom4_xmldata, custom5.str_xmldata as str_custom5_xmldata, custom6.str_xmldata as str_custom6_xmldata, custom7.str_xmldata as str_custom7_xmldata, custom8.str_xmldata as str_custom8_xmldata, custom9.str_xmldata as str_custom9_xmldata, pv_project1.str_name as str_project_project1, pv_project1.str_xmldata as str_project_project1_xmldata, pv_custom1.str_name as str_project_custom1, pv_custom2.str_name as str_project_custom2, pv_custom3.str_name as str_project_custom3, pv_custom4.str_name as str_project_custom4, pv_custom5.str_name as str_project_custom5, pv_custom6.str_name as str_project_custom6, pv_custom7.str_name as str_project_custom7, pv_custom8.str_name as str_project_custom8, pv_custom9.str_name as str_project_custom9, pv_custom1.str_xmldata as str_project_custom1_xmldata, pv_custom2.str_xmldata as str_project_custom2_xmldata, pv_custom3.str_xmldata as str_project_custom3_xmldata, pv_custom4.str_xmldata as str_project_custom4_xmldata, pv_custom5.str_xmldata as str_project_custom5_xmldata, pv_custom6.str_xmldata as str_project_custom6_xmldata, pv_custom7.str_xmldata as str_project_custom7_xmldata, pv_custom8.str_xmldata as str_project_custom8_xmldata, pv_custom9.str_xmldata as str_project_custom9_xmldata, pv.str_customtext1 as str_project_customtext1, pv.str_customtext2 as str_project_customtext2, pv.str_customtext3 as str_project_customtext3, pv.str_customtext4 as str_project_customtext4, pv.str_customtext5 as str_project_customtext5, pv.str_customtext6 as str_project_customtext6, pv.str_customtext7 as str_project_customtext7, pv.str_customtext8 as str_project_customtext8, pv.str_customtext9 as str_project_customtext9, manager.str_name as str_manager_name, manager.str_email as str_manager_email, manager.str_phone as str_manager_phone, manager.str_mobile as str_manager_mobile, '" & Now.ToString("yyyyMMdd-HHmmss") & "' as filetimestamp from workorderview wv with (nolock) left join projectview pv with(nolock) on pv.int_project0 = wv.int_project0 and pv.int_project1 = wv.int_project1 and pv.int_project2 = wv.int_project2 left join salesman manager with(nolock) on manager.id = wv.int_manager left join object_value pv_project1 with(nolock) on pv_project1.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_project1') and pv_project1.int_no = pv.int_project1 left join object_value custom1 with(nolock) on custom1.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom1') and custom1.int_no = wv.int_custom1 left join object_value custom2 with(nolock) on custom2.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom2') and custom2.int_no = wv.int_custom2 left join object_value custom3 with(nolock) on custom3.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom3') and custom3.int_no = wv.int_custom3 left join object_value custom4 with(nolock) on custom4.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom4') and custom4.int_no = wv.int_custom4 left join object_value custom5 with(nolock) on custom5.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom5') and custom5.int_no = wv.int_custom5 left join object_value custom6 with(nolock) on custom6.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom6') and custom6.int_no = wv.int_custom6 left join object_value custom7 with(nolock) on custom7.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom7') and custom7.int_no = wv.int_custom7 left join object_value custom8 with(nolock) on custom8.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom8') and custom8.int_no = wv.int_custom8 left join object_value custom9 with(nolock) on custom9.int_property = (select top 1 id from object_property with(nolock) where str_name = 'workorder_custom9') and custom9.int_no = wv.int_custom9 left join object_value pv_custom1 with(nolock) on pv_custom1.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom1') and pv_custom1.int_no = pv.int_custom1 left join object_value pv_custom2 with(nolock) on pv_custom2.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom2') and pv_custom2.int_no = pv.int_custom2 left join object_value pv_custom3 with(nolock) on pv_custom3.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom3') and pv_custom3.int_no = pv.int_custom3 left join object_value pv_custom4 with(nolock) on pv_custom4.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom4') and pv_custom4.int_no = pv.int_custom4 left join object_value pv_custom5 with(nolock) on pv_custom5.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom5') and pv_custom5.int_no = pv.int_custom5 left join object_value pv_custom6 with(nolock) on pv_custom6.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom6') and pv_custom6.int_no = pv.int_custom6 left join object_value pv_custom7 with(nolock) on pv_custom7.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom7') and pv_custom7.int_no = pv.int_custom7 left join object_value pv_custom8 with(nolock) on pv_custom8.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom8') and pv_custom8.int_no = pv.int_custom8 left join object_value pv_custom9 with(nolock) on pv_custom9.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom9') and pv_custom9.int_no = pv.int_custom9 where wv.int_company = " & externalSyncConfig.Company & " and wv.int_status <> " & WorkorderStatus.Deleted & " " & IIf(IsDBNull(externalSyncConfig.SyncKey), "", "and wv.id > " & toSQLint(externalSyncConfig.SyncKey)) & " " & "order by wv.id"

                query = New SqlCommand(query2, conn2)
                ' The reader holds conn2 open while the loop below runs commands on conn3. The two
                ' statements have to stay on different connections.
                rs2 = query.ExecuteReader()
                While rs2.Read()
                    ' The output file name comes from insertvalues applied to Parameter2 and the
                    ' current row, so rows can go to the same file or to different files.
                    Dim filename As Object = insertvalues(externalSyncConfig.Parameter2, rs2)
                    ' The writer opens in append mode, so rows that resolve to the same name add
                    ' to one file instead of replacing it.
                    Dim writer As New StreamWriter(folder & filename, True, Encoding.Default)
                    writer.Write(insertvalues(fieldmapping, rs2))
                    writer.Close()

                    ' The sync key is saved after each row is written. If a later row fails, the
                    ' next run continues after the last row that was written.
                    query = New SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = '" & rs2("int_workorder") & "' where id = " & externalSyncConfig.Id, conn3)
                    query.ExecuteNonQuery()
                End While
                ' The reader is closed on success so that the Finally check sees it already
                ' closed.
                rs2.Close()
            Catch ex As Exception
                Try
                    Log.Error("externalSyncExportGeneralFileWorkorder: " + ex.Message + vbCrLf + ex.InnerException?.Message + vbCrLf + ex.StackTrace)
                    query = New SqlCommand("update external_sync_config set str_syncerror = '" & toSQLstr(ex.Message & vbCrLf & ex.InnerException?.Message & vbCrLf & ex.StackTrace) & "' where id = " & externalSyncConfig.Id, conn3)
                    query.ExecuteNonQuery()
                Catch ex2 As Exception
                End Try

            Finally
                ' Closes the reader when an exception stopped the loop after ExecuteReader had
                ' succeeded.
                If Not rs2.IsClosed Then rs2.Close()
            End Try

        ElseIf externalSyncConfig.ResourceType = 316 Then
            ' Export general file for projects

            Try

                ' Project export. It follows the workorder export step for step but reads
                ' projectview, with thirty custom lookups and a configurable output encoding.
                Dim folder As String = Replace(externalSyncConfig.Parameter1, "/", "\")
                If Right(folder, 1) <> "\" Then
                    folder = folder & "\"
                End If

                Dim fieldmapping As String = externalSyncConfig.Parameter7
                ' Parameter3 names the output encoding. An empty or unknown name falls back to the
                ' system default.
                Dim fileencoding As Encoding = GetEncoding(externalSyncConfig.Parameter3)

                ' Fetches up to 1000 projects of the company with ids above SyncKey, ordered by
                ' id. Rows whose int_status equals WorkorderStatus.Deleted are excluded.
                Dim query2 As String = "select top 1000 pv.*, pv.id as int_project, format(pv.time_start, 'yyMMdd') as time_start_short, custom1.str_name as str_custom1, custom2.str_name as str_custom2, custom3.str_name as str_custom3, custom4.str_name as str_custom4, custom5.str_name as str_custom5, custom6.str_name as str_custom6, custom7.str_name as str_custom7, custom8.str_name as str_custom8, custom9.str_name as str_custom9, custom10.str_name as str_custom10, custom11.str_name as str_custom11, custom12.str_name as str_custom12, custom13.str_name as str_custom13, custom14.str_name as str_custom14, custom15.str_name as str_custom15, custom16.str_name as str_custom16, custom17.str_name as str_custom17, custom18.str_name as str_custom18, custom19.str_name as str_custom19, custom20.str_name as str_custom20, custom21.str_name as str_custom21, custom22.str_name as str_custom22, custom23.str_name as str_custom23, custom24.str_name as str_custom24, custom25.str_name as str_custom25, custom26.str_name as str_custom26, custom27.str_name as str_custom27, custom28.str_name as str_custom28, custom29.str_name as str_custom29, custom30.str_name as str_custom30, custom1.str_xmldata as str_custom1_xmldata, custom2.str_xmldata as str_custom2_xmldata, custom3.str_xmldata as str_custom3_xmldata, custom4.str_xmldata as str_custom4_xmldata, custom5.str_xmldata as str_custom5_xmldata, custom6.str_xmldata as str_custom6_xmldata, custom7.str_xmldata as str_custom7_xmldata, custom8.str_xmldata as str_custom8_xmldata, custom9.str_xmldata as str_custom9_xmldata, custom10.str_xmldata as str_custom10_xmldata, custom11.str_xmldata as str_custom11_xmldata, custom12.str_xmldata as str_custom12_xmldata, custom13.str_xmldata as str_custom13_xmldata, custom14.str_xmldata as str_custom14_xmldata, custom15.str_xmldata as str_custom15_xmldata, custom16.str_xmldata as str_custom16_xmldata, custom17.str_xmldata as str_custom17_xmldata, custom18.str_xmldata as str_custom18_xmldata, custom19.str_xmldata as str_custom19_xmldata, custom20.str_xmldata as str_custom20_xmldata, custom21.str_xmldata as str_custom21_xmldata, custom22.str_xmldata as str_custom22_xmldata, custom23.str_xmldata as str_custom23_xmldata, custom24.str_xmldata as str_custom24_xmldata, custom25.str_xmldata as str_custom25_xmldata, custom26.str_xmldata as str_custom26_xmldata, custom27.str_xmldata as str_custom27_xmldata, custom28.str_xmldata as str_custom28_xmldata, custom29.str_xmldata as str_custom29_xmldata, custom30.str_xmldata as str_custom30_xmldata, manager.str_name as str_manager_name, manager.str_email as str_manager_email, manager.str_phone as str_manager_phone, manager.str_mobile as str_manager_mobile, '" & Now.ToString("yyyyMMdd-HHmmss") & "' as filetimestamp from projectview pv with (nolock) left join salesman manager with(nolock) on manager.id = pv.int_manager left join object_value custom1 with(nolock) on custom1.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom1') and custom1.int_no = pv.int_custom1 left join object_value custom2 with(nolock) on custom2.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom2') and custom2.int_no = pv.int_custom2 left join object_value custom3 with(nolock) on custom3.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom3') and custom3.int_no = pv.int_custom3 left join object_value custom4 with(nolock) on custom4.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom4') and custom4.int_no = pv.int_custom4 left join object_value custom5 with(nolock) on custom5.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom5') and custom5.int_no = pv.int_custom5 left join object_value custom6 with(nolock) on custom6.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom6') and custom6.int_no = pv.int_custom6 left join object_value custom7 with(nolock) on custom7.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom7') and custom7.int_no = pv.int_custom7 left join object_value custom8 with(nolock) on custom8.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom8') and custom8.int_no = pv.int_custom8 left join object_value custom9 with(nolock) on custom9.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom9') and custom9.int_no = pv.int_custom9 left join object_value custom10 with(nolock) on custom10.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom10') and custom10.int_no = pv.int_custom10 left join object_value custom11 with(nolock) on custom11.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom11') and custom11.int_no = pv.int_custom11 left join object_value custom12 with(nolock) on custom12.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom12') and custom12.int_no = pv.int_custom12 left join object_value custom13 with(nolock) on custom13.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom13') and custom13.int_no = pv.int_custom13 left join object_value custom14 with(nolock) on custom14.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom14') and custom14.int_no = pv.int_custom14 left join object_value custom15 with(nolock) on custom15.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom15') and custom15.int_no = pv.int_custom15 left join object_value custom16 with(nolock) on custom16.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom16') and custom16.int_no = pv.int_custom16 left join object_value custom17 with(nolock) on custom17.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom17') and custom17.int_no = pv.int_custom17 left join object_value custom18 with(nolock) on custom18.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom18') and custom18.int_no = pv.int_custom18 left join object_value custom19 with(nolock) on custom19.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom19') and custom19.int_no = pv.int_custom19 left join object_value custom20 with(nolock) on custom20.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom20') and custom20.int_no = pv.int_custom20 left join object_value custom21 with(nolock) on custom21.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom21') and custom21.int_no = pv.int_custom21 left join object_value custom22 with(nolock) on custom22.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom22') and custom22.int_no = pv.int_custom22 left join object_value custom23 with(nolock) on custom23.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom23') and custom23.int_no = pv.int_custom23 left join object_value custom24 with(nolock) on custom24.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom24') and custom24.int_no = pv.int_custom24 left join object_value custom25 with(nolock) on custom25.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom25') and custom25.int_no = pv.int_custom25 left join object_value custom26 with(nolock) on custom26.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom26') and custom26.int_no = pv.int_custom26 left join object_value custom27 with(nolock) on custom27.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom27') and custom27.int_no = pv.int_custom27 left join object_value custom28 with(nolock) on custom28.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom28') and custom28.int_no = pv.int_custom28 left join object_value custom29 with(nolock) on custom29.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom29') and custom29.int_no = pv.int_custom29 left join object_value custom30 with(nolock) on custom30.int_property = (select top 1 id from object_property with(nolock) where str_name = 'project_custom30') and custom30.int_no = pv.int_custom30 where pv.int_company = " & externalSyncConfig.Company & " and pv.int_status <> " & WorkorderStatus.Deleted & " " & IIf(IsDBNull(externalSyncConfig.SyncKey), "", "and pv.id > " & toSQLint(externalSyncConfig.SyncKey)) & " " & "order by pv.id"

                query = New SqlCommand(query2, conn2)
                rs2 = query.ExecuteReader()
                While rs2.Read()
                    Dim filename As Object = insertvalues(externalSyncConfig.Parameter2, rs2)
                    ' Appends to the file named by insertvalues on Parameter2, written in the
                    ' configured encoding.
                    Dim writer As New StreamWriter(folder & filename, True, fileencoding)
                    writer.Write(insertvalues(fieldmapping, rs2))
                    writer.Close()

                    ' Stores the project id as the new sync key after each row, so the next run
                    ' starts after it.
                    query = New SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = '" & rs2("int_project") & "' where id = " & externalSyncConfig.Id, conn3)
                    query.ExecuteNonQuery()
                End While
                rs2.Close()
            Catch ex As Exception
                Try
                    Log.Error("externalSyncExportGeneralFileProject: " + ex.Message + vbCrLf + ex.InnerException?.Message + vbCrLf + ex.StackTrace)
                    query = New SqlCommand("update external_sync_config set str_syncerror = '" & toSQLstr(ex.Message & vbCrLf & ex.InnerException?.Message & vbCrLf & ex.StackTrace) & "' where id = " & externalSyncConfig.Id, conn3)
                    query.ExecuteNonQuery()
                Catch ex2 As Exception
                End Try

            Finally
                ' Same cleanup as the workorder export: a reader left open by an exception is
                ' closed.
                If Not rs2.IsClosed Then rs2.Close()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Turns an encoding name such as "utf-8" into an Encoding. It never throws: bad or missing
    ''' names fall back to Encoding.Default.
    ''' </summary>
    Private Function GetEncoding(encodingName As String) As Encoding
        ' An empty or Nothing name means no encoding was configured.
        If String.IsNullOrEmpty(encodingName) Then
            Return Encoding.Default
        End If

        ' Encoding.GetEncoding throws for a name it does not know. The catch logs that name and
        ' returns the default, so the export still runs.
        Try
            Return Encoding.GetEncoding(encodingName)
        Catch
            Log.Error($"Unable to find encoding for {encodingName}")
            Return Encoding.Default
        End Try
    End Function
End Module
