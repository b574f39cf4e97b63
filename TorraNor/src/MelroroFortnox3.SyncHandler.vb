' Runs one Fortnox sync job, chosen by the resource type of the global sync config, and handles
' the export of pending external_sync rows to Fortnox. The export loop reads queued rows on conn2
' while it runs its updates on conn3, raises each row's attempt counter, then hands the row to
' processEntryFortnox through module-level variables such as id. The credential routines set up
' the shared ConnectionCredentials. They use an OAuth token stored in external_sync_token when one
' exists and otherwise fall back to the keys in the config's parameters; a refresh callback writes
' each renewed token back to the database.
Imports System.Net.Http
Imports System.Text
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Model
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.__ExternalSync
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Xml.Serialization
Imports System.Net
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Melroro.BO
Imports Melroro.Tools.Pdf
Imports ZalsaLio.Core.Infrastructure
Imports Entities = ZalsaLio.EntityFramework.Entities
Imports Serilog
Imports Directory = Melroro.BO.Directory
Imports File = System.IO.File

Partial Module MelroroFortnox3
    ''' <summary>
    ''' Dispatches on __global__externalSyncConfig.ResourceType rather than on the argument, but
    ''' passes the argument on to the chosen handler. A resource type not listed here falls through
    ''' with nothing done.
    ''' </summary>
    Public Sub syncHandlerFortnox3(externalSyncConfig As ExternalSyncConfig)
        ' Creates a new, unopened connection in the shared conn variable before any handler runs.
        conn = New SqlConnection(dsn)
        Select Case __global__externalSyncConfig.ResourceType
            Case __ExternalSync.ResourceType.Fortnox3ArticleImport
                InvokeFortnox3ArticleImport(externalSyncConfig)
            Case __ExternalSync.ResourceType.Fortnox3CustomerImport
                InvokeFortnox3CustomerImport(externalSyncConfig)
            Case __ExternalSync.ResourceType.Fortnox3InvoiceImport
                InvokeFortnox3InvoiceImport(externalSyncConfig)
            Case __ExternalSync.ResourceType.Fortnox3PriceImport
                InvokeFortnox3PriceImport(externalSyncConfig)
            Case __ExternalSync.ResourceType.Fortnox3PriceListImport
                InvokeFortnox3PriceListImport(externalSyncConfig)
            Case __ExternalSync.ResourceType.Fortnox3SupplierinvoiceImport
                InvokeFortnox3SupplierinvoiceImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3VoucherImport
                InvokeFortnox3VoucherImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3AllVoucherImport
                InvokeFortnox3AllVoucherImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3VoucherExport
                ExportFortnox3(externalSyncConfig)

            ' This resource type is routed to the Rekyl article import, not to the plain article
            ' import above.
            Case __ExternalSync.ResourceType.Fortnox3MelroroArticleImport
                InvokeFortnox3RekylArticleImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3SuppliersImport
                InvokeFortnox3SuppliersImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3ProfitCentresImport
                InvokeFortnox3ProfitCentres(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3AccountsImport
                InvokeFortnox3AccountsImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3CurrenciesImport
                InvokeFortnox3CurrenciesImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3ProjectsImport
                InvokeFortnox3ProjectsImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3InvoicePaymentImport
                InvokeFortnox3InvoicePaymentImport(externalSyncConfig)

            Case __ExternalSync.ResourceType.Fortnox3SupplierinvoicePaymentImport
                InvokeFortnox3SupplierinvoicePaymentImport(externalSyncConfig)
        End Select
    End Sub

    Private Sub ExportFortnox3(externalSyncConfig As ExternalSyncConfig)

        ' Returns early when the company has nothing queued, so the larger query below is skipped.
        If Not externalSyncToProcessExists(__global__externalSyncConfig.Company) Then
            Return
        End If




        ' Process each entry in external_sync


        Dim intObjecttypes As New List(Of String) From {
            CInt(__ExternalSync.ObjectType.Invoice),
            CInt(__ExternalSync.ObjectType.Customer),
            CInt(__ExternalSync.ObjectType.CreditInvoice),
            CInt(__ExternalSync.ObjectType.Voucher),
            CInt(__ExternalSync.ObjectType.InvoicePayment),
            CInt(__ExternalSync.ObjectType.Supplierinvoice),
            CInt(__ExternalSync.ObjectType.SupplierinvoicePayment)}

        ' Selects uncompleted rows of the listed object types with a back-off on the attempt count
        ' (null counts as 0). Attempt 0 runs at once, 1 waits over 600 s, 2 over 7200 s, and 3
        ' over 72000 s after time_executed; rows with 4 or more attempts are never selected. Rows
        ' with int_noretry set are picked up only while their attempt count is still 0. Rows are
        ' taken in order of company and then id.
        query = New SqlCommand(
            "select * from external_sync with (nolock) where time_completed is null and int_company = " &
            __global__externalSyncConfig.Company & " and int_objecttype in (" & Join(intObjecttypes.ToArray(), ",") &
            ") and ( (isnull(int_attempts, 0) = 0) or (isnull(int_attempts, 0) = 1 and " &
            "datediff(second,time_executed, getdate()) > 600) or (isnull(int_attempts, 0) = 2 and " &
            "datediff(second,time_executed, getdate()) > 7200) or (isnull(int_attempts, 0) = 3 and " &
            "datediff(second,time_executed, getdate()) > 72000) ) and (isnull(int_attempts, 0) = 0 or " &
            "isnull(int_noretry, 0) = 0) order by int_company, id",
            conn2)

        ' The reader keeps conn2 busy until it is closed, so every update inside the loop goes
        ' through conn3.
        rs2 = query.ExecuteReader()
        Try
        Do While rs2.Read()

            ' id and int_attempts are shared module-level variables, not locals, so later calls in
            ' this iteration see the current row's values.
            id = rs2.Item("id")

            int_attempts = rs2.Item("int_attempts")
            Log.Information("Begin processing external_sync.id: " & id)

            Try
                If sync_debug Then
                    Log.Information("Starting watchdog timer")
                End If
                ' syncStatus is reset for each row so that a value from the previous row does not
                ' carry over.
                syncStatus = False
                Dim watchdog As Stopwatch = Stopwatch.StartNew()

                Dim objectType = rs2.Item("int_objecttype")
                ' ObjectType.Supplierinvoice (8, the timereports of processEntryFortnox) is skipped
                ' when Parameter12 and Parameter13 are both "2".
                ' Continue Do runs before the attempt counter is raised, so such entries stay
                ' pending and are picked up again on every run.
                If objectType = CInt(__ExternalSync.ObjectType.Supplierinvoice) AndAlso
                    __global__externalSyncConfig.Parameter12 = "2" AndAlso
                    __global__externalSyncConfig.Parameter13 = "2" Then
                    Log.Information("Fortnox skipping update for sync objecttype {objectType} due " & _
                                    "to syncConfiguration", objectType)
                    Continue Do
                End If

                ' The attempt is counted before processing, so a row whose processing throws still
                ' moves to the next back-off step on later runs.
                Dim incrementAttemptsSql As String = IncrementSyncAttemptsSql(id)
                query = New SqlCommand(incrementAttemptsSql, conn3)
                query.ExecuteNonQuery()

                ' Receives only the config; it learns which row to handle from the module-level
                ' state set above.
                processEntryFortnox(externalSyncConfig)

                ' Update config
                query = New SqlCommand(
                    "update external_sync_config set time_sync = getdate(), str_synckey = " & id &
                    " where id = " & __global__externalSyncConfig.Id,
                    conn3)
                ' Records the last processed id in str_synckey and stamps time_sync; this runs
                ' only if processEntryFortnox did not throw.
                query.ExecuteNonQuery()
            Catch ex As Exception
                ' The exception is logged and swallowed, so one failing row does not stop the rest
                ' of the queue.
                Log.Error(ex, ex.ToString())
            End Try
        Loop

        Finally
        ' Closes the reader even when the loop itself fails, which frees conn2 for other work.
        rs2.Close()
        End Try
    End Sub


    Private Sub SetConnectionCredentials(externalSyncConfig As __ExternalSync.ExternalSyncConfig)
        Dim fortnoxToken As FortnoxToken = Nothing
        Dim expires As Date
        ' An OAuth token stored for the company takes priority over the keys held in the config.
        If TryGetFortnoxOauthToken(externalSyncConfig.Company.GetValueOrDefault(), fortnoxToken, expires) Then
            ConnectionCredentials.UseOauth = True
            ConnectionCredentials.OauthAccessToken = fortnoxToken.AccessToken
            ConnectionCredentials.OauthRefreshToken = fortnoxToken.RefreshToken
            ConnectionCredentials.OauthExpires = expires
            ' The refresh callback captures this config and passes Parameter1 as the client id and
            ' Parameter2 as the client secret. In the non-OAuth branch below, the same two
            ' parameters serve as client secret and access token instead.
            ConnectionCredentials.RefreshToken = Sub() RefreshFortnoxOauthToken(
                externalSyncConfig.Company, externalSyncConfig.Parameter1, externalSyncConfig.Parameter2)
        Else
            ConnectionCredentials.UseOauth = False
            ConnectionCredentials.AccessToken = externalSyncConfig.Parameter2
            ConnectionCredentials.ClientSecret = externalSyncConfig.Parameter1
        End If
    End Sub

    Private Function TryGetFortnoxOauthToken(companyId As Integer, ByRef fortnoxToken As FortnoxToken,
                                              ByRef expires As Date) As Boolean
        ' Cleared first, so the method returns False when no row is found; in that case expires is
        ' left unchanged.
        fortnoxToken = Nothing

        Using conn As New SqlConnection(dsn)
            conn.Open()

            Dim oReader As SqlDataReader
            ' With TOP 1 and an ascending sort on time_created, the oldest Fortnox token row for
            ' the company is read.
            Dim query = New SqlCommand(
                    $"SELECT TOP 1 [str_data], [time_modified] " &
                    $"FROM [external_sync_token] " &
                    $"WHERE int_company = {companyId} AND str_name = 'Fortnox' " &
                    $"ORDER BY [time_created]",
                    conn)
            oReader = query.ExecuteReader()
            If oReader.Read() Then
                Dim tokenData As String = oReader.GetString(0)
                Dim timeModified As Date = oReader.GetDateTime(1)

                fortnoxToken = JsonConvert.DeserializeObject(Of FortnoxToken)(tokenData)
                ' Treats the token as expiring 120 s early. For example, time_modified 10:00:00
                ' with ExpiresIn 3600 gives 10:58:00.
                expires = timeModified.AddSeconds(fortnoxToken.ExpiresIn - 120)
            End If
        End Using
        Return fortnoxToken IsNot Nothing
    End Function

    ''' <summary>
    ''' Reads the current refresh token from ConnectionCredentials, so SetConnectionCredentials must
    ''' have loaded it first.
    ''' </summary>
    Private Sub RefreshFortnoxOauthToken(companyId As Integer, clientId As String, clientSecret As String)
        Dim tokenData As String
        Using client As New HttpClient
        Using request As New HttpRequestMessage(HttpMethod.Post, "https://apps.fortnox.se/oauth-v1/token")
        ' This is the standard OAuth2 client authentication: Base64 of "clientId:clientSecret"
        ' sent as a Basic Authorization header.
        Dim base64Auth As String = Convert.ToBase64String(
            Encoding.UTF8.GetBytes($"{clientId}:{clientSecret}"))


        request.Headers.Add("Authorization", $"Basic {base64Auth}")

        Dim requestContent As New List(Of KeyValuePair(Of String, String))
        requestContent.Add(New KeyValuePair(Of String, String)("grant_type", "refresh_token"))
        requestContent.Add(New KeyValuePair(Of String, String)("refresh_token", ConnectionCredentials.OauthRefreshToken))

        request.Content = New FormUrlEncodedContent(requestContent)
        ' The async calls are blocked on with GetAwaiter().GetResult() so the method stays
        ' synchronous.
        Using response = client.SendAsync(request).GetAwaiter().GetResult()
        tokenData = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

        If Not response.IsSuccessStatusCode Then
            ' The response body is logged before EnsureSuccessStatusCode throws. On failure,
            ' neither the database nor the credentials are changed.
            Log.Error($"Fortnox refresh token error: {response}", tokenData)
        End If
        response.EnsureSuccessStatusCode()
        End Using
        End Using
        End Using

        ' Update token in database
        Using conn = New SqlConnection(dsn)
            conn.Open()

            ' Overwrites every Fortnox token row for the company and resets time_modified, which
            ' TryGetFortnoxOauthToken later uses to compute the expiry.
            Dim query = New SqlCommand(
                "UPDATE [external_sync_token] " &
                "SET [str_data] = @data, [time_modified] = GetDate() " &
                "WHERE int_company = @company AND str_name = 'Fortnox'",
                conn)
            query.Parameters.AddWithValue("@data", tokenData)
            query.Parameters.AddWithValue("@company", companyId)
            query.ExecuteNonQuery()
        End Using

        ' Set credentials
        Dim fortnoxToken As FortnoxToken = JsonConvert.DeserializeObject(Of FortnoxToken)(tokenData)
        ConnectionCredentials.OauthAccessToken = fortnoxToken.AccessToken
        ' Unlike TryGetFortnoxOauthToken, this expiry does not subtract the 120 s margin.
        ConnectionCredentials.OauthExpires = DateTime.Now.AddSeconds(fortnoxToken.ExpiresIn)
        ConnectionCredentials.OauthRefreshToken = fortnoxToken.RefreshToken
    End Sub


#Region "Fortnox Refresh Token Class"
    ''' <summary>
    ''' Has no As clause, so it returns Object.
    ''' </summary>
    Private Function ModiefiedTolerance(input As Date)
        Dim valid_modified As Object
        If input = Date.MinValue Then
            ' A missing date becomes midnight on 1970-01-01 converted to local time; the
            ' unspecified-kind value is treated as UTC, so the result shifts by the local offset.
            valid_modified = New DateTime(1970, 1, 1, 0, 0, 0, 0).ToLocalTime
        Else
            ' Otherwise moves the date 5 minutes earlier, so 12:00 becomes 11:55.
            valid_modified = input.AddMinutes(-5)
        End If
        Return valid_modified
    End Function
#End Region
End Module
