Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class GpsServerStartTests
    ''' <summary>
    ''' The GPS server as the program starts it from its gps_* settings: a Queclink unit's message
    ''' sent to the set port becomes a gps row with its position and speed whatever the culture, the
    ''' fix, taken a moment ago, goes on to Zennoto, and the trip summariser turns an ended 18-minute ignition trip into
    ''' a gps_summary, shifted by the time-zone service's offset. A listener stands in for the
    ''' time-zone service and Zennoto (MELRORO_HOSTS, as the start command sets it).
    ''' </summary>
    <Fact>
    Public Sub StartGpsServer_StoresAQueclinkFix_ExportsItToZennoto_AndSummarisesAnEndedTrip()
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If sql Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        Dim posted As New List(Of String)
        ' A TcpListener bound to port 0 gets a free port from the system. It is stopped so that
        ' the HttpListener can take the same port.
        Dim web As New HttpListener(), free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim webUrl = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        web.Prefixes.Add(webUrl)
        web.Start()
        ' Serves requests until the listener stops; then GetContext throws and the loop ends. Only
        ' POST bodies are recorded. Paths ending in utc-offset are answered with an offset of 3600
        ' seconds, and every other path with a success code.
        Dim serve = New Thread(Sub()
                                   While web.IsListening
                                       Dim c As HttpListenerContext
                                       Try
                                           c = web.GetContext()
                                       Catch closed As HttpListenerException
                                           Exit While
                                       End Try
                                       Dim body = New IO.StreamReader(c.Request.InputStream).ReadToEnd()
                                       SyncLock posted
                                           If c.Request.HttpMethod = "POST" Then posted.Add(c.Request.Url.AbsolutePath & " " & body)
                                       End SyncLock
                                       Dim answer = Encoding.UTF8.GetBytes(If(c.Request.Url.AbsolutePath.EndsWith("utc-offset"), "{""offset"":3600}", "{""code"":""SUCCESS""}"))
                                       c.Response.OutputStream.Write(answer, 0, answer.Length)
                                       c.Response.Close()
                                   End While
                               End Sub) With {.IsBackground = True}
        serve.Start()
        ' Both hostnames the program calls are pointed at the local listener.
        Environment.SetEnvironmentVariable("MELRORO_HOSTS", "admin.gps-timezone.example=" & webUrl & ",datayard.zennoto.se=" & webUrl)
        ' A second free port, found the same way, becomes the GPS server's port.
        free = New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()

        ' Two digits, nine random digits and four fixed digits make a fifteen-digit id unique to
        ' this run.
        Dim imei = "86" & New Random().Next(100000000, 999999999) & "1234", van, car As Integer
        ' start is the top of the UTC hour two hours back, so the trip at minutes 0 to 18 and the
        ' stop at minute 21 all lie in the past.
        Dim start = Date.UtcNow.AddHours(-2).Date.AddHours(Date.UtcNow.AddHours(-2).Hour)
        Dim fixTime = Date.UtcNow
        ' The message carries the time only to the second, so sub-second ticks are removed for the
        ' stored timestamp to equal fixTime.
        fixTime = fixTime.AddTicks(-(fixTime.Ticks Mod TimeSpan.TicksPerSecond))
        Using connection As New SqlConnection(sql)
            connection.Open()
            ' Deletes earlier port and export settings so the inserts below do not add second
            ' rows.
            Run(connection, "delete from meta_setting where str_property in ('gps_port', 'gps_exportcoords')")
            Run(connection, "insert into meta_setting (str_property, str_value) values ('gps_port', @p0), ('gps_exportcoords', '1')", CStr(port))
            Run(connection, "insert into gpsunit (str_imei, int_deleted) values (@p0, 0)", imei)
            ' The van is tied to the new unit and receives the live fix. The car has no unit and
            ' gets only the inserted history.
            van = CInt(Run(connection, "insert into vehicle (str_name, int_gpsunit, int_deleted) select 'van', id, 0 from gpsunit where str_imei = @p0; select scope_identity()", imei))
            car = CInt(Run(connection, "insert into vehicle (str_name, int_deleted) values ('car', 0); select scope_identity()"))
            ' Ignition on, off (the stop before the trip), on for 18 minutes along a straight line, off.
            Dim points = {(-40, 59.3, 18.0, 2), (-35, 59.3, 18.0, 0)}.Concat(Enumerable.Range(0, 10).Select(Function(i) (2 * i, 59.3293 + i / 9 * 0.0707, 18.0686 + i / 9 * 0.1314, 2))).Concat({(21, 59.4, 18.2, 0)})
            For Each p In points
                ' Every point is stored unprocessed for the car, with heading 45 and speed 60, at
                ' start plus its minute offset.
                Run(connection, "insert into gps (int_resourcetype, int_resource, time_timestamp, dec_latitude, dec_longitude, dec_heading, dec_speed, int_flags, int_processed) values (5, @p0, @p1, @p2, @p3, 45, 60, @p4, 0)", car, start.AddMinutes(p.Item1), p.Item2, p.Item3, p.Item4)
            Next
            dsn = sql
            ' Loads the configuration, including gps_port, with dsn set first.
            ReadSystemConfiguration(connection)
        End Using

        Dim server = StartGpsServer(New CultureInfo("sv-SE", False))
        Try
            ' The server's thread opens the port a moment after the start.
            Dim device As TcpClient = Nothing
            ' Up to 50 tries 100 ms apart give the server about five seconds to start listening.
            For i = 1 To 50
                Try
                    device = New TcpClient("127.0.0.1", port)
                    Exit For
                Catch refused As SocketException
                    Thread.Sleep(100)
                End Try
            Next
            ' Closing the client after the write ends the device's connection.
            Using device
                Dim message = Encoding.ASCII.GetBytes("+RESP:GTNMR,300400," & imei & ",GV300,0,1,1,0,12.5,0,1,45.5,0,59.334591,18.063240," & fixTime.ToString("yyyyMMddHHmmss") & ",0240$")
                device.GetStream().Write(message, 0, message.Length)
            End Using
            Dim summary As Object() = Nothing, fix As Object() = Nothing
            ' Polls every 500 ms, for up to 30 seconds, until the fix, the summary and a post
            ' naming the van all exist.
            For i = 1 To 60
                Thread.Sleep(500)
                fix = Row(sql, "select time_timestamp, dec_latitude, dec_longitude, dec_speed, int_flags from gps where int_resourcetype = 5 and int_resource = " & van)
                summary = Row(sql, "select time_start, time_local_start, dec_distance, str_duration from gps_summary where int_resourcetype = 5 and int_resource = " & car)
                If fix IsNot Nothing AndAlso summary IsNot Nothing AndAlso posted.Any(Function(x) x.Contains("""vehicleId"":""" & van & """")) Then Exit For
            Next
            ' The timestamp is compared as read and the other values as decimals, so the sent
            ' 59.334591 is expected as 59.33459.
            Assert.Equal({fixTime, 59.33459D, 18.06324D, 45.5D, 128D}, fix.Select(Function(x, i) If(i = 0, x, CObj(CDec(x)))))
            ' The post to the save path keeps all six decimals of the latitude.
            Assert.Contains(posted, Function(x) x.StartsWith("/datayard/api/data/save/") AndAlso x.Contains("""latitude"":59.334591") AndAlso x.Contains("""vehicleId"":""" & van & """"))
            Assert.Equal(start, CDate(summary(0)))
            ' The 3600-second offset from the time-zone reply puts the local start one hour after
            ' the UTC start.
            Assert.Equal(start.AddHours(1), CDate(summary(1)))
            ' The ten points run in a straight line from 59.3293, 18.0686 to 59.4, 18.2, about
            ' 10.83 km along a great circle. The final stop point adds nothing because it equals
            ' the last point.
            Assert.Equal(10.83D, Math.Round(CDec(summary(2)), 2))
            ' The trip runs from the first ignition-on point at minute 0 to the last at minute 18.
            Assert.Equal("00:18:00", summary(3))
        Finally
            ' Both servers are stopped even when an assertion fails. Stopping the listener ends
            ' the serve thread.
            server.StopServer()
            web.Stop()
        End Try
    End Sub

    Private Shared Function Run(connection As SqlConnection, text As String, ParamArray values() As Object) As Object
        Dim cmd As New SqlCommand(text, connection)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Opens a new connection on each call, so every poll sees the current state. Returns Nothing
    ''' while no row matches.
    ''' </summary>
    Private Shared Function Row(sql As String, text As String) As Object()
        Using connection As New SqlConnection(sql)
            connection.Open()
            Using reader = New SqlCommand(text, connection).ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                Return values
            End Using
        End Using
    End Function
End Class
