' Turns raw vehicle GPS points into stored trip summaries in an endless polling loop. Each cycle
' lists unprocessed trips and skips any trip that already has a summary. For each remaining trip
' it snaps the start and stop points and measures distance and shape. It then either inserts a
' gps_summary row with addresses, odometer, category, duration, CO2 and toll fees, or rejects the
' trip. The trip's points are then marked processed so the next scan moves past them. Old GPS data
' is pruned before the first cycle and afterwards at most hourly, and every cycle ends with a
' one-minute sleep.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Math

Partial Public Class rekylgpsserver

    ''' <summary>
    ''' Never returns, so it needs a thread of its own. A SqlDataReader keeps its connection busy
    ''' until it is closed, so four connections are used. cn carries the trip list for the whole
    ''' cycle, cnsummary the snapped endpoints and cndetails the trip statistics. cnscalc takes the
    ''' short queries and writes made while those readers are still open.
    ''' </summary>
    Public Sub AddressLookup()
        Serilog.Log.Information("AddressLookup thread started.")

        Dim cn As New SqlConnection(DSN)
        Dim cndetails As New SqlConnection(DSN)
        Dim cnsummary As New SqlConnection(DSN)
        Dim cnscalc As New SqlConnection(DSN)

        ' Prunes once before the first cycle. Later prunes depend on lastDeleteStopwatch at the
        ' end of each cycle that completes without an exception.
        deleteOldGPSdata(cnscalc)

        ' Holds the resource of the trip being handled. It is declared outside the Try so the
        ' Catch block can log which vehicle was in progress when a cycle failed.
        Dim myid As Integer = 0

        ' Each pass is one polling cycle. An exception anywhere abandons only the rest of that
        ' cycle; the connections are then closed and the loop sleeps and starts over.
        While (True)
            Try
                cn.Open()
                ' Lists trips for resource type 5. A stop is an unprocessed point with int_flags
                ' bit 2 clear whose immediately preceding unprocessed point has bit 2 set. Its
                ' start is the earliest unprocessed bit-2 point after the last bit-2-clear point
                ' before that stop. Stops newer than 30 seconds before now and starts 120 or more
                ' days old are excluded. At most 10000 trips are taken, then ordered by start.
                ' stopbuttonstate is bit 4 of the stop point; maxbuttonstate is 1 if any
                ' unprocessed point in the span has bit 4, and 0 when none exist.
                Dim cm As New SqlCommand("select * " & _
                    "from (" & _
                        "select top 10000 start.id as start_id, start.int_resource, start.dec_latitude as start_latitude, start.dec_longitude as start_longitude, start.time_timestamp as start_timestamp, stop.id as stop_id, stop.dec_latitude as stop_latitude, stop.dec_longitude as stop_longitude, stop.time_timestamp as stop_timestamp, case when stop.int_flags & 4 <> 0 then 1 else 0 end as stopbuttonstate, case when (select max(gps.int_flags & 4) from gps with(nolock) where gps.int_processed = 0 And gps.int_resourcetype = start.int_resourcetype And gps.int_resource = start.int_resource And gps.time_timestamp >= start.time_timestamp And gps.time_timestamp <= stop.time_timestamp) <> 0 then 1 else 0 end as maxbuttonstate " & _
                        "from gps start with(nolock), gps stop with(nolock) " & _
                        "where start.int_processed = 0 " & _
                        "And stop.int_processed = 0 " & _
                        "And start.int_resourcetype = 5 " & _
                        "And stop.int_resourcetype = 5 " & _
                        "And start.int_flags & 2 <> 0 " & _
                        "And stop.int_flags & 2 = 0 " & _
                        "And start.int_resource = stop.int_resource " & _
                        "And stop.time_timestamp < getutcdate() - '00:00:30' " & _
                        "and datediff(d, start.time_timestamp, getdate()) < 120 " & _
                        "and (start.dec_latitude <> 0 or stop.dec_latitude <> 0) " & _
                        "and ( " & _
                            "select top 1 int_flags " & _
                            "from gps prestop with(nolock) " & _
                            "where prestop.int_resourcetype = 5 " & _
                            "and prestop.int_resource = stop.int_resource " & _
                            "and prestop.time_timestamp < stop.time_timestamp " & _
                            "and prestop.int_processed = 0 " & _
                            "order by time_timestamp desc " & _
                        ") & 2 <> 0 " & _
                        "and start.id = ( " & _
                            "select top 1 id " & _
                            "from gps innerstart with(nolock) " & _
                            "where innerstart.int_resourcetype = 5 " & _
                            "and innerstart.int_resource = stop.int_resource " & _
                            "and innerstart.time_timestamp < stop.time_timestamp " & _
                            "and innerstart.int_flags & 2 <> 0 " & _
                            "and innerstart.int_processed = 0 " & _
                            "and innerstart.time_timestamp > ( " & _
                                "select max(time_timestamp) from gps prestart with (nolock) " & _
                                "where prestart.int_resourcetype = 5 " & _
                                "and prestart.int_resource = stop.int_resource  " & _
                                "and prestart.time_timestamp < stop.time_timestamp " & _
                                "and prestart.int_flags & 2 = 0 " & _
                            ") " & _
                            "order by innerstart.time_timestamp " & _
                        ") " & _
                    ") as iq " & _
                    "order by start_timestamp", cn)
                ' Allows the trip scan up to 600 seconds before SqlClient aborts it with a timeout
                ' exception.
                cm.CommandTimeout = 600

                ' Timing probes like this one log only steps that take over one second. Each entry
                ' carries the thread id and a short tag, so slow queries can be told apart in the
                ' log.
                Dim swB1 = Stopwatch.StartNew()
                Dim dr As SqlDataReader = cm.ExecuteReader()
                swB1.Stop()
                If swB1.Elapsed.TotalMilliseconds > 1000 Then Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] b1 " & Math.Round(swB1.Elapsed.TotalMilliseconds, 0) & " ms")

                While dr.Read

                    ' Recorded before any other work on the trip, so an exception later in this
                    ' trip is logged against this vehicle.
                    myid = dr("int_resource")

                    Dim dbactualcoordinates As Boolean = False

                    ' cndetails is opened and closed around this single lookup, which leaves it
                    ' free for the statistics query further down.
                    cndetails.Open()

                    ' A summary whose int_gps_start is this trip's start point means the trip was
                    ' already written. Such a trip is skipped entirely, so none of its points are
                    ' marked processed by this method.
                    Dim cmlookupsummary As New SqlCommand("select top 1 id from gps_summary with(nolock) where int_gps_start = " & dr("start_id"), cndetails)
                    Dim swB9 = Stopwatch.StartNew()
                    Dim drlookupsummary As SqlDataReader = cmlookupsummary.ExecuteReader()
                    swB9.Stop()
                    If swB9.Elapsed.TotalMilliseconds > 1000 Then Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] b9 " & Math.Round(swB9.Elapsed.TotalMilliseconds, 0) & " ms")
                    ' Only whether a row exists matters; its id is never read.
                    If drlookupsummary.Read Then
                        dbactualcoordinates = True
                    End If
                    drlookupsummary.Close()

                    cndetails.Close()

                    ' Only convert the start and stop coordinates to start and stop addresses, if no summary is known
                    If Not dbactualcoordinates Then

                        ' retrieve the coordinates of the last stop that lies before the start of this trip, but not more than the tolerated adjustment meters
                        cnsummary.Open()
                        ' Four single-row derived tables are joined. laststop is outer joined, so a
                        ' vehicle with no earlier stop point still gets a row; if any other one is
                        ' empty no row comes back and the trip is skipped. The start snaps to the last stop
                        ' before the trip when that stop lies within adjustmenttolerancemeters,
                        ' else to the trip's first nonzero point. The stop time is the last point
                        ' with bit 2 still set.
                        Dim cmlaststopcoordinates As New SqlCommand("select case when dbo.distance_meters(nonzerostart.dec_latitude, nonzerostart.dec_longitude, laststop.dec_latitude, laststop.dec_longitude) < " & adjustmenttolerancemeters & " then laststop.dec_latitude else nonzerostart.dec_latitude end as start_latitude, case when dbo.distance_meters(nonzerostart.dec_latitude, nonzerostart.dec_longitude, laststop.dec_latitude, laststop.dec_longitude) < " & adjustmenttolerancemeters & " then laststop.dec_longitude else nonzerostart.dec_longitude end as start_longitude, case when dbo.distance_meters(nonzerostart.dec_latitude, nonzerostart.dec_longitude, laststop.dec_latitude, laststop.dec_longitude) < " & adjustmenttolerancemeters & " then laststop.time_timestamp else nonzerostart.time_timestamp end as start_timestamp, " & _
                            "nonzerostop.dec_latitude as stop_latitude, nonzerostop.dec_longitude as stop_longitude, ignitiononstop.time_timestamp as stop_timestamp " & _
                            "from (select 1 as one) as anchor left join ( " & _
                                "select top 1 dec_latitude, dec_longitude, time_timestamp " & _
                                "from gps with(nolock) " & _
                                "where int_resourcetype = 5 " & _
                                "and int_resource = " & dr("int_resource") & " " & _
                                "and convert(datetime2(0), time_timestamp) < '" & dr("start_timestamp") & "' " & _
                                "and dec_latitude <> 0 " & _
                                "and dec_longitude <> 0 " & _
                                "and int_flags & 2 = 0 " & _
                                "and ( " & _
                                    "select top 1 int_flags " & _
                                    "from gps prestop with(nolock) " & _
                                    "where prestop.int_resourcetype = 5 " & _
                                    "and prestop.int_resource = " & dr("int_resource") & " " & _
                                    "and prestop.time_timestamp < gps.time_timestamp " & _
                                    "order by time_timestamp desc " & _
                                    ") & 2 <> 0 " & _
                                "order by time_timestamp desc " & _
                            ") as laststop on 1 = 1, ( " & _
                                "select top 1 dec_latitude, dec_longitude, time_timestamp " & _
                                "from gps with(nolock) " & _
                                "where int_resourcetype = 5 " & _
                                "and int_resource = " & dr("int_resource") & " " & _
                                "and time_timestamp >= '" & dr("start_timestamp") & "' " & _
                                "and convert(datetime2(0), time_timestamp) <= '" & dr("stop_timestamp") & "' " & _
                                "and dec_latitude <> 0 " & _
                                "and dec_longitude <> 0 " & _
                                "order by time_timestamp " & _
                            ") as nonzerostart, ( " & _
                                "select top 1 dec_latitude, dec_longitude, time_timestamp " & _
                                "from gps with(nolock) " & _
                                "where int_resourcetype = 5 " & _
                                "and int_resource = " & dr("int_resource") & " " & _
                                "and time_timestamp >= '" & dr("start_timestamp") & "' " & _
                                "and convert(datetime2(0), time_timestamp) <= '" & dr("stop_timestamp") & "' " & _
                                "and dec_latitude <> 0 " & _
                                "and dec_longitude <> 0 " & _
                                "order by time_timestamp desc " & _
                            ") as nonzerostop, ( " & _
                                "select top 1 dec_latitude, dec_longitude, time_timestamp " & _
                                "from gps with(nolock) " & _
                                "where int_resourcetype = 5 " & _
                                "and int_resource = " & dr("int_resource") & " " & _
                                "and time_timestamp >= '" & dr("start_timestamp") & "' " & _
                                "and convert(datetime2(0), time_timestamp) <= '" & dr("stop_timestamp") & "' " & _
                                "and dec_latitude <> 0 " & _
                                "and dec_longitude <> 0 " & _
                                "and int_flags & 2 <> 0 " & _
                                "order by time_timestamp desc " & _
                            ") as ignitiononstop", cnsummary)
                        Dim swB109 = Stopwatch.StartNew()
                        Dim drlaststop As SqlDataReader = cmlaststopcoordinates.ExecuteReader()
                        swB109.Stop()
                        If swB109.Elapsed.TotalMilliseconds > 1000 Then Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] b109 " & Math.Round(swB109.Elapsed.TotalMilliseconds, 0) & " ms")

                        ' When the endpoint query returns no row, nothing is written and no points
                        ' are marked. The trip stays unprocessed and is listed again on the next
                        ' cycle.
                        If drlaststop.Read Then

                            ' Shifts the UTC start by the machine's current local offset in
                            ' seconds, taken now rather than at the trip's date. For example, at
                            ' UTC+2 a 08:15:00 UTC start becomes 10:15:00. CStr formats the result
                            ' with the current culture, and the string is used against keycard
                            ' order times, holidays and the schedule.
                            Dim localstarttime As String = CStr(DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, DateTime.UtcNow, DateTime.Now), CDate(dr("start_timestamp"))))
                            ' Same shift applied to the unsnapped stop point. Only the keycard
                            ' order lookup uses it.
                            Dim localstoptime As String = CStr(DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, DateTime.UtcNow, DateTime.Now), CDate(dr("stop_timestamp"))))

                            ' Reopened here and kept open until drdiff is closed at the end of
                            ' this trip.
                            cndetails.Open()
                            ' Numbers the snapped window's nonzero, unprocessed points by time and
                            ' pairs each one with its predecessor. Pairs that jump 0.5 degree or
                            ' more in latitude or longitude are left out. dec_distance sums the
                            ' pair distances divided by 1000. Heading deviation takes the shorter
                            ' way round the circle: headings 350 and 10 differ by 340, and 360
                            ' minus 340 gives 20. The radii are the farthest any point lies from
                            ' the snapped start and from the snapped stop. All columns are
                            ' aggregates or scalar subqueries, so one row returns even with no
                            ' pairs, holding the isnull defaults.
                            Dim cmdiff As New SqlCommand("with tblDifference as ( " & _
                                "select Row_Number() over (order by time_timestamp) as RowNumber,dec_latitude,dec_longitude,dec_heading from gps with(nolock) where int_resourcetype = 5 and int_resource = " & dr("int_resource") & " " & _
                                "and time_timestamp >= '" & drlaststop("start_timestamp") & "' " & _
                                "and convert(datetime2(0), time_timestamp) <= '" & drlaststop("stop_timestamp") & "' " & _
                                "and dec_latitude <> 0 " & _
                                "and dec_longitude <> 0 " & _
                                "and int_processed = 0 " & _
                                ") " & _
                                "select " & _
                                "isnull(sum(dbo.distance_meters(cur.dec_latitude, cur.dec_longitude, prv.dec_latitude, prv.dec_longitude) / 1000), 0) as dec_distance, " & _
                                "isnull(avg(case when abs(cur.dec_heading - prv.dec_heading) < 360 - abs(cur.dec_heading - prv.dec_heading) then abs(cur.dec_heading - prv.dec_heading) else 360 - abs(cur.dec_heading - prv.dec_heading) end), 0) as dec_averageheadingdeviation, " & _
                                "isnull(max(dbo.distance_meters(cur.dec_latitude, cur.dec_longitude, " & toSQLdec(drlaststop("start_latitude")) & ", " & toSQLdec(drlaststop("start_longitude")) & ")), 0) as dec_startradius, " & _
                                "isnull(max(dbo.distance_meters(cur.dec_latitude, cur.dec_longitude, " & toSQLdec(drlaststop("stop_latitude")) & ", " & toSQLdec(drlaststop("stop_longitude")) & ")), 0) as dec_stopradius, " & _
                                "isnull(" & _
                                "(" & _
                                "select top 1 id " & _
                                "from gps_summary with(nolock) " & _
                                "where int_resourcetype = 5 " & _
                                "and int_resource = " & dr("int_resource") & " " & _
                                "and int_category = -1 " & _
                                "and int_joined is null " & _
                                "order by time_start desc)" & _
                                ", 0) as int_lastreading, " & _
                                "isnull(" & _
                                "isnull(" & _
                                "(" & _
                                "select top 1 int_salesman " & _
                                "from gps with(nolock) " & _
                                "where int_resourcetype = 5 " & _
                                "and int_resource = " & dr("int_resource") & " " & _
                                "and time_timestamp >= '" & DateAdd("n", -60, dr("start_timestamp")) & "' " & _
                                "and convert(datetime2(0), time_timestamp) <= '" & drlaststop("stop_timestamp") & "' " & _
                                "and isnull(int_salesman, 0) > 0 " & _
                                "and int_processed = 0 " & _
                                "order by time_timestamp desc " & _
                                "), isnull(" & _
                                "(" & _
                                "select top 1 keycardorder.int_salesman " & _
                                "from keycardorder with(nolock), keycard with(nolock) " & _
                                "where int_keycard = keycard.id " & _
                                "and int_vehicle = " & dr("int_resource") & " " & _
                                "and time_out <= '" & localstoptime & "' " & _
                                "and (time_in >= '" & localstarttime & "' or isnull(time_in, '') = '') " & _
                                "and isnull(int_salesman, 0) > 0 " & _
                                "order by keycardorder.id desc " & _
                                "), (" & _
                                "select int_salesman " & _
                                "from vehicle with(nolock) " & _
                                "where id = " & dr("int_resource") & " " & _
                                ")" & _
                                ")" & _
                                "), 0" & _
                                ") as int_salesman, (" & _
                                "select isnull(int_vehicleflags, 0) " & _
                                "from vehicle with(nolock) " & _
                                "where id = " & dr("int_resource") & " " & _
                                ") as int_vehicleflags " & _
                                "from tblDifference cur, tblDifference prv " & _
                                "where cur.RowNumber = prv.RowNumber + 1 " & _
                                "and abs(cur.dec_latitude - prv.dec_latitude) < 0.5 " & _
                                "and abs(cur.dec_longitude - prv.dec_longitude) < 0.5", cndetails)
                            ' The row also carries int_lastreading, the newest unjoined summary
                            ' with category -1, or 0 if there is none. int_salesman comes from the
                            ' newest point with a salesman between an hour before the trip start
                            ' and the snapped stop. Failing that, it is the latest keycard order
                            ' of the vehicle that overlaps the local trip times, then the
                            ' vehicle's own salesman, then 0. The whole query may take up to 1800
                            ' seconds.
                            cmdiff.CommandTimeout = 1800
                            Dim swB2 = Stopwatch.StartNew()
                            Dim drdiff As SqlDataReader = cmdiff.ExecuteReader()
                            swB2.Stop()
                            If swB2.Elapsed.TotalMilliseconds > 1000 Then Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] b2 " & Math.Round(swB2.Elapsed.TotalMilliseconds, 0) & " ms")

                            ' summaryart is later written to int_processed for the trip's points.
                            ' It stays 1 for a written summary and for a trip too short to
                            ' summarize. It becomes 3 for a trip rejected by its shape.
                            If drdiff.Read Then

                                Dim summaryart As Integer = 1

                                ' The distance in kilometres must exceed addressCacheCoordOffset,
                                ' unless bit 2 of int_vehicleflags is set, which lets a trip of
                                ' any length through. A shorter trip without that flag skips
                                ' straight to the marking step with summaryart 1.
                                If drdiff("dec_distance") > addressCacheCoordOffset Or (drdiff("int_vehicleflags") And 2) > 0 Then

                                    Dim cmsummary As SqlCommand

                                    ' Without the bit-2 vehicle flag, a trip is rejected in three
                                    ' cases. These are an average heading change above
                                    ' maximumaverageheadingdeviation, or no point ever reaching
                                    ' minimumcoordinateradiusmeters from the snapped start or from
                                    ' the snapped stop. For example, with a 100 m minimum, a trip
                                    ' whose farthest point is 80 m from its start is rejected.
                                    If (drdiff("int_vehicleflags") And 2) = 0 And (drdiff("dec_averageheadingdeviation") > maximumaverageheadingdeviation Or drdiff("dec_startradius") < minimumcoordinateradiusmeters Or drdiff("dec_stopradius") < minimumcoordinateradiusmeters) Then

                                        summaryart = 3

                                    Else

                                        ' The coordinate strings start as the SQL literal null. A
                                        ' failed lookup therefore stores null in the address
                                        ' position columns.
                                        Dim saddress As String = ""
                                        Dim endadresse As String = ""
                                        Dim adresseLat As String = "null"
                                        Dim adresseLng As String = "null"
                                        Dim endadresseLat As String = "null"
                                        Dim endadresseLng As String = "null"

                                        ' The snapped endpoints are always stored as the actual
                                        ' coordinates. Replace swaps a comma decimal separator for
                                        ' the dot SQL needs, so "59,3293" becomes "59.3293".
                                        Dim tmpLocalStartLat As String = Replace(drlaststop("start_latitude"), ",", ".")
                                        Dim tmpLocalStartLng As String = Replace(drlaststop("start_longitude"), ",", ".")
                                        Dim tmpLocalStopLat As String = Replace(drlaststop("stop_latitude"), ",", ".")
                                        Dim tmpLocalStopLng As String = Replace(drlaststop("stop_longitude"), ",", ".")

                                        ' The address position columns get the snapped coordinates
                                        ' only when lookupAddress returns True for that endpoint.
                                        If lookupAddress(drlaststop("start_latitude"), drlaststop("start_longitude"), saddress) Then
                                            adresseLat = Replace(drlaststop("start_latitude"), ",", ".")
                                            adresseLng = Replace(drlaststop("start_longitude"), ",", ".")
                                        End If

                                        If lookupAddress(drlaststop("stop_latitude"), drlaststop("stop_longitude"), endadresse) Then
                                            endadresseLat = Replace(drlaststop("stop_latitude"), ",", ".")
                                            endadresseLng = Replace(drlaststop("stop_longitude"), ",", ".")
                                        End If

                                        ' Exit While leaves the While dr.Read loop and abandons
                                        ' this cycle's remaining trips. This trip's points are not
                                        ' marked, so it is tried again after the sleep. The
                                        ' readers still open are released when the Try blocks
                                        ' after the cycle close their connections.
                                        If saddress = "" Or endadresse = "" Then
                                            drdiff.Close()
                                            Serilog.Log.Warning("lookupAddress returned an empty address, exiting startstoprs loop.")
                                            Exit While
                                        End If

                                        ' Stays open from here through the insert and fee
                                        ' handling, and is closed after UpdateSummaryFee.
                                        cnscalc.Open()
                                        ' Calculate odometer reading when summary was added.
                                        Dim odometerreading As Integer = 0
                                        Dim drsummary As SqlDataReader
                                        ' The odometer is the last reading's int_odometer plus
                                        ' every unjoined summary of the vehicle starting at or
                                        ' after that reading, the reading itself included. With
                                        ' int_lastreading 0 the first query finds nothing, and the
                                        ' second sums all unjoined summaries since 1900. For
                                        ' example, a reading of 45000 plus summaries of 12.4 and
                                        ' 30.6 km gives 45043.
                                        drsummary = (New SqlCommand("select isnull(int_odometer, 0) as int_odometer from gps_summary with(nolock) where id = " & drdiff("int_lastreading"), cnscalc)).ExecuteReader()
                                        If drsummary.Read Then
                                            odometerreading += drsummary("int_odometer")
                                        End If
                                        ' Each reader on cnscalc is closed before the next command
                                        ' runs. A connection without multiple active result sets
                                        ' allows only one open reader.
                                        drsummary.Close()
                                        drsummary = (New SqlCommand("select isnull(sum(dec_distance), 0) as dec_distance " & _
                                           "from gps_summary with(nolock) " & _
                                           "where int_resourcetype = 5 " & _
                                           "and int_resource = " & dr("int_resource") & " " & _
                                           "and int_joined is null " & _
                                           "and time_start >= isnull((" & _
                                           "select time_start " & _
                                           "from gps_summary with(nolock) " & _
                                           "where id = " & drdiff("int_lastreading") & " " & _
                                           "), '1900-01-01 00:00:00')", cnscalc)).ExecuteReader()
                                        If drsummary.Read Then
                                            odometerreading += drsummary("dec_distance")
                                        End If
                                        drsummary.Close()

                                        ' Determine default comment
                                        Dim defaultcomment As String = ""
                                        ' With int_salesman 0, or with no matching salesman, no
                                        ' row comes back and the comment stays empty.
                                        drsummary = (New SqlCommand("select isnull(str_gpssummary_default_comment, '') as str_comment from salesman with(nolock) where id = " & drdiff("int_salesman"), cnscalc)).ExecuteReader()
                                        If drsummary.Read Then
                                            defaultcomment = drsummary("str_comment")
                                        End If
                                        drsummary.Close()

                                        ' calculate duration
                                        Dim duration As String = ""
                                        ' Measures from the unsnapped trip start to the snapped
                                        ' stop and formats the span as hh:mm:ss, padding each part
                                        ' below 10 with a zero. For example, 3725 seconds gives
                                        ' 3725/3600=1, 3725/60%60=2 and 3725%60=5, so "01:02:05".
                                        ' Spans of 100 hours or more print all their hour digits.
                                        drsummary = (New SqlCommand("select case WHEN CONVERT(varchar, datediff(s, '" & dr("start_timestamp") & "', '" & drlaststop("stop_timestamp") & "') / 3600) < 10 THEN '0' ELSE '' END + CONVERT(varchar, DATEDIFF(s, '" & dr("start_timestamp") & "', '" & drlaststop("stop_timestamp") & "') / 3600) + ':' + CASE WHEN CONVERT(varchar, datediff(s, '" & dr("start_timestamp") & "', '" & drlaststop("stop_timestamp") & "') / 60 % 60) < 10 THEN '0' ELSE '' END + CONVERT(varchar, DATEDIFF(s, '" & dr("start_timestamp") & "', '" & drlaststop("stop_timestamp") & "') / 60 % 60) + ':' + CASE WHEN CONVERT(varchar, datediff(s, '" & dr("start_timestamp") & "', '" & drlaststop("stop_timestamp") & "') % 60) < 10 THEN '0' ELSE '' END + CONVERT(varchar, DATEDIFF(s, '" & dr("start_timestamp") & "', '" & drlaststop("stop_timestamp") & "') % 60) as str_duration", cnscalc)).ExecuteReader()
                                        If drsummary.Read Then
                                            duration = drsummary("str_duration")
                                        End If
                                        drsummary.Close()

                                        ' lookup category
                                        Dim category As Integer = 0
                                        ' The category depends on the vehicle's
                                        ' int_gpscategorybutton. Setting 5 gives 1. Settings 1 and
                                        ' 2 use stopbuttonstate, with 1 passing it through and 2
                                        ' inverting it. Settings 3 and 4 do the same with
                                        ' maxbuttonstate. Any other setting takes the salesman's
                                        ' newest gps_schedule entry whose weekday and time span
                                        ' contain the local start, else 0. The weekday is 7 on a
                                        ' holiday, otherwise Monday=1 through Sunday=7. Left(…,10)
                                        ' and Mid(…,12) expect the local string to be a
                                        ' 10-character date, a space, then the time.
                                        drsummary = (New SqlCommand("select " & _
                                          "case " & _
                                          "when (select int_gpscategorybutton from vehicle with(nolock) where id = " & dr("int_resource") & ") = 5 then 1 " & _
                                          "when (select int_gpscategorybutton from vehicle with(nolock) where id = " & dr("int_resource") & ") = 1 then (case when " & dr("stopbuttonstate") & " = 0 then 0 else 1 end) " & _
                                          "when (select int_gpscategorybutton from vehicle with(nolock) where id = " & dr("int_resource") & ") = 2 then (case when " & dr("stopbuttonstate") & " = 0 then 1 else 0 end) " & _
                                          "when (select int_gpscategorybutton from vehicle with(nolock) where id = " & dr("int_resource") & ") = 3 then (case when " & dr("maxbuttonstate") & " = 0 then 0 else 1 end) " & _
                                          "when (select int_gpscategorybutton from vehicle with(nolock) where id = " & dr("int_resource") & ") = 4 then (case when " & dr("maxbuttonstate") & " = 0 then 1 else 0 end) " & _
                                          "else isnull(" & _
                                          "(" & _
                                          "select top 1 gps_schedule.int_category " & _
                                          "from gps_schedule with(nolock) " & _
                                          "where gps_schedule.int_salesman = " & drdiff("int_salesman") & " " & _
                                          "and int_weekday = (" & _
                                          "case when exists (" & _
                                          "select top 1 id " & _
                                          "from holiday with(nolock) " & _
                                          "where time_holidaydate = '" & Left(localstarttime, 10) & "' " & _
                                          ") then 7 else " & Weekday(CDate(localstarttime), FirstDayOfWeek.Monday) & " end" & ") " & _
                                          "and time_start <= '" & Mid(localstarttime, 12) & "' " & _
                                          "and time_end >= '" & Mid(localstarttime, 12) & "' " & _
                                          "order by gps_schedule.id desc" & _
                                          "), 0" & _
                                          ") end as int_category", cnscalc)).ExecuteReader()
                                        If drsummary.Read Then
                                            category = drsummary("int_category")
                                        End If
                                        drsummary.Close()

                                        Dim startdatetime As DateTime
                                        Dim enddatetime As DateTime
                                        ' Adjust start and end timestamps for timezone
                                        startdatetime = DateAdd("s", getTimeZoneOffset(drlaststop("start_latitude"), drlaststop("start_longitude"), dr("start_timestamp")), dr("start_timestamp"))
                                        enddatetime = DateAdd("s", getTimeZoneOffset(drlaststop("stop_latitude"), drlaststop("stop_longitude"), drlaststop("stop_timestamp")), drlaststop("stop_timestamp"))

                                        ' The CO2 value is int_co2perkm times the trip distance,
                                        ' rounded. For example, 120 per km over 12.5 km gives
                                        ' 1500. Without a positive rate it stays the SQL literal
                                        ' NULL.
                                        Dim smallco2value As String = "NULL"
                                        drsummary = (New SqlCommand("select isnull(int_co2perkm, 0) as int_co2perkm from vehicle with(nolock) where id = " & dr("int_resource"), cnscalc)).ExecuteReader()
                                        If drsummary.Read Then
                                            If drsummary("int_co2perkm") > 0 Then smallco2value = Round(drsummary("int_co2perkm") * drdiff("dec_distance"), 0)
                                        End If
                                        drsummary.Close()
                                        ' add gps_summary
                                        cmsummary = New SqlCommand("SET LANGUAGE Swedish; insert into gps_summary (int_resourcetype, int_resource, int_gps_start, int_gps_stop, time_start, time_stop, str_address_start, str_address_stop, dec_distance, int_odometer, int_category, str_comment,dec_latitude_start, dec_longitude_start, dec_latitude_stop, dec_longitude_stop, dec_latitude_start_actual, dec_longitude_start_actual, dec_latitude_stop_actual, dec_longitude_stop_actual, int_salesman, str_duration, dec_rounddistance, time_local_start, time_local_stop, int_odometer_after, time_date, int_avgspeed, time_starttime, time_stoptime, str_weekday, dec_charge,int_co2) values (5, " & _
                                                dr("int_resource") & ", " & _
                                                dr("start_id") & ", " & _
                                                dr("stop_id") & ", " & _
                                                "'" & dr("start_timestamp") & "', " & _
                                                "'" & drlaststop("stop_timestamp") & "', " & _
                                                "'" & Replace(Left(saddress.ToString, 255), "'", "''") & "', " & _
                                                "'" & Replace(Left(endadresse.ToString, 255), "'", "''") & "', " & _
                                                Replace(drdiff("dec_distance"), ",", ".") & ", " & _
                                                odometerreading & ", " & _
                                                category & ", " & _
                                                "'" & Replace(defaultcomment, "'", "''") & "', " & _
                                                adresseLat & ", " & _
                                                adresseLng & ", " & _
                                                endadresseLat & ", " & _
                                                endadresseLng & ", " & _
                                                tmpLocalStartLat & ", " & _
                                                tmpLocalStartLng & ", " & _
                                                tmpLocalStopLat & ", " & _
                                                tmpLocalStopLng & ", " & _
                                                drdiff("int_salesman") & ", " & _
                                                "'" & Replace(duration, "'", "''") & "', " & _
                                                "CONVERT(decimal(14, 1), " & Replace(drdiff("dec_distance"), ",", ".") & "), " & _
                                                "'" & startdatetime & "', " & _
                                                "'" & enddatetime & "', " & _
                                                "CONVERT(int, " & Replace(odometerreading + drdiff("dec_distance"), ",", ".") & "), " & _
                                                "LEFT(CONVERT(varchar, '" & startdatetime & "', 120), 10), " & _
                                                "CASE WHEN DATEDIFF(s, '" & dr("start_timestamp") & "', '" & drlaststop("stop_timestamp") & "') > 0 THEN CONVERT(int, " & Replace(drdiff("dec_distance"), ",", ".") & " * 3600 / DATEDIFF(s, '" & dr("start_timestamp") & "', '" & drlaststop("stop_timestamp") & "')) ELSE 0 END, " & _
                                                "RIGHT(CONVERT(varchar, '" & startdatetime & "', 120), 8), " & _
                                                "RIGHT(CONVERT(varchar, '" & enddatetime & "', 120), 8), " & _
                                                "datename(""DW"", LEFT(CONVERT(varchar, '" & startdatetime & "', 120), 10)), " & _
                                                "0," & _
                                                smallco2value & _
                                                ")", cnscalc)
                                        ' The insert runs after SET LANGUAGE Swedish, which sets
                                        ' the session's date format for the quoted dates and makes
                                        ' datename return Swedish weekday names. dec_rounddistance
                                        ' holds the distance to one decimal, and
                                        ' int_odometer_after is the odometer plus this trip.
                                        ' time_date, time_starttime and time_stoptime are cut from
                                        ' the local times. int_avgspeed is kilometres times 3600
                                        ' over seconds, so 30 km in 1800 s gives 60; a zero-second
                                        ' trip gives 0. dec_charge starts at 0.
                                        cmsummary.CommandTimeout = 900
                                        Dim swB3 = Stopwatch.StartNew()
                                        cmsummary.ExecuteNonQuery()
                                        swB3.Stop()
                                        If swB3.Elapsed.TotalMilliseconds > 1000 Then Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] b3 " & Math.Round(swB3.Elapsed.TotalMilliseconds, 0) & " ms")

                                        ' The stored summary gets its salesman from an active loan, its salesmen from
                                        ' beacons and, for a vehicle with a Norwegian price list, the toll stations its
                                        ' points pass as passages with their charges and its dec_charge.
                                        Dim summary As New DataTable
                                        ' Reads the new row back by its start point. Rows(0)
                                        ' therefore relies on the insert above having stored that
                                        ' row.
                                        Dim cmstored As New SqlCommand("select * from gps_summary where int_gps_start = @start", cnscalc)
                                        cmstored.Parameters.AddWithValue("@start", dr("start_id"))
                                        ' Fill reads the row fully into the table, so cnscalc has
                                        ' no open reader when the helpers below use it.
                                        Call New SqlDataAdapter(cmstored).Fill(summary)
                                        AssignSalesmanFromLoan(summary.Rows(0)("id"), cnscalc)
                                        ProcessBeacons(summary.Rows(0)("id"), cnscalc)
                                        Dim pricelist As Integer? = GetGpsFeePriceListNorway(dr("int_resource"), cnscalc)
                                        If pricelist IsNot Nothing Then
                                            Dim coords As New List(Of Evdatix.Models.Coordinate)
                                            ' Collects every nonzero point between the stored
                                            ' summary's start and stop, in time order. Unlike the
                                            ' statistics query, this one does not filter on
                                            ' int_processed.
                                            Dim cmcoords As New SqlCommand("select dec_latitude, dec_longitude, time_timestamp from gps where int_resourcetype = 5 and int_resource = @resource and time_timestamp >= @start and time_timestamp <= @stop and dec_latitude <> 0 and dec_longitude <> 0 order by time_timestamp", cnscalc)
                                            cmcoords.Parameters.AddWithValue("@resource", dr("int_resource"))
                                            cmcoords.Parameters.AddWithValue("@start", summary.Rows(0)("time_start"))
                                            cmcoords.Parameters.AddWithValue("@stop", summary.Rows(0)("time_stop"))
                                            drsummary = cmcoords.ExecuteReader()
                                            While drsummary.Read
                                                coords.Add(New Evdatix.Models.Coordinate(drsummary("dec_latitude"), drsummary("dec_longitude"), drsummary("time_timestamp")))
                                            End While
                                            drsummary.Close()
                                            ' Result blocks this thread until the call finishes. A
                                            ' failure there ends the cycle through the outer Catch
                                            ' after the summary row has already been inserted.
                                            For Each tollstation In GetEvdatixAsync(coords, CreateVehicleDefinition(pricelist)).Result.AvgiftsPunkter
                                                ' A station's waypoint is made once and found again by its name.
                                                Dim cmwaypoint As New SqlCommand("select id from gps_fee_waypoint where str_external_system = @system and str_external_reference = @reference", cnscalc)
                                                cmwaypoint.Parameters.AddWithValue("@system", "Evdatix")
                                                cmwaypoint.Parameters.AddWithValue("@reference", tollstation.Navn)
                                                ' The second ExecuteScalar runs the lookup again, so
                                                ' it also finds a waypoint that was just created.
                                                If cmwaypoint.ExecuteScalar() Is Nothing Then CreateEvdatixWaypoint(tollstation, "Evdatix", cnscalc)
                                                PostprocessPassage(CreateEvdatixPassage(cmwaypoint.ExecuteScalar(), tollstation, summary.Rows(0), cnscalc), cnscalc)
                                            Next
                                            ' Runs once, after every passage of the trip has been
                                            ' created and postprocessed.
                                            UpdateSummaryFee(summary.Rows(0)("id"), cnscalc)
                                        End If
                                        cnscalc.Close()

                                    End If

                                End If

                                ' Marks every unprocessed point of the vehicle up to the trip's
                                ' stop point with summaryart, including points older than the trip
                                ' start. This is what removes the trip from the next scan. It is
                                ' not reached when the statistics query returns no row.
                                cnscalc.Open()
                                Dim cmsetprocessed As New SqlCommand("update gps set int_processed = " & summaryart & " " & _
                                      "where int_processed = 0 " & _
                                      "and int_resourcetype = 5 " & _
                                      "and int_resource = " & dr("int_resource") & " " & _
                                      "and time_timestamp <= '" & dr("stop_timestamp") & "'", cnscalc)
                                cmsetprocessed.CommandTimeout = 300
                                Dim swB8 = Stopwatch.StartNew()
                                cmsetprocessed.ExecuteNonQuery()
                                swB8.Stop()
                                If swB8.Elapsed.TotalMilliseconds > 1000 Then Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] b8 " & Math.Round(swB8.Elapsed.TotalMilliseconds, 0) & " ms")
                                cnscalc.Close()

                            End If

                            ' Closing drdiff and then cndetails leaves both ready for the next
                            ' trip, which reopens cndetails for its own lookups.
                            drdiff.Close()
                            drdiff = Nothing

                            cndetails.Close()
                        End If

                        ' Closed for every trip that reached the endpoint query, whether or not a
                        ' row came back.
                        drlaststop.Close()
                        drlaststop = Nothing

                        cnsummary.Close()
                    End If

                End While

                ' Reached after the last trip or after Exit While. cn is closed either way, so the
                ' next cycle reopens it for a fresh scan.
                dr.Close()
                dr = Nothing

                cn.Close()

                ' lastDeleteStopwatch lives outside this method. A prune runs once at least 60
                ' minutes have passed since the last restart, and the stopwatch then starts again
                ' from zero.
                If lastDeleteStopwatch.Elapsed.TotalMinutes >= 60 Then
                    deleteOldGPSdata(cnscalc)
                    lastDeleteStopwatch.Reset()
                    lastDeleteStopwatch.Start()
                End If

            Catch exA As Exception
                ' Logs the full exception text. The nested Try keeps a failure while building the
                ' second message from escaping the handler and ending the thread.
                Serilog.Log.Error("AddressLookup Error: " & exA.ToString)
                Try
                    Serilog.Log.Error("AddressLookup Error resource id: " & myid)
                Catch

                End Try

            End Try
            ' Each connection is closed in its own Try. After an exception any of them may be open
            ' or closed, and one failing Close must not skip the others.
            Try
                cn.Close()
            Catch

            End Try

            Try
                cndetails.Close()
            Catch

            End Try

            Try
                cnsummary.Close()
            Catch

            End Try

            Try
                cnscalc.Close()
            Catch

            End Try

            ' Pauses one minute between cycles, including after an error, so a lasting fault is
            ' retried at that rate rather than in a tight loop.
            Thread.Sleep(60000)
        End While
    End Sub

End Class
