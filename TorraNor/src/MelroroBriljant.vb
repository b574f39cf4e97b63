' Reads ledger data from an OleDb source database (tables tpr, gkp, rkp and rav) and upserts it
' into SQL Server imported_* tables for the configured company, and also writes attachment bytes
' to disk. Each import opens the source through OpenBriljantConnection, which rewrites the
' connection string through GetDsn. In group 1 that rewrite points at a copy in a "temp"
' subfolder, so CreateTempDatabaseWhenRunningInGroup1 must run first to refresh that copy. When
' int_status is 2, an import first deletes the company's rows that are not marked int_nodelete.
' For each source row it then updates by key, inserts only if nothing was updated, and stamps
' external_sync_config.time_sync through conn3. The module-level connBriljant, conn2, conn3 and
' int_status are shared by every import, and errors are logged rather than rethrown.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Remoting.Messaging
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Web
Imports Newtonsoft.Json
Imports ZalsaLio.Admin
Imports ZalsaLio.Core.BusinessEntities
Imports ZalsaLio.Core.BusinessEntities.Attachment
Imports ZalsaLio.Core.BusinessEntities.ExternalSync
Imports ZalsaLio.Core.BusinessEntities.Repository
Imports ZalsaLio.Core.BusinessEntities.Repository.Document
Imports ZalsaLio.Data.Utilities
Imports ZalsaLio.ExternalSync.EmailSender
Imports ZalsaLio.Integration.ERP
Imports Serilog

