' Handles Fortnox sync jobs: it picks an import or export routine by resource type, works through
' the queued export rows in external_sync with retry back-off, and sets up the shared
' ConnectionCredentials. Credentials come either from a stored OAuth token, which is refreshed
' through a callback, or from the config parameters. Several routines share the module-level
' fields conn, conn2, conn3, query, rs2, id and int_attempts. The export loop keeps a reader open
' on conn2 and runs its updates on conn3. SetConnectionCredentials must run before a token
' refresh, because the refresh reads the refresh token it stored.
Imports System.ServiceModel
Imports System.Threading
Imports System.IO.Ports
Imports System.Text
Imports ZalsaLio.Core.Types
Imports Serilog
Imports System.Linq
Imports ZalsaLio.Data
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports System.Net.Http
Imports Newtonsoft.Json

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Writes the customer number into crm.str_no for the crm row int_crm. Returns False when no
    ''' row was updated or the command threw. If more than one row was updated, it only logs this
    ''' and still returns True.
    ''' </summary>
    Private Function AddEconomyCustomerConnectionToCrm(int_crm As String, customerNo As String) As Boolean
        Dim sql As String
        ' Left cuts the number to FortnoxProjectLeaderMaxLength characters, and a shorter number
        ' stays as it is. The command runs on the module-level conn3.
        sql = "update crm set str_no = " & toSQLstr(Left(customerNo, FortnoxProjectLeaderMaxLength)) & " where id = '" & toSQLint(int_crm) & "' "

        Try
            query = New SqlClient.SqlCommand(sql, conn3)

            Dim updatedRows As Integer = query.ExecuteNonQuery()
            If (updatedRows > 1) Then
                Log.Error("WARNING! externalSyncExportFortnox3Customer: Update on CRM updatedRows = " & updatedRows & " on " & sql)
            End If

            If (updatedRows = 0) Then
                Log.Error("WARNING! externalSyncExportFortnox3Customer: Update on CRM updatedRows = " & updatedRows & " on " & sql)
                Return False
            End If

        Catch ex As Exception
            Log.Error(ex, "Failed update CRM {int_crm} with str_no from customer: {customerNo}", int_crm, customerNo)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Switches on the global config's ResourceType, not on the parameter, and passes the parameter
    ''' on. For example, 73 runs the export queue and 312 runs the all-voucher import. Any value not
    ''' listed does nothing. The new connection in conn is only created here, not opened.
    ''' </summary>
    Public Sub syncHandlerFortnox3(externalSyncConfig As ExternalSyncConfig)
        conn = New SqlClient.SqlConnection(dsn)

        Select Case __global__externalSyncConfig.ResourceType
            Case 66
                InvokeFortnox3ArticleImport(externalSyncConfig)
            Case 67
                InvokeFortnox3CustomerImport(externalSyncConfig)
            Case 68
                InvokeFortnox3InvoiceImport(externalSyncConfig)
            Case 69
                InvokeFortnox3PriceImport(externalSyncConfig)
            Case 70
                InvokeFortnox3PriceListImport(externalSyncConfig)
            Case 71
                InvokeFortnox3SupplierinvoiceImport(externalSyncConfig)
            Case 72
                InvokeFortnox3VoucherImport(externalSyncConfig)
            Case 312
                InvokeFortnox3AllVoucherImport(externalSyncConfig)
            Case 73
                ExportFortnox3(externalSyncConfig)
            Case 74
                InvokeFortnox3MelroroArticleImport(externalSyncConfig)
            Case 76
                InvokeFortnox3SuppliersImport(externalSyncConfig)
            Case 77
                InvokeFortnox3ProfitCentres(externalSyncConfig)
            Case 78
                InvokeFortnox3AccountsImport(externalSyncConfig)
            Case 79
                InvokeFortnox3CurrenciesImport(externalSyncConfig)
            Case 80
                InvokeFortnox3ProjectsImport(externalSyncConfig)
            Case 153
                InvokeFortnox3InvoicePaymentImport(externalSyncConfig)
            Case 154
                InvokeFortnox3SupplierinvoicePaymentImport(externalSyncConfig)
        End Select
    End Sub

    Private Sub ExportFortnox3(externalSyncConfig As ExternalSyncConfig)
        Dim sSQL As String

        ' The heavier select below runs only when the cheaper existence check finds pending work
        ' for the company.
        If (externalSyncToProcessExists(__global__externalSyncConfig.Company.Value)) Then
            Dim typesToCheck As List(Of String) = New List(Of String) From {CStr(0), CStr(1), CStr(2), CStr(3), CStr(4), CStr(8), CStr(20)}

            ' Back-off by attempt count: 0 attempts is picked up at once, 1 after 600 s (10 min),
            ' 2 after 7200 s (2 h) and 3 after 72000 s (20 h). A row with 4 or more attempts is
            ' never selected again. A row that has been tried and has int_noretry set is also left
            ' out.
            sSQL = "select * from external_sync with (nolock) " _
                    & "where time_completed is null " _
                    & "and int_company = " & __global__externalSyncConfig.Company & " " _
                    & "and int_objecttype in (" & Join(typesToCheck.ToArray, ",") & ") " _
                    & "and ( " _
                    & "(isnull(int_attempts, 0) = 0) " _
                    & "or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) " _
                    & "or (isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) " _
                    & "or (isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000) " _
                    & ") " _
                    & "and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) " _
                    & "order by int_company, id"

            query = New SqlClient.SqlCommand(sSQL, conn2)

            ' The reader stays open on conn2 for the whole loop. That is why the per-row updates
            ' below use conn3, since one connection cannot run a second command while a reader is
            ' open on it.
            rs2 = query.ExecuteReader
            Try
            Do While rs2.Read
                ' These are module-level fields, so the attempt-increment SQL and the processing
                ' that follow see the current row.
                id = rs2("id")
                int_attempts = rs2("int_attempts")

                Log.Information("Begin processing external_sync.id: " & id)

                Try
                    If (sync_debug) Then
                        Log.Information("Starting watchdog timer")
                    End If
                    syncStatus = False

                    'Start watchdog timer
                    System.Diagnostics.Stopwatch.StartNew()
                    Dim objectType = rs2("int_objecttype")

                    ' When Parameter12 and Parameter13 are both "2", object type 8 is skipped.
                    ' Continue Do bypasses the attempt increment, so the row stays untouched and
                    ' is selected again on the next run.
                    If (objectType = 8 AndAlso __global__externalSyncConfig.Parameter12 = "2" AndAlso __global__externalSyncConfig.Parameter13 = "2") Then
                        Log.Information("Fortnox skipping update for sync objecttype {objectType} due to syncConfiguration", objectType)
                        Continue Do
                    End If

                    ' Increment sync attempts by one before processing the entry.
                    Dim sql = IncrementSyncAttemptsSql(id)
                    ' The attempt count is raised before processing, so an entry that throws still
                    ' moves into the next back-off window.
                    query = New SqlClient.SqlCommand(sql, conn3)
                    query.ExecuteNonQuery()
                    processEntryFortnox(externalSyncConfig)

                    ' Runs only if processEntryFortnox returned normally. The config then records
                    ' the sync time and the last processed id.
                    query = New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = " & id & " where id = " & __global__externalSyncConfig.Id, conn3)
                    query.ExecuteNonQuery()

                Catch ex As Exception
                    ' The error is caught per row, so one failing entry does not stop the rest of
                    ' the queue.
                    Log.Error(ex, ex.ToString)
                End Try
            Loop

            Finally
            ' Closes the reader even when Read itself throws, which frees conn2 for later use.
            rs2.Close()
            End Try
        End If
    End Sub

    Private Sub SetConnectionCredentials(externalSyncConfig As ExternalSyncConfig)
        Dim fortnoxTokenResult As FortnoxToken = Nothing
        Dim expires As DateTime
        ' OAuth is preferred. The refresh callback captures the company, and passes Parameter1 as
        ' the client id and Parameter2 as the client secret. Without a token row, Parameter2
        ' serves as the access token and Parameter1 as the client secret.
        If TryGetFortnoxOauthToken(externalSyncConfig.Company.GetValueOrDefault(), fortnoxTokenResult, expires) Then
            ConnectionCredentials.UseOauth = True
            ConnectionCredentials.OauthAccessToken = fortnoxTokenResult.AccessToken
            ConnectionCredentials.OauthRefreshToken = fortnoxTokenResult.RefreshToken
            ConnectionCredentials.OauthExpires = expires
            ConnectionCredentials.RefreshToken = Sub() RefreshFortnoxOauthToken(externalSyncConfig.Company.Value, externalSyncConfig.Parameter1, externalSyncConfig.Parameter2)
        Else
            ConnectionCredentials.UseOauth = False
            ConnectionCredentials.AccessToken = externalSyncConfig.Parameter2
            ConnectionCredentials.ClientSecret = externalSyncConfig.Parameter1
        End If
    End Sub

    Private Function TryGetFortnoxOauthToken(companyId As Integer, ByRef fortnoxToken As FortnoxToken, ByRef expires As DateTime) As Boolean
        fortnoxToken = Nothing

        Using conn = New SqlClient.SqlConnection(dsn)
            conn.Open()
            ' Ordering by time_created ascending picks the oldest token row for the company.
            Dim query As New SqlClient.SqlCommand($"SELECT TOP 1 [str_data], [time_modified] FROM [external_sync_token] WHERE int_company = {companyId} AND str_name = 'Fortnox' ORDER BY [time_created]", conn)
            Dim rs = query.ExecuteReader()
            If rs.Read() Then
                Dim str_data = rs.GetString(0)
                Dim time_modified = rs.GetDateTime(1)
                fortnoxToken = JsonConvert.DeserializeObject(Of FortnoxToken)(str_data)
                ' The expiry is the time of the last save plus ExpiresIn, less 120 s of margin.
                ' For example, a row modified at 10:00:00 with ExpiresIn 3600 expires at 10:58:00.
                ' When no row is found, expires is left unchanged and the function returns False.
                expires = time_modified.AddSeconds(fortnoxToken.ExpiresIn - 2 * 60) 'Set time_expires - 2 minutes
            End If
        End Using

        Return fortnoxToken IsNot Nothing
    End Function


    Private Sub RefreshFortnoxOauthToken(companyId As Integer, clientId As String, clientSecret As String)
        Dim content As String = Nothing
        ' Standard OAuth refresh: a POST with Basic authentication built from base64 of
        ' "clientId:clientSecret", and a form body with grant_type=refresh_token and the current
        ' refresh token.
        Using client = New HttpClient, msg = New HttpRequestMessage(HttpMethod.Post, "https://apps.fortnox.se/oauth-v1/token")
            Dim base64authorization = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes($"{clientId}:{clientSecret}"))
            msg.Headers.Add("Authorization", $"Basic {base64authorization}")
            Dim pairs = New List(Of KeyValuePair(Of String, String))
            pairs.Add(New KeyValuePair(Of String, String)("grant_type", "refresh_token"))
            pairs.Add(New KeyValuePair(Of String, String)("refresh_token", ConnectionCredentials.OauthRefreshToken))
            msg.Content = New FormUrlEncodedContent(pairs)

            Using response = client.SendAsync(msg).GetAwaiter.GetResult
                content = response.Content.ReadAsStringAsync.GetAwaiter.GetResult
                If Not response.IsSuccessStatusCode Then
                    Log.Error($"Fortnox refresh token error: {response}", content)
                End If
                ' On failure the body is logged first, then this throws HttpRequestException. In
                ' that case neither the database nor the in-memory credentials are changed.
                response.EnsureSuccessStatusCode()
            End Using
        End Using

        Using conn = New SqlClient.SqlConnection(dsn)
            conn.Open()
            ' Stores the whole JSON response and stamps time_modified, so that
            ' TryGetFortnoxOauthToken can work out the expiry from it later. Every Fortnox token
            ' row for the company is overwritten.
            Dim query As New SqlClient.SqlCommand($"UPDATE [external_sync_token] SET [str_data] = @data, [time_modified] = GetDate() WHERE int_company = {companyId} AND str_name = 'Fortnox'", conn)
            query.Parameters.AddWithValue("@data", content)
            query.ExecuteNonQuery()
        End Using

        Dim fortnoxToken = JsonConvert.DeserializeObject(Of FortnoxToken)(content)
        ConnectionCredentials.OauthAccessToken = fortnoxToken.AccessToken
        ' Unlike the stored-token path, this in-memory expiry has no 2-minute margin.
        ConnectionCredentials.OauthExpires = DateTime.Now.AddSeconds(fortnoxToken.ExpiresIn)
        ConnectionCredentials.OauthRefreshToken = fortnoxToken.RefreshToken
    End Sub

    ''' <summary>
    ''' An unset date (Nothing, that is Date.MinValue) becomes the Unix epoch converted to local
    ''' time. Any other date is moved 5 minutes earlier, so 12:00 becomes 11:55.
    ''' </summary>
    Private Function ModiefiedTolerance(input As Date)
        If input = Nothing Then
            Return New DateTime(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
        Else
            Return input.AddMinutes(-5)
        End If
    End Function

End Module
