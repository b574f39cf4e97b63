' Runs as a Windows Forms host that starts long-running service threads and ends the process on
' shutdown. On load it sets the sv-SE culture, reads the ini file and system configuration, opens
' the database and builds the dependency-injection host. It then starts an hourly IP registration,
' group-only work loops, a sync handler and a remote-command poller. These threads read shared
' values such as dsn, systemid, int_group and the API addresses, so those must be set before the
' threads start. Closing the form or pressing Avsluta stops the sync thread and the GPS server,
' then ends the process.
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Globalization
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Data.Entity.Core.EntityClient
Imports System.Web
Imports Microsoft.Extensions.DependencyInjection
Imports ZalsaLio.Container
Imports ZalsaLio.InvokeSync
Imports ZalsaLio.Core.Types.Extensions.String.ToKeyValuePair
Imports ZalsaLio.Core.SharedKernel.Exceptions
Imports ZalsaLio.Core.SharedKernel.BackgroundWorker
Imports System.Net.Http
Imports Serilog
Imports ZalsaLio.Core.SharedKernel.ExternalSync
Imports ZalsaLio.Core.Services.ExternalSyncConfig
Imports ZalsaLio.EntityFramework.SqlServerTypes

''' <summary>
''' Holds one item of the JSON array returned by the remote-command endpoint; only Id and
''' CommandType are read here.
''' </summary>
Friend Class RemoteCommand
    Public Property Id As Integer
    Public Property SystemId As String
    Public Property Group As Integer
    Public Property CommandType As Integer
    Public Property Created As DateTime
    Public Property Executed