Partial Module MelroroBriljant

    ''' <summary>
    ''' Returns the file name that was actually written, which can differ from fileName when a
    ''' collision was resolved. Null or empty bytes write nothing and return the requested name
    ''' unchanged, so the result alone does not show whether a file exists.
    ''' </summary>
    Private Function createAttachment(attachmentsFolder As String, fileName As String, bytes() As Byte) As Object
        If sync_debug Then Log.Information("Create attachment")
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Log.Warning(String.Format("Attachment bytes is null or empty, fileName = '{0}'", fileName))
            Return fileName
        End If
        ' The chosen path did not exist when it was checked, so the append flag on the next line
        ' simply creates the file.
        Dim filePath As String = EnsureInexistantFileName(attachmentsFolder, fileName)
        My.Computer.FileSystem.WriteAllBytes(filePath, bytes, True)
        Return Path.GetFileName(filePath)
    End Function

    ''' <summary>
    ''' Finds a free path by numbering the base name. For example, if "invoice.pdf" exists, it tries
    ''' "invoice (1).pdf" through "invoice (255).pdf" and returns the first one that is missing.
    ''' </summary>
    Private Function EnsureInexistantFileName(attachmentsFolder As String, fileName As String) As String
        Dim filePath As String = Path.Combine(attachmentsFolder, fileName)
        If Not File.Exists(filePath) Then Return filePath
        Dim extension As String = Path.GetExtension(filePath)
        Dim name As String = Path.GetFileNameWithoutExtension(filePath)
        For i As Integer = 1 To 255
            filePath = Path.Combine(attachmentsFolder, String.Format("{0} ({1}){2}", name, i, extension))
            If Not File.Exists(filePath) Then
                Return filePath
            End If
        Next
        ' Reached only when the original name and all 255 numbered variants already exist.
        Throw New InvalidOperationException(String.Format("Exceeded count to generate an unused filename, path = '{0}'", Path.Combine(attachmentsFolder, fileName)))
    End Function

    ''' <summary>
    ''' Does nothing outside group 1. In group 1 it copies the source database file into a "temp"
    ''' folder beside it, overwriting any earlier copy, so the following OpenBriljantConnection
    ''' reads a snapshot rather than the live file.
    ''' </summary>
    Public Sub CreateTempDatabaseWhenRunningInGroup1(dsn As String)
        If __global__externalSyncConfig.Group <> 1 Then
            Exit Sub
        End If
        Dim sourcePath = GetSourcePath(dsn)
        Dim destPath = GetTempDbPath(sourcePath)
        If Not Directory.Exists(Path.GetDirectoryName(destPath)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(destPath))
        End If
        ' A failed copy is only logged. The subsequent open then uses whatever file is already in
        ' the temp folder, or fails there if there is none.
        Try
            File.Copy(sourcePath, destPath, True)
        Catch ex As Exception
            Log.Error(ex, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For example, "C:\data\ledger.mdb" becomes "C:\data\temp\ledger.mdb"; the file name is kept
    ''' and only a "temp" directory level is inserted.
    ''' </summary>
    Public Function GetTempDbPath(sourcePath As String)
        Return Path.Combine(Path.GetDirectoryName(sourcePath), "temp", Path.GetFileName(sourcePath))
    End Function

    ''' <summary>
    ''' Takes the first "Data Source=" value, matched case-insensitively, up to the next semicolon.
    ''' "Provider=X;Data Source=C:\a.mdb;" yields "C:\a.mdb". A string without a terminating
    ''' semicolon after the path has no match, and matches(0) then throws.
    ''' </summary>
    Public Function GetSourcePath(dsn As String)
        Dim matches = Regex.Matches(dsn, "Data Source=([^;]*);", RegexOptions.IgnoreCase)
        Return matches(0).Groups(1).Value
    End Function

    ''' <summary>
    ''' Outside group 1 the connection string is returned untouched. In group 1 the path text is
    ''' replaced by the temp copy's path, so the copy made by CreateTempDatabaseWhenRunningInGroup1
    ''' is the file opened.
    ''' </summary>
    Public Function GetDsn(dsn As String)
        If __global__externalSyncConfig.Group <> 1 Then
            Return dsn
        End If
        Dim sourcePath = GetSourcePath(dsn)
        Dim destPath = GetTempDbPath(sourcePath)
        ' Replace is textual, so every occurrence of the source path inside the string is
        ' redirected.
        Return dsn.Replace(sourcePath, destPath)
    End Function

    ''' <summary>
    ''' Always replaces the caller's variable, passed ByRef, with a freshly opened connection. An
    ''' existing open connection is closed first, and one that is not open is simply dropped.
    ''' </summary>
    Public Sub OpenBriljantConnection(ByRef conn As System.Data.OleDb.OleDbConnection, dsn As String)
        Try
            dsn = GetDsn(dsn)

            If conn Is Nothing Then
                conn = New System.Data.OleDb.OleDbConnection(dsn)
                conn.Open()
            Else
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn = Nothing
                End If
                conn = New System.Data.OleDb.OleDbConnection(dsn)
                conn.Open()
            End If
        Catch ex As Exception
            Log.Error(ex, String.Format("ERROR Briljant open connection: {0} - {1}", ex.Message, ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Sets the caller's variable to Nothing after closing. Passing Nothing raises a
    ''' NullReferenceException, which is caught and logged.
    ''' </summary>
    Public Sub CloseBriljantConnection(ByRef conn As System.Data.OleDb.OleDbConnection)
        Try
            Dim dsn As String = conn.ConnectionString
            conn.Close()
            conn = Nothing
        Catch ex As Exception
            Log.Error(ex, String.Format("ERROR Briljant close connection: {0} - {1}", ex.Message, ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Never returns; every call raises an exception whose message starts with the "ERROR -
    ''' Briljant: " prefix.
    ''' </summary>
    Public Sub HandleBriljantError(errorMessage As String)
        Throw New Exception("ERROR - Briljant: " & errorMessage)
    End Sub

    ''' <summary>
    ''' Only performs the resync delete for this company; no source rows are read or inserted.
    ''' </summary>
    Private Sub ImportBriljantDiscounts()
        If int_status = 2 Then
            Dim cmd2 As New SqlClient.SqlCommand("delete from imported_discount where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
            cmd2.ExecuteNonQuery()
        End If
    End Sub

    Private Sub ImportBriljantProjects()
        Dim reader As System.Data.OleDb.OleDbDataReader = Nothing
        Try
            ' temp db når det är grupp 1 (tidningar med ekonomikonstellation 'basproi' som stöder multiuser)
            CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter1)
            OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter1)
            Dim cmd2 As SqlClient.SqlCommand
            Dim counter As Int32
            Dim rowCounter As Int32
            ' Reads every project row from the source table tpr, with no filter.
            Dim cmd As New System.Data.OleDb.OleDbCommand("select * from tpr", connBriljant)
            reader = cmd.ExecuteReader
            ' Status 2 is a resync. This company's rows not marked int_nodelete are deleted, and
            ' the source rows are then upserted as below.
            If int_status = 2 Then
                Log.Information("Resync")
                cmd2 = New SqlClient.SqlCommand("delete from imported_project where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
                cmd2.ExecuteNonQuery()
            End If
            counter = 0
            rowCounter = 0
            While reader.Read
                Dim updatedRows As Integer = 0
                ' proj and ben are assigned straight to String variables; a value that cannot
                ' convert ends the whole loop in the Catch below.
                Dim str_code_of_project As String = reader("proj")
                Dim str_name As String = reader("ben")
                Dim int_closed As Int32 = 0
                Dim str_date_of_closure As String = String.Empty
                str_code_of_project = ConvertProjectNumber(str_code_of_project)
                ' Handle endDate
                Dim endDate As DateTime
                ' avsl is parsed as eight digits in yyyyMMdd form. "20230115" gives 15 January,
                ' which is written back in the same form. A value that does not parse leaves the
                ' project open and the closure date empty.
                If DateTime.TryParseExact(reader("avsl"), "yyyyMMdd", CultureInfo.CurrentCulture, DateTimeStyles.None, endDate) Then
                    ' DateTime.Now includes the time of day, so a closure date equal to today, at
                    ' midnight, already counts as closed once the day has started.
                    If endDate < DateTime.Now Then
                        int_closed = 1
                    End If
                    str_date_of_closure = endDate.ToString("yyyyMMdd")
                End If
                Dim sqlStr As String = ""

                ' Rows are upserted: update by project code and company, and insert only if no row
                ' matched.
                    sqlStr = "update imported_project" &
                        " set str_name = @str_name, str_date_of_beginning = '', str_date_of_end = '', str_date_of_closure = @str_date_of_closure, str_responsible_of_project = '', str_customer_number = '', str_customer_name = '', str_our_order_number = '', str_customer_order_number = '', str_customer_reference_name = '', str_telephone = '', str_fax = '', str_note_about_workplace = '', str_note_about_workplace2 = '', str_note1 = '', str_note2 = '', str_note3 = '', str_note4 = '', str_chart_of_accounts_type = '', int_closed = " & toSQLint(int_closed) & " " &
                        "where str_code_of_project = @str_code_of_project " &
                        "and int_company = " & __global__externalSyncConfig.Company
                    ' The update and the insert truncate identically (name 50, code 10, date 50).
                    ' If the insert stored a longer code, later updates keyed on the truncated
                    ' code would never match it.
                    Dim updateCommand As New SqlClient.SqlCommand(sqlStr, conn2)
                    updateCommand.Parameters.AddWithValue("@str_name", Left(str_name, 50))
                    updateCommand.Parameters.AddWithValue("@str_date_of_closure", Left(str_date_of_closure, 50))
                    updateCommand.Parameters.AddWithValue("@str_code_of_project", Left(str_code_of_project, 10))
                    updatedRows = updateCommand.ExecuteNonQuery

                ' Zero rows means this company has no row with that code yet, including after a
                ' resync delete, so the row is inserted instead.
                If updatedRows = 0 Then
                    sqlStr = "insert into imported_project" &
                        " (str_code_of_project, str_name, str_date_of_beginning, str_date_of_end, str_date_of_closure, str_responsible_of_project, str_customer_number, str_customer_name, str_our_order_number, str_customer_order_number, str_customer_reference_name, str_telephone, str_fax, str_note_about_workplace, str_note_about_workplace2, str_note1, str_note2, str_note3, str_note4, str_chart_of_accounts_type, int_closed, int_company)" &
                        " values" &
                        " (@str_code_of_project, @str_name, '', '', @str_date_of_closure, '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '" & toSQLint(int_closed) & "', " & __global__externalSyncConfig.Company & ")"
                    Dim insertCommand As New SqlClient.SqlCommand(sqlStr, conn2)
                    insertCommand.Parameters.AddWithValue("@str_code_of_project", Left(str_code_of_project, 10))
                    insertCommand.Parameters.AddWithValue("@str_name", Left(str_name, 50))
                    insertCommand.Parameters.AddWithValue("@str_date_of_closure", Left(str_date_of_closure, 50))
                    updatedRows = insertCommand.ExecuteNonQuery
                End If
                ' More than one updated row means duplicate code and company rows already exist;
                ' this is only logged and every duplicate receives the same values.
                If updatedRows > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantProjects: updatedRows = " & updatedRows & " on " & sqlStr)
                End If
                rowCounter += 1
                counter += 1

                ' One extra update per source row refreshes time_sync on the separate conn3
                ' connection, identified by the config Id.
                Dim sqlStr2 = "update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id
                Dim cmd5 As New SqlClient.SqlCommand(sqlStr2, conn3)
                cmd5.ExecuteNonQuery()
            End While
            reader.Close()
            CloseBriljantConnection(connBriljant)
        Catch e As Exception
            Log.Error(e, "ERROR externalSyncImportBriljantProjects: " & e.Message)
        Finally
            ' On the success path connBriljant is already Nothing after the close above, so the
            ' close here runs only after an error.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            If connBriljant IsNot Nothing Then CloseBriljantConnection(connBriljant)
        End Try
    End Sub

    Private Sub ImportBriljantCurrencies()
        If int_status = 2 Then
            Dim cmd2 As New SqlClient.SqlCommand("delete from imported_currency where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
            cmd2.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Runs two passes into imported_account using the same key. The first pass reads gkp from the
    ''' Parameter3 database, filtered by the Parameter2 value. The second reads all of rkp from the
    ''' Parameter1 database. An account number present in both keeps the text from the rkp pass,
    ''' because that pass runs last.
    ''' </summary>
    Private Sub ImportBriljantAccounts()
        Try
            ' Balanskonton
            Dim cmd As System.Data.OleDb.OleDbCommand
            Dim reader As System.Data.OleDb.OleDbDataReader
            Dim str_activeConto As String
            Dim counter As Int32
            If int_status = 2 Then
                Log.Information("Resync")
                Dim cmd2 As New SqlClient.SqlCommand("delete from imported_account where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
                cmd2.ExecuteNonQuery()
            End If
            str_activeConto = __global__externalSyncConfig.Parameter2

            ' temp db når det är grupp 1 (tidningar med ekonomikonstellation 'basproi' som stöder multiuser)
            CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter3)
            ' temp db används om man kör grupp 1
            OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter3)
            ' The Parameter2 value is inserted verbatim into the query text, so it must already be
            ' valid as a kpnr literal.
            cmd = New System.Data.OleDb.OleDbCommand("select * from gkp where kpnr = " & str_activeConto & "", connBriljant)
            reader = cmd.ExecuteReader
            While reader.Read

                ' Only the first four characters of kto are kept. For example, "19301" becomes
                ' "1930", so distinct source accounts sharing a four-character prefix collapse
                ' onto one row. The later Left to 6 changes nothing.
                Dim str_number As String = Left(reader("kto"), 4)
                Dim str_text As String = reader("namn")
                Dim updatedRows As Integer = 0
                Dim sqlStr2 As String = ""
                ' Like projects and profit centres, accounts try the update first even on resync.
                sqlStr2 = "update imported_account set " &
                    "str_text = @str_text, " &
                    "int_projectallowed = 1, " &
                    "int_profitcentreallowed = 1 where " &
                    "str_number = @str_number and int_company = " & __global__externalSyncConfig.Company

                Dim updateCommand As New SqlClient.SqlCommand(sqlStr2, conn2)
                updateCommand.Parameters.AddWithValue("@str_text", Left(str_text, 59))
                updateCommand.Parameters.AddWithValue("@str_number", Left(str_number, 6))
                updatedRows = updateCommand.ExecuteNonQuery
                ' As with projects, an insert happens only when the update matched nothing for
                ' this number and company.
                If updatedRows = 0 Then
                    sqlStr2 = "insert into imported_account (" &
                        "str_number, str_text, int_projectallowed, int_profitcentreallowed, int_company) values (" &
                        "@str_number, " &
                        "@str_text, " &
                        "1, 1, " & __global__externalSyncConfig.Company &
                        ")"
                    Dim insertCommand As New SqlClient.SqlCommand(sqlStr2, conn2)
                    insertCommand.Parameters.AddWithValue("@str_number", Left(str_number, 6))
                    insertCommand.Parameters.AddWithValue("@str_text", Left(str_text, 59))
                    updatedRows = insertCommand.ExecuteNonQuery
                End If
                If updatedRows > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantAccounts: updatedRows = " & updatedRows & " on " & sqlStr2)
                End If

                ' update external_sync_config
                Dim sqlStr3 = "update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id
                Dim cmd3 As New SqlClient.SqlCommand(sqlStr3, conn3)
                cmd3.ExecuteNonQuery()
            End While

            CloseBriljantConnection(connBriljant)
            reader.Close()

            ' temp db används om man kör grupp 1
            CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter1)
            ' The second pass reconnects to the Parameter1 database. In group 1 its file is
            ' recopied to the temp folder first.
            OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter1)
            counter = 0
            ' Unlike gkp, rkp is read without any filter.
            cmd = New System.Data.OleDb.OleDbCommand("select * from rkp", connBriljant)
            reader = cmd.ExecuteReader
            Dim rowCounter As Int32 = 0
            While reader.Read

                Dim str_number As String = Left(reader("kto"), 4)
                Dim str_text As String = reader("namn")
                Dim updatedRows As Integer = 0
                Dim sqlStr2 As String = ""
                sqlStr2 = "update imported_account set " &
                    "str_text = @str_text, " &
                    "int_projectallowed = 1, " &
                    "int_profitcentreallowed = 1 where " &
                    "str_number = @str_number and int_company = " & __global__externalSyncConfig.Company
                Dim updateCommand As New SqlClient.SqlCommand(sqlStr2, conn2)
                updateCommand.Parameters.AddWithValue("@str_text", Left(str_text, 59))
                updateCommand.Parameters.AddWithValue("@str_number", Left(str_number, 6))
                updatedRows = updateCommand.ExecuteNonQuery
                ' The same truncation as the update is used, so that later updates keyed on the
                ' four-character number keep finding the inserted row.
                If updatedRows = 0 Then
                    sqlStr2 = "insert into imported_account (" &
                        "str_number, str_text, int_projectallowed, int_profitcentreallowed, int_company) values (" &
                        "@str_number, " &
                        "@str_text, " &
                        "1, 1, " & __global__externalSyncConfig.Company &
                        ")"
                    Dim insertCommand As New SqlClient.SqlCommand(sqlStr2, conn2)
                    insertCommand.Parameters.AddWithValue("@str_number", Left(str_number, 6))
                    insertCommand.Parameters.AddWithValue("@str_text", Left(str_text, 59))
                    updatedRows = insertCommand.ExecuteNonQuery
                End If
                If updatedRows > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantAccounts: updatedRows = " & updatedRows & " on " & sqlStr2)
                End If
                rowCounter += 1
                counter += 1

                ' update external_sync_config
                Dim sqlStr3 = "update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id
                Dim cmd3 As New SqlClient.SqlCommand(sqlStr3, conn3)
                cmd3.ExecuteNonQuery()

            End While
            reader.Close()
            CloseBriljantConnection(connBriljant)

        Catch e As Exception
            ' An error in either pass ends the whole account import here. If the gkp pass fails,
            ' the rkp pass does not run.
            Log.Error(e, "ERROR externalSyncImportBriljantAccounts: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Upserts profit centres from the source table rav, keyed on the department code and the
    ''' company.
    ''' </summary>
    Private Sub ImportBriljantProfitCentres()
        Try
            ' temp db används om man kör grupp 1
            CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter1)
            OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter1)

            Dim cmd As System.Data.OleDb.OleDbCommand
            Dim reader As System.Data.OleDb.OleDbDataReader
            Dim counter As Int32
            Dim rowCounter As Int32

            ' Here the resync delete runs after the source connection is opened; if the open
            ' failed, the delete still runs before the first read throws.
            If int_status = 2 Then
                Log.Information("Resync")
                Dim cmd2 As New SqlClient.SqlCommand("delete from imported_profitcentre where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
                cmd2.ExecuteNonQuery()
            End If

            counter = 0
            cmd = New System.Data.OleDb.OleDbCommand("select * from rav", connBriljant)
            reader = cmd.ExecuteReader
            rowCounter = 0
            While reader.Read
                Dim updatedRows As Integer = 0
                Dim avd As String = reader("avd")
                ' Leading zeros are stripped, so "007" is stored as "7". A code made only of
                ' zeros, such as "000", becomes an empty string and all such rows share that one
                ' key.
                avd = avd.TrimStart("0"c)
                Dim name As String = reader("namn")

                Dim sqlStr As String = ""
                    sqlStr = "update imported_profitcentre set str_name = @str_name where str_code = @str_code and int_company = " & __global__externalSyncConfig.Company
                    Dim updateCommand As New SqlClient.SqlCommand(sqlStr, conn2)
                    ' The update and the insert both truncate the name to 255 and the code to 6
                    ' characters, keeping the key consistent between them.
                    updateCommand.Parameters.AddWithValue("@str_name", Left(name, 255))
                    updateCommand.Parameters.AddWithValue("@str_code", Left(avd, 6))
                    updatedRows = updateCommand.ExecuteNonQuery
                If updatedRows = 0 Then
                    Dim insertCommand As New SqlClient.SqlCommand("insert into imported_profitcentre (str_code, str_name, int_company) values (" &
                        "@str_code, " &
                        "@str_name, " &
                        "" & __global__externalSyncConfig.Company & ")", conn2)
                    insertCommand.Parameters.AddWithValue("@str_code", Left(avd, 6))
                    insertCommand.Parameters.AddWithValue("@str_name", Left(name, 255))
                    updatedRows = insertCommand.ExecuteNonQuery
                End If
                If updatedRows > 1 Then
                    ' sqlStr always holds the update text, so this warning shows the update
                    ' statement even when the count came from the insert.
                    Log.Information("WARNING! externalSyncImportBriljantProfitCentres: updatedRows = " & updatedRows & " on " & sqlStr)
                End If

                rowCounter += 1
                counter += 1

                ' As in the other imports, time_sync is refreshed once per source row through
                ' conn3.
                Dim sqlStr2 = "update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id
                Dim cmd5 As New SqlClient.SqlCommand(sqlStr2, conn3)
                cmd5.ExecuteNonQuery()
            End While
            reader.Close()
            CloseBriljantConnection(connBriljant)

        Catch e As Exception
            ' Errors are logged and not rethrown, so the caller continues after a failed profit
            ' centre import.
            Log.Error(e, "ERROR externalSyncImportBriljantProfitCentres: " & e.Message)
        End Try
    End Sub

End Module
