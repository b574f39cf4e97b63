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
    ''' dec_charge.
    ''' </summary>
    <Fact>
    Public Sub AddressLookup_GivesTheStoredSummaryTheLoansSalesmanAndItsTollPassagesAndCharge()
        Dim start = Date.UtcNow.AddHours(-2).Date.AddHours(Date.UtcNow.AddHours(-2).Hour)
        Dim stations = "{""Tur"":[{""AvgiftsPunkter"":[" & String.Join(",", {("Bom A", 30, 4), ("Bom B", 45, 12)}.Select(Function(s) "{""Navn"":""" & s.Item1 & """,""Ring_id"":""R1"",""Latitude"":""59.33"",""Longitude"":""18.07"",""Timesregel"":false,""Mndtak"":""0"",""Passeringstid_Est"":""" & start.AddMinutes(s.Item3).ToString("yyyyMMdd_HHmm") & """,""Avgifter"":[{""Pris"":" & s.Item2 & "}]}")) & "]}]}"
        Dim car = Summarise(start, Function(n) stations, 0)(0)
        Dim summary As Object() = Nothing, passages As New List(Of (String, Decimal, Date, Decimal))
        Using connection As New SqlConnection(Environment.GetEnvironmentVariable("MELRORO_TEST_SQL"))
            connection.Open()
            Using reader = New SqlCommand("select s.int_salesman, s.dec_charge, p.str_name, p.dec_charge_limited, p.time_local_timestamp, w.dec_imported_latitude from gps_summary s join gps_fee_passage p on p.int_gps_summary = s.id join gps_fee_waypoint w on w.id = p.int_gps_fee_waypoint where s.int_resource = " & car & " and s.dec_charge > 0 order by p.time_timestamp", connection).ExecuteReader()
                While reader.Read()
                    summary = {CInt(reader(0)), CDec(reader(1))}
                    passages.Add((CStr(reader(2)), CDec(reader(3)), CDate(reader(4)), CDec(reader(5))))
                End While
            End Using
        End Using
        Assert.Equal({CObj(7), CObj(75D)}, summary)
        Assert.Equal({("Bom A", 30D, start.AddMinutes(64), 59.33D), ("Bom B", 45D, start.AddMinutes(72), 59.33D)}, passages)
    End Sub

    ''' <summary>
    ''' The hour rule holds per vehicle: two vehicles with AutoPASS discounts pass one station with
    ''' the hour rule six minutes apart, and each is charged the station's fee less its own discount.
    ''' </summary>
    <Fact>
    Public Sub AddressLookup_ChargesEachVehicleItsOwnFeeAtAStationAnotherVehiclePassedWithinTheHour()
        Dim start = Date.UtcNow.AddHours(-2).Date.AddHours(Date.UtcNow.AddHours(-2).Hour)
        Dim cars = Summarise(start, Function(n) "{""Tur"":[{""AvgiftsPunkter"":[{""Navn"":""Bom C"",""Ring_id"":""R2"",""Latitude"":""59.33"",""Longitude"":""18.07"",""Timesregel"":true,""Mndtak"":""0"",""Passeringstid_Est"":""" & start.AddMinutes(6 * n).ToString("yyyyMMdd_HHmm") & """,""Avgifter"":[{""Pris"":50}]}]}]}", 20, 10)
        Dim charges As New List(Of (Decimal, Decimal))
        Using connection As New SqlConnection(Environment.GetEnvironmentVariable("MELRORO_TEST_SQL"))
            connection.Open()
            Using reader = New SqlCommand("select p.dec_charge_limited, s.dec_charge from gps_fee_passage p join gps_summary s on s.id = p.int_gps_summary where p.int_resource in (" & String.Join(",", cars) & ") order by p.int_resource", connection).ExecuteReader()
                While reader.Read()
                    charges.Add((CDec(reader(0)), CDec(reader(1))))
                End While
            End Using
        End Using
        Assert.Equal({(40D, 40D), (45D, 45D)}, charges)
    End Sub

    ''' <summary>
    ''' A station's monthly passage cap of 2: the vehicle's first two passages of the month are charged,
    ''' the third is free.
    ''' </summary>
    <Fact>
    Public Sub AddressLookup_ChargesNoPassageBeyondTheMonthlyPassageCap()
        Dim start = Date.UtcNow.AddHours(-2).Date.AddHours(Date.UtcNow.AddHours(-2).Hour)
        Dim stations = "{""Tur"":[{""AvgiftsPunkter"":[" & String.Join(",", {"Bom D", "Bom E", "Bom F"}.Select(Function(s, i) "{""Navn"":""" & s & """,""Ring_id"":""R3"",""Latitude"":""59.33"",""Longitude"":""18.07"",""Timesregel"":false,""Mndtak"":""2"",""Passeringstid_Est"":""" & start.AddMinutes(4 * i).ToString("yyyyMMdd_HHmm") & """,""Avgifter"":[{""Pris"":30}]}")) & "]}]}"
        Dim car = Summarise(start, Function(n) stations, 0)(0)
        Dim charges As New List(Of Decimal)
        Using connection As New SqlConnection(Environment.GetEnvironmentVariable("MELRORO_TEST_SQL"))
            connection.Open()
            Using reader = New SqlCommand("select dec_charge_limited from gps_fee_passage where int_resource = " & car & " order by time_timestamp", connection).ExecuteReader()
                While reader.Read()
                    charges.Add(CDec(reader(0)))
                End While
            End Using
        End Using
        Assert.Equal({30D, 30D, 0D}, charges)
    End Sub

    ''' <summary>
    ''' A summary with no salesman whose vehicle's unit heard two salesmen's beacons equally often gets both
    ''' salesmen as candidates.
    ''' </summary>
    <Fact>
    Public Sub ProcessBeacons_GivesASummaryWithNoSalesmanEachCandidateSalesman()
        Using connection As New SqlConnection(Environment.GetEnvironmentVariable("MELRORO_TEST_SQL"))
            connection.Open()
            Dim run = Function(sql As String) CLng(New SqlCommand(sql & "; select scope_identity()", connection).ExecuteScalar())
            Dim unit = run("insert into gpsunit (str_imei, int_company) values ('IMEI-80', 1)")
            Dim car = run("insert into vehicle (str_name, int_deleted, int_gpsunit, int_company) values ('beacon car', 0, " & unit & ", 1)")
            Dim heard As New List(Of Long)
            For Each salesman In {11, 12}
                Dim beacon = run("insert into gpsunit (str_imei, int_company) values ('beacon', 1)")
                run("insert into gpsunit_resource (int_gpsunit, int_resource) values (" & beacon & ", " & salesman & ")")
                heard.Add(run("insert into gps (int_resourcetype, int_resource, time_timestamp) values (6, " & beacon & ", getdate())"))
                run("insert into gps_reference (int_gps, str_reference) values (" & heard.Last() & ", 'IMEI-80')")
            Next
            Dim summary = CInt(run("insert into gps_summary (int_resourcetype, int_resource, int_gps_start, int_gps_stop) values (5, " & car & ", " & heard(0) & ", " & heard(1) & ")"))
            GetType(rekylgpsserver).Assembly.GetType("ZalsaLio.MelroroGpsMethods").GetMethod("ProcessBeacons").Invoke(Nothing, {summary, connection})
            Assert.Equal(2, CInt(New SqlCommand("select count(*) from gps_summary_salesman where int_salesman in (11, 12) and int_gps_summary = " & summary, connection).ExecuteScalar()))
        End Using
    End Sub

    ''' <summary>
    ''' A vehicle whose earlier stop has no trip before it (its first point, ignition off) still gets its trip
    ''' summarised, the trip starting at its own first point.
    ''' </summary>
    <Fact>
    Public Sub AddressLookup_SummarisesATripWithNoEarlierStopFromTheTripsFirstPoint()
        Dim start = Date.UtcNow.AddHours(-2).Date.AddHours(Date.UtcNow.AddHours(-2).Hour)
        Dim car = Summarise({(-35, 59.3, 18.0, 0)}, start, Function(n) "{""Tur"":[{""AvgiftsPunkter"":[]}]}", 0)(0)
        Using connection As New SqlConnection(Environment.GetEnvironmentVariable("MELRORO_TEST_SQL"))
            connection.Open()
            Assert.Equal(59.3293D, CDec(New SqlCommand("select dec_latitude_start_actual from gps_summary where int_resource = " & car, connection).ExecuteScalar()))
        End Using
    End Sub

    ''' <summary>
    ''' The summariser's price-list lookup of a vehicle, on the connection the summariser goes on
    ''' using for the trip's points and passages, leaves that connection open.
    ''' </summary>
    <Fact>
    Public Sub GetGpsFeePriceListNorway_LeavesTheCallersConnectionOpen()
        Using connection As New SqlConnection(Environment.GetEnvironmentVariable("MELRORO_TEST_SQL"))
            connection.Open()
            Dim car = CInt(New SqlCommand("insert into vehicle (str_name, int_deleted, int_gps_fee_pricelist_norway) values ('toll car', 0, 24); select scope_identity()", connection).ExecuteScalar())
            Dim lookup = GetType(rekylgpsserver).Assembly.GetType("ZalsaLio.MelroroGpsMethods").GetMethod("GetGpsFeePriceListNorway")
            Assert.Equal(24, CInt(lookup.Invoke(Nothing, {car, connection})))
            Assert.Equal(car, CInt(New SqlCommand("select id from vehicle where id = " & car, connection).ExecuteScalar()))
        End Using
    End Sub

    ' A listener stands in for the fee and time-zone services (MELRORO_HOSTS, as the start command sets it): the fee
    ' service's n-th call (from 1) gets stations(n), the time-zone service an hour. Each new vehicle (its AutoPASS
    ' discount in percent) gets an active loan of salesman 7 and a trip of 18 minutes; the summariser runs until
    ' their points are processed. Returns the vehicles.
    Private Shared Function Summarise(start As Date, stations As Func(Of Integer, String), ParamArray discounts As Integer()) As Integer()
        Return Summarise({(-40, 59.3, 18.0, 2), (-35, 59.3, 18.0, 0)}, start, stations, discounts)
    End Function

    ' The same with the given points (minutes from start, latitude, longitude, flags) before the trip.
    Private Shared Function Summarise(before As (Integer, Double, Double, Integer)(), start As Date, stations As Func(Of Integer, String), ParamArray discounts As Integer()) As Integer()
        Dim dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If dsn Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim webUrl = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        Dim web As New HttpListener()
        web.Prefixes.Add(webUrl)
        web.Start()
        Dim calls = 0
        Dim serve As New Thread(Sub()
                            While web.IsListening
                                Try
                                    Dim c = web.GetContext()
                                    Dim answer = Encoding.UTF8.GetBytes(If(c.Request.Url.AbsolutePath.EndsWith("utc-offset"), "{""offset"":3600}", stations(Interlocked.Increment(calls))))
                                    c.Response.OutputStream.Write(answer, 0, answer.Length)
                                    c.Response.Close()
                                Catch closed As HttpListenerException
                                End Try
                            End While
                        End Sub) With {.IsBackground = True}
        serve.Start()
        Environment.SetEnvironmentVariable("MELRORO_HOSTS", "admin.gps-timezone.example=" & webUrl & ",dibkunnskapapi.azure-api.net=" & webUrl)

        Dim cars As New List(Of Integer)
        Using connection As New SqlConnection(dsn)
            connection.Open()
            For Each discount In discounts
                Dim vehicle As New SqlCommand("insert into vehicle (str_name, int_deleted, int_gps_fee_pricelist_norway, dec_autopass_discount) values ('toll car', 0, 24, @discount); select scope_identity()", connection)
                vehicle.Parameters.AddWithValue("@discount", discount)
                Dim car = CInt(vehicle.ExecuteScalar())
                cars.Add(car)
                Dim loan As New SqlCommand("insert into resourceloan (int_salesman, int_resourcetype, int_resource, time_start_utc, time_created) values (7, 5, @car, @from, @from)", connection)
                loan.Parameters.AddWithValue("@car", car)
                loan.Parameters.AddWithValue("@from", start.AddDays(-1))
                loan.ExecuteNonQuery()
                ' The points before the trip (by default ignition on, then off: the stop before it), then on for 18
                ' minutes along a straight line, off.
                For Each p In before.Concat(Enumerable.Range(0, 10).Select(Function(i) (2 * i, 59.3293 + i / 9 * 0.0707, 18.0686 + i / 9 * 0.1314, 2))).Concat({(21, 59.4, 18.2, 0)})
                    Dim cmd As New SqlCommand("insert into gps (int_resourcetype, int_resource, time_timestamp, dec_latitude, dec_longitude, dec_heading, dec_speed, int_flags, int_processed) values (5, @car, @time, @lat, @lon, 45, 60, @flags, 0)", connection)
                    cmd.Parameters.AddWithValue("@car", car)
                    cmd.Parameters.AddWithValue("@time", start.AddMinutes(p.Item1))
                    cmd.Parameters.AddWithValue("@lat", p.Item2)
                    cmd.Parameters.AddWithValue("@lon", p.Item3)
                    cmd.Parameters.AddWithValue("@flags", p.Item4)
                    cmd.ExecuteNonQuery()
                Next
            Next
        End Using

        Dim summariser As New Thread(AddressOf New rekylgpsserver(dsn, "1", 0, "", "", "", "", False, 0, 0, 180, 0).AddressLookup) With {.IsBackground = True, .CurrentCulture = New CultureInfo("sv-SE", False)}
        summariser.Start()
        Try
            For i = 1 To 60
                Thread.Sleep(500)
                Using connection As New SqlConnection(dsn)
                    connection.Open()
                    If CInt(New SqlCommand("select count(*) from gps where int_processed = 0 and int_resource in (" & String.Join(",", cars) & ")", connection).ExecuteScalar()) = 0 Then Exit For
                End Using
            Next
        Finally
            summariser.Abort()
            web.Stop()
        End Try
        Return cars.ToArray()
    End Function
End Class
