' Runs an endless housekeeping loop. Every two seconds it removes stale PDF-merge and zip working
' folders under the web base path and deletes mail data files older than 30 days under the log
' folder. The merge and zip cleaners follow one rule: a folder whose name ends in "_in" and has
' not been written for 15 minutes is deleted along with its "_out" sibling, unless a "_out_temp"
' sibling exists. Errors are logged or swallowed, so a single pass never ends the loop.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Serilog


Module MelroroCleaner


    ''' <summary>
    ''' This never returns, so the caller gives up whichever thread runs it.
    ''' </summary>
    Sub cleanermainloop()

        Log.Information("Enter cleanermainloop")

        While (True)

            cleanMergeFolder()
            cleanZipFolder()
            cleanMailData()

            ' This two-second pause between passes keeps the loop from spinning on the file
            ' system.
            Threading.Thread.Sleep(2000)

        End While


    End Sub

    ''' <summary>
    ''' This is an iterative depth-first walk that uses an explicit stack instead of recursion.
    ''' Files come back in visiting order and are not sorted.
    ''' </summary>
    Function GetFilesRecursive(ByVal initial As String) As List(Of String)
        ' This will hold the files from each folder.
        Dim result As New List(Of String)

        ' Add files from folder.
        ' We will loop through this, adding each child folder to it if it exists.
        Dim stack As New Stack(Of String)
        stack.Push(initial)
        ' Continue while there are folders to process.
        Do While (stack.Count > 0)
            ' Get the next folder and remove it from the stack.
            Dim dir As String = stack.Pop
            ' A folder that cannot be read is skipped together with its subfolders, so a missing
            ' initial folder yields an empty list. Files added before GetDirectories fails stay in
            ' the result.
            Try
                ' Add the files from this folder to the result list.
                result.AddRange(Directory.GetFiles(dir, "*.*"))

                ' Add each sub-directory to the stack.
                For Each childDirectory As String In Directory.GetDirectories(dir)
                    stack.Push(childDirectory)
                Next childDirectory
            Catch ex As Exception
                ' Skip the folder!
            End Try
        Loop
        Return result
    End Function

    Sub cleanMailData()
        ' The path is built by plain concatenation, so LOG_FOLDER must end in a separator:
        ' "C:\logs\" plus "maildata\" gives "C:\logs\maildata\".
        Dim system_basepath As String = MelroroCommon.LOG_FOLDER
        Dim mail_data_folder As String = "maildata\"
        Dim mailFileInfo As FileInfo


        Try

            Dim mailFileList = GetFilesRecursive(system_basepath + mail_data_folder)
            For Each mailFile In mailFileList

                ' The file is checked again because it may have vanished between listing and this
                ' point.
                If File.Exists(mailFile) Then
                    mailFileInfo = New FileInfo(mailFile)
                    ' Age is measured from the last write. A file 30.5 days old is deleted, while
                    ' one exactly 30 days old is kept.
                    If Now.Subtract(mailFileInfo.LastWriteTime).TotalDays > 30 Then
                        Try
                            ' Each file has its own Try block, so one locked file does not stop
                            ' the rest from being deleted.
                            File.Delete(mailFile)
                        Catch ex2 As Exception
                            Log.Error(ex2, "ERROR cleanMailData " + ex2.Message)
                        End Try
                    End If

                End If


            Next



        Catch ex As Exception
            Log.Error(ex, "ERROR cleanMailData " + ex.Message)
        End Try


    End Sub

    Sub cleanMergeFolder()
        Dim system_basepath As String = MelroroCommon.system_basepath_web
        Dim mergeFolder As String = "shared\pdfmerge\"

        Const regText As String = "_in$"

        Try

            Dim directories() = Directory.GetDirectories(system_basepath + mergeFolder)
            ' GetDirectories returns full paths, and "_in$" keeps only those ending exactly in
            ' "_in", so "job_in_done" and "job_out" are excluded.
            Dim mergeDirs() = (From dir In directories
                               Select dir
                               Where Regex.IsMatch(dir, regText)).ToArray

            Dim directoryInfo As DirectoryInfo
            Dim left, inDirectory, outDirectory As String

            For Each dir As String In mergeDirs

                directoryInfo = New DirectoryInfo(dir)

                ' Folders touched in the last 15 minutes are treated as belonging to a job that
                ' may still be running.
                If CDate(directoryInfo.LastWriteTime) < DateTime.Now.AddMinutes(-15) Then

                    ' Cutting the three characters of "_in" gives the job's base path, so
                    ' "...\job_in" becomes "...\job".
                    left = Microsoft.VisualBasic.Left(dir, Len(dir) - Len("_in"))

                    Dim DoneDirectory As String = left + "_in_done"
                    inDirectory = left + "_in"
                    outDirectory = left + "_out"

                    If Directory.Exists(left + "_out_temp") = False Then
                        ' temp direcory does not exist. not working with it now.

                        Try
                            ' Deletion is recursive. If "_in" is deleted but "_out" is missing,
                            ' the exception is swallowed, and the "_in" folder stays deleted.
                            Directory.Delete(inDirectory, True)
                            Directory.Delete(outDirectory, True)
                        Catch ex2 As Exception

                        End Try

                    End If

                End If

            Next

        Catch ex As Exception
            Log.Error(ex, "ERROR cleanMergeFolder " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors cleanMergeFolder step for step, applied to shared\zip\ and logged under its own
    ''' name.
    ''' </summary>
    Sub cleanZipFolder()
        Dim system_basepath As String = MelroroCommon.system_basepath_web
        Dim mergeFolder As String = "shared\zip\"

        Const regText As String = "_in$"

        Try

            Dim directories() = Directory.GetDirectories(system_basepath + mergeFolder)


            Dim mergeDirs() = (From dir In directories
                               Select dir
                               Where Regex.IsMatch(dir, regText)).ToArray

            Dim directoryInfo As DirectoryInfo
            Dim left, inDirectory, outDirectory As String

            For Each dir As String In mergeDirs

                directoryInfo = New DirectoryInfo(dir)

                If CDate(directoryInfo.LastWriteTime) < DateTime.Now.AddMinutes(-15) Then

                    left = Microsoft.VisualBasic.Left(dir, Len(dir) - Len("_in"))

                    Dim DoneDirectory As String = left + "_in_done"
                    inDirectory = left + "_in"
                    outDirectory = left + "_out"

                    If Directory.Exists(left + "_out_temp") = False Then
                        ' temp direcory does not exist. not working with it now.

                        Try
                            ' As in the merge cleaner, a failure on either delete is ignored, and
                            ' the folder is tried again on a later pass if it still matches.
                            Directory.Delete(inDirectory, True)
                            Directory.Delete(outDirectory, True)
                        Catch ex2 As Exception

                        End Try

                    End If

                End If

            Next

        Catch ex As Exception
            Log.Error(ex, "ERROR cleanZipFolder " + ex.Message)
        End Try

    End Sub

End Module