End Class
Public Class TorraNor
    ''' <summary>
    ''' Kept so that shutdown can abort and join the sync thread; it stays Nothing if load failed
    ''' before the thread was created.
    ''' </summary>
    Dim melroroSyncServiceThread As Thread
    ''' <summary>
    ''' Set only for group 1 with a positive gps_port, so shutdown checks it for Nothing before
    ''' stopping it.
    ''' </summary>
    Dim gpsServer As ZalsaLio.rekylgpsserver
    Private Sub TorraNor_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing the window runs the same shutdown as the button: flush the log, stop the sync
        ' thread and the GPS server, close Adk, end the process.
        Avsluta_Click(Nothing, Nothing)
    End Sub
    Private Sub TorraNor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Installed first so that failures before the host exists are still logged; it is replaced
        ' by the host's ILogger once the host is built.
        Log.Logger = CreateStartupLogger()
        Try
            SqlProviderServicesUtility.SetSqlServerTypesAssemblyName(AppDomain.CurrentDomain.BaseDirectory)
            ' Passing False ignores user overrides of the regional settings. Each later thread is
            ' given this culture explicitly, because a new thread does not take it from this one.
            Dim myCulture As CultureInfo = New CultureInfo("sv-SE", False)
            Thread.CurrentThread.CurrentCulture = myCulture
            Thread.CurrentThread.CurrentUICulture = myCulture

            Me.Text = "TorraNor " & zalsaLioVersion
            ' Without the ini file, a message is shown and End stops the process before the
            ' database or any thread is touched.
            If Not System.IO.File.Exists(PROGRAM_FOLDER & "melroro.ini") Then
                MsgBox("Inställningsfil saknas, kontakta support.")
                End
            End If
            ReadMelroroIniFile()

            Dim conn As SqlConnection = EnsureDbConnection()
            Dim host = Startup.Create(zalsaLioVersion)
            Log.Logger = host.Services.GetService(Of ILogger)()
            Log.Information("Service " & zalsaLioVersion & " started.")
            ' For example, dsn "Server=a;Password=b" finds "password" at position 10, so Mid keeps
            ' the first 9 characters, "Server=a;". The match ignores case, and an open connection
            ' then replaces the value with its database name.
            dbname = dsn
            If InStr(LCase(dbname), "password") > 0 Then
                dbname = Mid(dbname, 1, (InStr(LCase(dbname), "password") - 1))
            End If
            If conn.State = ConnectionState.Open Then
                dbname = conn.Database
            End If
            ReadSystemConfiguration(conn)
            ' Started once api_central is read from the database.
            StartRegisterServiceIpThread(myCulture)

            ' This runs before the systemid check. With an empty systemid, statuses are still
            ' reset and the IP thread still runs, but the exception skips the folders and every
            ' other thread.
            ResetSyncStatusesInGroup(conn, int_group)

            If systemid = "" Then
                Throw New Exception("SystemId is not set. Exiting.")
            End If
            Log.Information("Systemid: " & systemid)

            If Not System.IO.Directory.Exists(UPLOAD_FOLDER) Then
                System.IO.Directory.CreateDirectory(UPLOAD_FOLDER)
            End If
            If Not System.IO.Directory.Exists(DOWNLOAD_FOLDER) Then
                System.IO.Directory.CreateDirectory(DOWNLOAD_FOLDER)
            End If
            If Not System.IO.Directory.Exists(TEMP_FOLDER) Then
                System.IO.Directory.CreateDirectory(TEMP_FOLDER)
            End If

            Log.Information("Running as group: " & int_group)
            ' Only group 1 runs the report, PDF merge, zip and cleaner loops, the GPS server and
            ' the background workers. The sync thread and the command poller start for every
            ' group.
            If int_group = 1 Then
                Log.Information("Start threads")
                Dim ctReport = New Thread(AddressOf reportmainloop) With {
                    .Priority = ThreadPriority.Lowest,
                    .CurrentCulture = myCulture,
                    .CurrentUICulture = myCulture,
                    .IsBackground = True
                }
                ctReport.Start()
                Log.Information("Started reportloop")
                Dim cPdfMerge As New Thread(AddressOf pdfmergemainloop) With {
                    .Priority = ThreadPriority.Normal,
                    .CurrentCulture = myCulture,
                    .CurrentUICulture = myCulture,
                    .IsBackground = True
                }
                cPdfMerge.Start()
                Log.Information("Started pdfmergeloop")
                Dim ctZipHandler As New Thread(AddressOf zipmainloop) With {
                    .Priority = ThreadPriority.Normal,
                    .CurrentCulture = myCulture,
                    .CurrentUICulture = myCulture,
                    .IsBackground = True
                }
                ctZipHandler.Start()
                Log.Information("Started zipmainloop")
                Dim ct_cleaner As New Thread(AddressOf cleanermainloop) With {
                    .Priority = ThreadPriority.Normal,
                    .CurrentCulture = myCulture,
                    .CurrentUICulture = myCulture,
                    .IsBackground = True
                }
                ct_cleaner.Start()
                Log.Information("Started cleanermainloop")
                ' The GPS server (ZalsaLio's rekylgpsserver) when a port is set.
                If gps_port > 0 Then gpsServer = StartGpsServer(myCulture)

                ' Run Background workers 
                ZalsaLio.ExternalSync.Postmark.Startup.Run(dsn)
                host.Services.GetService(Of IBackgroundWorkerStartup).StartAll()
            End If
            melroroSyncServiceThread = New Thread(
                Sub(thread As Object)
                    TryStartSyncHandler(host)
                End Sub
            ) With {
                .Priority = ThreadPriority.Lowest,
                .CurrentCulture = myCulture,
                .CurrentUICulture = myCulture,
                .IsBackground = True
            }
            melroroSyncServiceThread.Start()

            StartRemoteCommandThread(myCulture)
        Catch ex As Exception
            ' Any exception from the steps above is only logged here; the form stays open and
            ' threads already started keep running.
            Log.Error(ex, "Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves three services from the host's container and passes them to syncHandler, which runs
    ''' on this thread. Failures are logged as fatal and rethrown rather than swallowed.
    ''' </summary>
    Private Sub TryStartSyncHandler(host As Startup)
        Try
            Dim externalSyncStrategy = host.Services.GetService(Of IExternalSyncStrategy)(
            )
            Dim externalSyncConfigService = host.Services.GetService(Of IExternalSyncConfigService)(
            )
            Dim httpInvokeSync = host.Services.GetService(Of IHttpInvokeSyncFactory)().Create(
            )

            syncHandler(externalSyncStrategy, externalSyncConfigService, httpInvokeSync)
        Catch ex As Exception
            Log.Fatal(ex, ex.Message)
            Throw
        End Try
    End Sub

    Private Sub StartRegisterServiceIpThread(myCulture As CultureInfo)
        Dim t = New Thread(AddressOf RegisterSyncIp) With {
            .CurrentUICulture = myCulture,
            .CurrentCulture = myCulture,
            .Priority = ThreadPriority.Lowest,
            .IsBackground = True
        }
        t.Start()
    End Sub

    Private Sub StartRemoteCommandThread(myCulture As CultureInfo)
        Dim t = New Thread(AddressOf StartRemoteCommandHandler) With {
            .CurrentUICulture = myCulture,
            .CurrentCulture = myCulture,
            .Priority = ThreadPriority.Lowest,
            .IsBackground = True
        }
        t.Start()
    End Sub

    ''' <summary>
    ''' Registers this service with the central API once an hour. The Data Source and Initial
    ''' Catalog values from dsn are URL-encoded so that separators in them can't break the query. A
    ''' failed request is logged and retried at the next round, and the WebClient is disposed each
    ''' round.
    ''' </summary>
    Sub RegisterSyncIp()
        Dim sqlconnectionKeyValuePair = dsn.ToKeyValuePair(";")
        Do While True
            Dim todos As New Dictionary(Of String, String) From {
                 {"todo", "insertserviceip"},
                 {"sqlserver", HttpUtility.UrlEncode(sqlconnectionKeyValuePair("Data Source"))},
                 {"database", HttpUtility.UrlEncode(sqlconnectionKeyValuePair("Initial Catalog"))},
                 {"sharedsecret", "<shared-secret>"}
                }
            Dim url As String = api_central & "?" & Join(todos.Select(Function(item) item.Key + "=" + item.Value).ToArray(), "&") & "&group=" & int_group
            Dim webclient As Net.WebClient = New Net.WebClient
            AddCentralSecret(webclient.Headers)
            Try
                webclient.DownloadString(url)
            Catch ex As Exception
                Log.Error(ex, "ERROR - registerServiceIp: " & ex.Message)
            End Try
            webclient.Dispose()
            Thread.Sleep(TimeSpan.FromMinutes(60))
        Loop
    End Sub
    ''' <summary>
    ''' Polls the admin API every two minutes for unexecuted commands of this systemid and group,
    ''' reusing one HttpClient with fixed headers. Each command is posted as executed before it is
    ''' acted on. CommandType 1 throws CriticalApplicationException, which the first Catch rethrows,
    ''' so it leaves the loop. Every other error is logged and polling continues.
    ''' </summary>
    Private Async Sub StartRemoteCommandHandler()
        Dim httpClient As New System.Net.Http.HttpClient()
        Dim uri = New Uri($"{api_admin}api/melroro-service/remote-commands?SystemId={systemid}&Group={int_group}&IsExecuted=false")
        httpClient.DefaultRequestHeaders.Add("Authorization", "Basic <credentials>")
        httpClient.DefaultRequestHeaders.Add("Accept", "application/json")

        Do
            Try
                Dim response = Await httpClient.GetAsync(uri)

                response.EnsureSuccessStatusCode()

                Dim body = Await response.Content.ReadAsStringAsync()
                Dim remoteCommands As IEnumerable(Of RemoteCommand) = JsonConvert.DeserializeObject(Of IEnumerable(Of RemoteCommand))(body)
                For Each remoteCommand In remoteCommands
                    Dim request = New System.Net.Http.HttpRequestMessage()
                    request.Method = HttpMethod.Post
                    request.RequestUri = New Uri($"{api_admin}api/melroro-service/remote-commands/{remoteCommand.Id}/executed")
                    Await httpClient.SendAsync(request)

                    ' Let's just have this as suicide for now.
                    If remoteCommand.CommandType = 1 Then
                        Log.Information("Suicide remote command received")
                        Throw New CriticalApplicationException("Suicide remote command received")
                    End If
                Next

            Catch ex As CriticalApplicationException
                Throw
            Catch ex As Exception
                Log.Error(ex, "ERROR - Remote Command: " & ex.Message)
            End Try
            Thread.Sleep(TimeSpan.FromMinutes(2))
        Loop

    End Sub
    ''' <summary>
    ''' The log is closed first and the form is disabled so it can't be clicked again. Then the sync
    ''' thread is aborted and awaited, the GPS server stopped and Adk closed with errors ignored.
    ''' End then terminates the process along with its background threads.
    ''' </summary>
    Private Sub Avsluta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avsluta.Click
        Log.CloseAndFlush()
        Avsluta.Visible = False
        labelClosing.Visible = True
        Me.Enabled = False
        If melroroSyncServiceThread IsNot Nothing Then
            ' Abort raises ThreadAbortException in the sync thread, and Join waits until that
            ' thread has unwound.
            melroroSyncServiceThread.Abort()
            melroroSyncServiceThread.Join()
        End If
        If gpsServer IsNot Nothing Then gpsServer.StopServer()
        Try
            AdkNet4Wrapper.Api.AdkClose()
        Catch ex As Exception
            'pass
        End Try
        End
    End Sub


End Class
