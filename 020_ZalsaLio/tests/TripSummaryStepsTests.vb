Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit
Imports ZalsaLio

' The summariser deletes gps rows older than 120 days, such as the GPS server test's, so the two run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TripSummaryStepsTests
    ''' <summary>
    ''' The trip summariser's stored summary of a vehicle with a Norwegian price list and an active
    ''' loan: the loan's salesman, one passage with its charge per toll station the fee service
    ''' answers for the trip's points (its waypoint at the station's position), and the summary's
    ''' dec_charge. A listener stands in for the fee and time-zone services (MELRORO_HOSTS, as the
    ''' start command sets it).
    ''' </summary>
    <Fact>
    Public Sub AddressLookup_GivesTheStoredSummaryTheLoansSalesmanAndItsTollPassagesAndCharge()
        Dim dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If dsn Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        Dim start = Date.UtcNow.AddHours(-2).Date.AddHours(Date.UtcNow.AddHours(-2).Hour)
        Dim stations = "{""Tur"":[{""AvgiftsPunkter"":[" & String.Join(",", {("Bom A", 30, 4), ("Bom B", 45, 12)}.Select(Function(s) "{""Navn"":""" & s.Item1 & """,""Ring_id"":""R1"",""Latitude"":""59.33"",""Longitude"":""18.07"",""Timesregel"":false,""Mndtak"":""0"",""Passeringstid_Est"":""" & start.AddMinutes(s.Item3).ToString("yyyyMMdd_HHmm") & """,""Avgifter"":[{""Pris"":" & s.Item2 & "}]}")) & "]}]}"
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim webUrl = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        Dim web As New HttpListener()
        web.Prefixes.Add(webUrl)
        web.Start()
        Dim serve As New Thread(Sub()
                            While web.IsListening
                                Try
                                    Dim c = web.GetContext()
                                    Dim answer = Encoding.UTF8.GetBytes(If(c.Request.Url.AbsolutePath.EndsWith("utc-offset"), "{""offset"":3600}", stations))
                                    c.Response.OutputStream.Write(answer, 0, answer.Length)
                                    c.Response.Close()
                                Catch closed As HttpListenerException
                                End Try
                            End While
                        End Sub) With {.IsBackground = True}
        serve.Start()
        Environment.SetEnvironmentVariable("MELRORO_HOSTS", "admin.gps-timezone.example=" & webUrl & ",dibkunnskapapi.azure-api.net=" & webUrl)

        Dim car As Integer
        Using connection As New SqlConnection(dsn)
            connection.Open()
            car = CInt(New SqlCommand("insert into vehicle (str_name, int_deleted, int_gps_fee_pricelist_norway) values ('toll car', 0, 24); select scope_identity()", connection).ExecuteScalar())
            Dim loan As New SqlCommand("insert into resourceloan (int_salesman, int_resourcetype, int_resource, time_start_utc, time_created) values (7, 5, @car, @from, @from)", connection)
            loan.Parameters.AddWithValue("@car", car)
            loan.Parameters.AddWithValue("@from", start.AddDays(-1))
            loan.ExecuteNonQuery()
            ' Ignition on, off (the stop before the trip), on for 18 minutes along a straight line, off.
            For Each p In {(-40, 59.3, 18.0, 2), (-35, 59.3, 18.0, 0)}.Concat(Enumerable.Range(0, 10).Select(Function(i) (2 * i, 59.3293 + i / 9 * 0.0707, 18.0686 + i / 9 * 0.1314, 2))).Concat({(21, 59.4, 18.2, 0)})
                Dim cmd As New SqlCommand("insert into gps (int_resourcetype, int_resource, time_timestamp, dec_latitude, dec_longitude, dec_heading, dec_speed, int_flags, int_processed) values (5, @car, @time, @lat, @lon, 45, 60, @flags, 0)", connection)
                cmd.Parameters.AddWithValue("@car", car)
                cmd.Parameters.AddWithValue("@time", start.AddMinutes(p.Item1))
                cmd.Parameters.AddWithValue("@lat", p.Item2)
                cmd.Parameters.AddWithValue("@lon", p.Item3)
                cmd.Parameters.AddWithValue("@flags", p.Item4)
                cmd.ExecuteNonQuery()
            Next
        End Using

        Dim summariser As New Thread(AddressOf New rekylgpsserver(dsn, "1", 0, "", "", "", "", False, 0, 0, 180, 0).AddressLookup) With {.IsBackground = True, .CurrentCulture = New CultureInfo("sv-SE", False)}
        summariser.Start()
        Dim summary As Object() = Nothing, passages As New List(Of (String, Decimal, Date, Decimal))
        Try
            For i = 1 To 60
                Thread.Sleep(500)
                Using connection As New SqlConnection(dsn)
                    connection.Open()
                    Using reader = New SqlCommand("select s.int_salesman, s.dec_charge, p.str_name, p.dec_charge_limited, p.time_local_timestamp, w.dec_imported_latitude from gps_summary s join gps_fee_passage p on p.int_gps_summary = s.id join gps_fee_waypoint w on w.id = p.int_gps_fee_waypoint where s.int_resource = " & car & " and s.dec_charge > 0 order by p.time_timestamp", connection).ExecuteReader()
                        While reader.Read()
                            summary = {CInt(reader(0)), CDec(reader(1))}
                            passages.Add((CStr(reader(2)), CDec(reader(3)), CDate(reader(4)), CDec(reader(5))))
                        End While
                    End Using
                End Using
                If summary IsNot Nothing Then Exit For
            Next
        Finally
            summariser.Abort()
            web.Stop()
        End Try
        Assert.Equal({CObj(7), CObj(75D)}, summary)
        Assert.Equal({("Bom A", 30D, start.AddMinutes(64), 59.33D), ("Bom B", 45D, start.AddMinutes(72), 59.33D)}, passages)
    End Sub
End Class
