' Runs an endless polling loop that turns each folder ending in _in under shared\zip\ into a
' files.zip inside a sibling _out folder. Each pass picks the first _in folder that has neither an
' _out nor an _out_temp sibling and is not in the failed list. It zips that folder into _out_temp
' and then renames _out_temp to _out, so _out appears only once its archive is complete. A failed
' pass deletes its _out_temp and records the folder; the failed list is cleared once a pass finds
' no work. Passes are two seconds apart.
Imports Ionic.Zip
Imports System.Threading
Imports Serilog

Module RekylZipHandler
    Dim first = True
    ' _in folders whose pass failed; they wait until no other folder is pending.
    Dim failed As New List(Of String)
    ''' <summary>
    ''' Never returns. system_basepath_web is joined by plain concatenation, so it needs a trailing
    ''' path separator.
    ''' </summary>
    Public Sub zipmainloop()

        Dim systembasepathweb As String = system_basepath_web
        Dim dirTypeZip As String = "shared\zip\"
        If Not IO.Directory.Exists(systembasepathweb & dirTypeZip) Then
            IO.Directory.CreateDirectory(systembasepathweb & dirTypeZip)

        End If

        While (1)
            Dim directories() As String
            If first = True Then
                directories = IO.Directory.GetDirectories(systembasepathweb & dirTypeZip) _
                         .Select(Function(dir) dir) _
                         .Where(Function(dir) System.Text.RegularExpressions.Regex.IsMatch(dir, "_in$")).ToArray()

                first = False
            End If

            Dim found_zip_in As Boolean = False
            Dim found_zip_job As Boolean = False

            Dim removeoutfilter As String = ""
            Dim outdirectory As String = ""
            Dim tempdirectory As String = ""
            Dim zipdir As String = ""
            Dim found_workdone As Integer = 0

            Try


                directories = IO.Directory.GetDirectories(systembasepathweb & dirTypeZip) _
                 .Select(Function(dir) dir) _
                 .Where(Function(dir) System.Text.RegularExpressions.Regex.IsMatch(dir, "_in$")).ToArray()



                ' A folder counts as pending only when neither its _out nor its _out_temp sibling
                ' exists. A failed pass removes its _out_temp, so that _in folder is tried again
                ' once no other folder is pending.
                While found_zip_in = False And directories.Count > 0

                    removeoutfilter = directories(found_workdone)


                    ' Cutting the three characters of _in turns ...\job42_in into ...\job42_out
                    ' here and ...\job42_out_temp below.
                    outdirectory = Left(removeoutfilter, Len(removeoutfilter) - Len("_in")) & "_out"

                    tempdirectory = Left(removeoutfilter, Len(removeoutfilter) - Len("_in")) & "_out_temp"

                    If (IO.Directory.Exists(outdirectory) Or IO.Directory.Exists(tempdirectory) Or failed.Contains(removeoutfilter)) = False Then
                        zipdir = tempdirectory

                        found_zip_in = True
                        found_zip_job = True
                    End If

                    found_workdone = found_workdone + 1

                    ' Ends the scan after the last folder even when none qualified; found_zip_job
                    ' then stays False.
                    If found_workdone = directories.Count Then
                        found_zip_in = True
                    End If
                End While
                If found_zip_job = False Then failed.Clear()

                If found_zip_job = True Then

                    Log.Information("Job found")

                    IO.Directory.CreateDirectory(zipdir)
                    Using zip As New ZipFile()

                        zip.AddDirectory(removeoutfilter)

                        zip.Save(zipdir & "\files.zip")

                    End Using

                    ' The move is what marks the job as done. If the process stops before it, only
                    ' _out_temp remains, and that keeps the folder out of every later scan.
                    IO.Directory.Move(zipdir, outdirectory)

                End If
            Catch ex As Exception
                Log.Error(ex, "Error zip handler: " & ex.Message)
                Log.Information("in folder: " & removeoutfilter)
                Log.Information("out folder: " & outdirectory)
                ' Only a pass that got as far as creating _out_temp is recorded as failed; earlier
                ' errors leave the folder eligible on the next pass.
                If zipdir <> "" AndAlso IO.Directory.Exists(zipdir) Then
                    failed.Add(removeoutfilter)
                    Try
                        IO.Directory.Delete(zipdir, True)
                    Catch cleanupEx As Exception
                        Log.Error(cleanupEx, "Could not remove temp folder: " & zipdir)
                    End Try
                End If


            End Try
            Thread.Sleep(2000)
        End While
    End Sub


End Module
