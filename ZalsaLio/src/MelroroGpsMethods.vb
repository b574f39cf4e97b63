' Computes GPS-based road fees for trip summaries and assigns salesmen to them, all through SQL on
' a SqlConnection passed in by the caller. A toll point becomes a gps_fee_waypoint row through
' CreateEvdatixWaypoint, and each passage becomes a gps_fee_passage row through
' CreateEvdatixPassage. The id that CreateEvdatixPassage returns feeds PostprocessPassage, which
' sets the limited charge, and UpdateSummaryFee then rolls the passage charges up into gps_summary
' and its join parent. PostprocessPassage totals only passages that already have a positive
' limited charge and an equal or earlier timestamp, so one vehicle's passages must be
' postprocessed in time order for the caps to see each other. AssignSalesmanFromLoan and
' ProcessBeacons both write gps_summary.int_salesman only while it is NULL or 0, so the first one
' to find a salesman sets it.
Imports System.Data.SqlClient
Imports System.Globalization
Imports Evdatix
Imports Evdatix.Models
Imports DrivingLogService.Evdatix.Models
Imports ZalsaLio.Data
Imports Serilog

Module MelroroGpsMethods


    ''' <summary>
    ''' Each member is a distinct power of two, so one integer can carry several of them at once.
    ''' For example, 24 is SmallVehicle Or Gasoline, which CreateVehicleDefinition turns into a
    ''' small gasoline car.
    ''' </summary>
    Public Enum NorwayPricelist
        Diesel = 1
        EuroV = 2
        HandicapMark = 4
        Gasoline = 8

        ' ** pick one of the two **
        SmallVehicle = 16
        ''' <summary>
        ''' When both size flags are set, CreateVehicleDefinition takes the SmallVehicle branch,
        ''' because it tests that flag first.
        ''' </summary>
        LargeVehicle = 32

        ' ** propulsion, applies to either vehicle size **
        PlugInHybrid = 64
        Electric = 128
        Hydrogen = 256

        ' ** Large vehicle only **
        EuroVI = 512

        ' ** Currently not implemented **
        ZeroEmission = 1024

        Other = 2048
        Hybrid = 4096
    End Enum


    ''' <summary>
    ''' Fills an unset int_salesman on one summary from the newest active loan of the summary's
    ''' resource. The update runs in its own transaction, which is committed on success and rolled
    ''' back and rethrown on any exception.
    ''' </summary>
    Public Sub AssignSalesmanFromLoan(summaryId As Integer, connection As SqlConnection)
        ' The connection is opened only when it is Closed, and it stays open afterwards, so the
        ' caller still owns it.
        If connection.State = ConnectionState.Closed Then
            connection.Open()
        End If

        Using transaction As SqlTransaction = connection.BeginTransaction()
            Try
                ' A loan counts when it is for resource type 5 and the summary's resource, has
                ' started before the current UTC time, and has either no end or an end still in
                ' the future. It is judged against the time the query runs, not the summary's
                ' time. With no such loan, the loans CTE is empty, the CROSS JOIN yields no rows,
                ' and nothing is updated.
                Dim query As String =
            "
                        WITH summary AS (
                            SELECT top 1 int_resource
                            FROM gps_summary
                            WHERE id = @summary_id
                        ),
                        loans AS (
                            SELECT top 1 l.int_salesman
                            FROM resourceloan l
                            WHERE int_resourcetype = 5 
                                AND int_resource = (SELECT int_resource FROM summary)
                                AND time_start_utc < GETUTCDATE()
                                AND (time_end_utc IS NULL OR time_end_utc > GETUTCDATE())
                            ORDER BY time_created DESC
                        )
                        UPDATE gs
                        SET int_salesman = l.int_salesman
                        FROM gps_summary gs
                        CROSS JOIN loans l
                        WHERE gs.id = @summary_id
                            AND (gs.int_salesman IS NULL OR gs.int_salesman = 0);"
                ' The command is given the transaction because SqlClient refuses to run a command
                ' on a connection that has a pending local transaction unless the command is
                ' enlisted in it.
                Using command As New SqlCommand(query, connection, transaction)
                    command.Parameters.AddWithValue("@summary_id", summaryId)
                    command.ExecuteNonQuery()
                End Using

                transaction.Commit()
            Catch ex As Exception
                transaction.Rollback()
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes one waypoint row from an AvgiftsPunkt. Navn is stored both as the name and as the
    ''' external reference, and the coordinates are stored twice: once as the live position and once
    ''' as the imported position. The return value is the affected-row count from ExecuteNonQuery,
    ''' which is 1 for one inserted row, not the new row's id. The connection must already be open.
    ''' </summary>
    Friend Function CreateEvdatixWaypoint(ByVal Waypoint As AvgiftsPunkt, systemName As String, connection As SqlConnection) As Integer
        Dim insertCommand As SqlCommand =
            New SqlCommand("insert into gps_fee_waypoint " _
                           & "(str_name, str_heading, dec_latitude, dec_longitude, str_checkpoint_group, int_checkpoint_tresholdwindow_minutes, str_external_system, str_external_reference, dec_imported_longitude, dec_imported_latitude) " _
                           & "values " _
                           & "(@Name, @Heading, @Latitude, @Longitude, @CheckpointGroup, @ThresholdWindow, @ExternalSystem, @ExternalReference, @ImportedLongitude, @ImportedLatitude)", connection)
        insertCommand.Parameters.AddWithValue("@Name", ToTextParameter(Waypoint.Navn))
        insertCommand.Parameters.AddWithValue("@Heading", ToTextParameter(Waypoint.Retning))
        insertCommand.Parameters.AddWithValue("@Latitude", ToDecimalParameter(Waypoint.Latitude))
        insertCommand.Parameters.AddWithValue("@Longitude", ToDecimalParameter(Waypoint.Longitude))
        insertCommand.Parameters.AddWithValue("@CheckpointGroup", ToTextParameter(Waypoint.Ring_id))
        ' A true Timesregel is stored as a 60-minute checkpoint window, and a false one as 0.
        insertCommand.Parameters.AddWithValue("@ThresholdWindow", ToIntParameter(If(Waypoint.Timesregel, 60, 0)))
        insertCommand.Parameters.AddWithValue("@ExternalSystem", ToTextParameter(systemName))
        insertCommand.Parameters.AddWithValue("@ExternalReference", ToTextParameter(Waypoint.Navn))
        insertCommand.Parameters.AddWithValue("@ImportedLongitude", ToDecimalParameter(Waypoint.Longitude))
        insertCommand.Parameters.AddWithValue("@ImportedLatitude", ToDecimalParameter(Waypoint.Latitude))
        Return insertCommand.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' The parameters are untyped, so every member access on them is late-bound at run time.
    ''' gpssummary must support indexing by column name, and connection must be a SqlConnection. The
    ''' method inserts one passage and returns its new id, read through OUTPUT INSERTED.id. It
    ''' leaves dec_charge_limited unset for PostprocessPassage to fill.
    ''' </summary>
    Friend Function CreateEvdatixPassage(ByRef waypointId, ByRef tollstation, ByRef gpssummary, ByRef connection) As Integer
        ' Only the first entry of Avgifter is charged. With Avgifter prices of 20 and 30, the
        ' charge is 20; with an empty or missing list, it stays 0.
        Dim currentCharge As Decimal = 0
        If tollstation.Avgifter IsNot Nothing AndAlso tollstation.Avgifter.Count > 0 Then
            currentCharge = tollstation.Avgifter(0).Pris
        End If

        ' Assuming tollstation.Passeringstid_Est is in the format "yyyyMMdd_HHmm"
        Dim dateObject As DateTime = DateTime.ParseExact(tollstation.Passeringstid_Est, "yyyyMMdd_HHmm", CultureInfo.InvariantCulture)
        ' ParseExact throws a FormatException when Passeringstid_Est does not match the pattern
        ' exactly. The source has no seconds, so the seconds always come out as 00.
        Dim timestamp As String = dateObject.ToString("yyyy-MM-dd HH:mm:ss")

        ' Get the time difference between the time_start and time_local_start. This approach works but it's undesireable 
        Dim timeStart = DateTime.Parse(gpssummary("time_start").ToString())
        Dim timeLocalStart = DateTime.Parse(gpssummary("time_local_start").ToString())
        ' The difference between the summary's local start and its start is added to every passage
        ' time. For example, a start of 06:00 with a local start of 07:00 gives +1 hour, so an
        ' 08:30 passage gets a local timestamp of 09:30. All passages in the summary use the
        ' offset taken at its start.
        Dim offset As TimeSpan = timeLocalStart - timeStart
        Dim newTimeLocal As DateTime = dateObject + offset
        Dim formattedTime As String = newTimeLocal.ToString("yyyy-MM-dd HH:mm:ss")

        ' This only writes a debug log, listing the values in the insert's column order with 0 in
        ' the literal columns; the actual insert below sends its values as parameters.
        Log.Debug("Creating evdatix passage with info: " & vbCrLf & " " &
                  toSQLint(gpssummary("int_resourcetype")) & ", " &
                  toSQLint(gpssummary("int_resource")) & ", " &
                  toSQLint(waypointId) & ", " &
                  "'" & toSQLstr(tollstation.Navn) & "'" & ", " &
                  toSQLint(gpssummary("int_category")) & ", " &
                  toSQLdec(tollstation.Latitude) & ", " &
                  toSQLdec(tollstation.Longitude) & ", " &
                  "'" & toSQLstr(timestamp) & "'" & ", " &
                  toSQLdec(currentCharge) & ", " &
                  toSQLint(gpssummary("id")) & ", " &
                  toSQLdec(0) & ", " &
                  toSQLint(If(tollstation.Timesregel, 60, 0)) & ", " & "'" & toSQLstr(tollstation.Ring_id) & "'" & ", " &
           toSQLint(0) & ", " &
           toSQLdec(0) & ", " &
           toSQLdec(tollstation.Mndtak) & ", " &
           toSQLint(0) & "")

        ' The daily cap, the checkpoint window, the checkpoint charge and the monthly cap are
        ' written as literal zeros. OUTPUT INSERTED.id returns the new identity as a one-row
        ' result, which ExecuteScalar reads.
        Dim insertStr As String =
"
        INSERT INTO gps_fee_passage (
            int_resourcetype, 
            int_resource, 
            int_gps_fee_waypoint, 
            str_name, 
            int_category, 
            dec_latitude, 
            dec_longitude, 
            time_timestamp, 
            time_local_timestamp,
            dec_charge, 
            int_gps_summary, 
            dec_daily_maxcharge, 
            int_tresholdwindow_minutes, 
            str_checkpoint_group, 
            int_checkpoint_tresholdwindow_minutes, 
            dec_charge_checkpoint, 
            dec_monthly_maxcharge, 
            int_monthly_maxpassagecount
        ) OUTPUT INSERTED.id VALUES (
            @ResourceType, 
            @Resource, 
            @WaypointId, 
            @Name, 
            @Category, 
            @Latitude, 
            @Longitude, 
            @Timestamp, 
            @LocalTimestamp, 
            @Charge, 
            @SummaryId, 
            0, 
            @ThresholdWindow, 
            @CheckpointGroup, 
            0, 
            0, 
            0, 
            @MonthlyMaxPassageCount
        )"

        Dim insertCommand As New SqlCommand(insertStr, connection)
        insertCommand.Parameters.AddWithValue("@ResourceType", ToIntParameter(gpssummary("int_resourcetype")))
        insertCommand.Parameters.AddWithValue("@Resource", ToIntParameter(gpssummary("int_resource")))
        insertCommand.Parameters.AddWithValue("@WaypointId", ToIntParameter(waypointId))
        insertCommand.Parameters.AddWithValue("@Name", ToTextParameter(tollstation.Navn))
        insertCommand.Parameters.AddWithValue("@Category", ToIntParameter(gpssummary("int_category")))
        insertCommand.Parameters.AddWithValue("@Latitude", ToDecimalParameter(tollstation.Latitude))
        insertCommand.Parameters.AddWithValue("@Longitude", ToDecimalParameter(tollstation.Longitude))
        ' Both timestamps are sent as "yyyy-MM-dd HH:mm:ss" strings rather than DateTime values,
        ' so SQL Server converts them to the column type.
        insertCommand.Parameters.AddWithValue("@Timestamp", timestamp)
        insertCommand.Parameters.AddWithValue("@LocalTimestamp", formattedTime)
        insertCommand.Parameters.AddWithValue("@Charge", currentCharge)
        insertCommand.Parameters.AddWithValue("@SummaryId", ToIntParameter(gpssummary("id")))
        ' A window of 0 makes PostprocessPassage skip its earlier-passage check, because it
        ' queries only when the window is greater than 0.
        insertCommand.Parameters.AddWithValue("@ThresholdWindow", ToIntParameter(If(tollstation.Timesregel, 60, 0)))
        insertCommand.Parameters.AddWithValue("@CheckpointGroup", ToTextParameter(tollstation.Ring_id))
        ' Mndtak goes through ToIntParameter, so Nothing becomes SQL NULL and a fractional value
        ' is rounded by Convert.ToInt32.
        insertCommand.Parameters.AddWithValue("@MonthlyMaxPassageCount", ToIntParameter(tollstation.Mndtak))

        ' ExecuteScalar returns the first column of the first row, which here is the id produced
        ' by the OUTPUT clause.
        Dim result As Object = insertCommand.ExecuteScalar()

        ' Convert and return the inserted ID
        Return Convert.ToInt32(result)
    End Function

    ''' <summary>
    ''' Nothing and DBNull both become DBNull.Value, so AddWithValue sends SQL NULL. A parameter
    ''' whose Value is Nothing is not sent at all, and the command then fails for lack of it.
    ''' Convert.ToInt32 rounds halves to even (2.5 becomes 2) and throws a FormatException on
    ''' non-numeric text.
    ''' </summary>
    Private Function ToIntParameter(value As Object) As Object
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return DBNull.Value
        Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The invariant culture matters only for string input: "59.5" is read with a dot as the
    ''' decimal separator whatever the thread culture is.
    ''' </summary>
    Private Function ToDecimalParameter(value As Object) As Object
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return DBNull.Value
        Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Unlike the two helpers above, this one never returns DBNull.Value, so a missing value is
    ''' written as text rather than as NULL.
    ''' </summary>
    Private Function ToTextParameter(value As Object) As String
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Recomputes one passage's limited charge and writes it back together with running day and
    ''' month totals. It reads the passage joined to its waypoint, and it compares the passage only
    ''' with the same vehicle's passages whose waypoints share the checkpoint group and external
    ''' system. It applies the vehicle's discount, the daily and monthly caps, the hour rule and the
    ''' monthly passage-count cap, in that order. It returns 1 when the passage is updated and 0
    ''' when the passage or its waypoint is not found.
    ''' </summary>
    Friend Function PostprocessPassage(passageId As Integer, connection As SqlConnection) As Integer
        ' Step 1: Read necessary values from the recently inserted passage
        Dim readCommand As New SqlCommand("
            SELECT p.dec_charge, 
                   p.int_monthly_maxpassagecount, 
                   p.dec_daily_maxcharge,
                   p.dec_monthly_maxcharge,
                   p.time_timestamp,
                   p.int_tresholdwindow_minutes,
                   wp.str_checkpoint_group,
                   wp.str_external_system,
                   p.int_resource
            FROM gps_fee_passage p
            JOIN gps_fee_waypoint wp ON p.int_gps_fee_waypoint = wp.id
            WHERE p.id = @PassageId", connection)
        readCommand.Parameters.AddWithValue("@PassageId", passageId)

        ' Because of the inner JOIN, a passage whose waypoint row is missing also yields no row.
        Dim reader As SqlDataReader = readCommand.ExecuteReader()
        If Not reader.Read() Then Return 0

        ' Each of these conversions needs a non-NULL column, because CDbl, CDate, CInt and CStr
        ' throw InvalidCastException on DBNull.
        Dim baseCharge As Double = CDbl(reader("dec_charge"))
        Dim monthlyMaxPassageCount As Double = CDbl(reader("int_monthly_maxpassagecount"))
        Dim dailyChargeLimit As Double = CDbl(reader("dec_daily_maxcharge"))
        Dim monthlyChargeLimit As Double = CDbl(reader("dec_monthly_maxcharge"))
        Dim timestamp As Date = CDate(reader("time_timestamp"))
        Dim thresholdMinutes As Integer = CInt(reader("int_tresholdwindow_minutes"))
        Dim checkpointGroup As String = CStr(reader("str_checkpoint_group"))
        Dim externalSystem As String = CStr(reader("str_external_system"))
        ' int_resource is kept as a string and later sent as a string parameter, so SQL Server
        ' converts it when comparing it with int_resource and vehicle.id.
        Dim resourceId As String = CStr(reader("int_resource"))
        ' The reader is closed before the next command, because a connection without MARS allows
        ' only one open reader at a time.
        reader.Close()

        ' The day and month ranges are half-open. For a passage at 08:30 on the 15th, the day runs
        ' from midnight on the 15th up to midnight on the 16th, and the month runs from the 1st up
        ' to, but not including, the 1st of the next month.
        Dim passageDay As Date = timestamp.Date
        Dim firstOfMonth As Date = New Date(timestamp.Year, timestamp.Month, 1)

        ' Step 2: Check for earlier passage within threshold window 
        ' If we find a passage no matter the info on the second, there is not going to be another passage of a higher charge. Therefor, this 
        ' Passage is the one with lower charge
        Dim hasPriorThresholdPassage As Boolean = False
        ' A window of 0 (a false Timesregel) skips the query, leaving hasPriorThresholdPassage
        ' False. The match is by checkpoint group and external system, so any waypoint in the same
        ' group counts, not only this one.
        If thresholdMinutes > 0 Then
            Dim thresholdStart As Date = timestamp.AddMinutes(-thresholdMinutes)
            ' Only the vehicle's own passages already charged (positive dec_charge_limited) count, and both bounds
            ' are exclusive. With a 60-minute window and a passage at 08:30, this looks for
            ' passages after 07:30 and before 08:30, excluding this one.
            Dim earlyPassageCheckCommand As New SqlCommand("
                SELECT TOP 1 1
                FROM gps_fee_passage p
                JOIN gps_fee_waypoint wp ON p.int_gps_fee_waypoint = wp.id
                WHERE wp.str_checkpoint_group = @CheckpointGroup
                  AND wp.str_external_system = @ExternalSystem
                  AND p.dec_charge_limited > 0 
                  AND p.time_timestamp > @ThresholdStart
                  AND p.time_timestamp < @CurrentTimestamp
                  AND p.id <> @PassageId
                  AND p.int_resource = @Resource", connection)
            earlyPassageCheckCommand.Parameters.AddWithValue("@CheckpointGroup", checkpointGroup)
            earlyPassageCheckCommand.Parameters.AddWithValue("@ExternalSystem", externalSystem)
            earlyPassageCheckCommand.Parameters.AddWithValue("@ThresholdStart", thresholdStart)
            earlyPassageCheckCommand.Parameters.AddWithValue("@CurrentTimestamp", timestamp)
            earlyPassageCheckCommand.Parameters.AddWithValue("@PassageId", passageId)
            earlyPassageCheckCommand.Parameters.AddWithValue("@Resource", resourceId)

            Using earlyreader As SqlDataReader = earlyPassageCheckCommand.ExecuteReader()
                ' TOP 1 1 only tests whether a row exists, so Read() returning True is the whole
                ' answer.
                hasPriorThresholdPassage = earlyreader.Read()
                If hasPriorThresholdPassage Then
                    Log.Debug("Passage " & passageId & " found an earlier passage within threshold window.")
                End If
            End Using
        End If

        ' Step 3: Calculate totals and passage count
        Dim chargeTotalCommand As New SqlCommand("
            SELECT 
                ISNULL(SUM(CASE WHEN time_timestamp >= @DayStart AND time_timestamp < @DayEnd THEN dec_charge_limited ELSE 0 END), 0) AS DayTotal,
                ISNULL(SUM(CASE WHEN time_timestamp >= @MonthStart AND time_timestamp < @MonthEnd THEN dec_charge_limited ELSE 0 END), 0) AS MonthTotal,
                COUNT(CASE WHEN time_timestamp >= @MonthStart AND time_timestamp < @MonthEnd AND dec_charge_limited > 0 THEN 1 ELSE NULL END) AS MonthlyPassageCount
            FROM gps_fee_passage
            WHERE int_gps_fee_waypoint IN (
                SELECT wp.id FROM gps_fee_waypoint wp
                WHERE wp.str_checkpoint_group = @CheckpointGroup
                  AND wp.str_external_system = @ExternalSystem
            )
            AND time_timestamp <= @Now 
            AND int_resource = @Resource 
            AND dec_charge_limited > 0", connection)

        ' The outer filter keeps only passages of this vehicle at or before this passage's
        ' timestamp that already have a positive limited charge. Later passages are not counted,
        ' and neither is any passage not yet postprocessed. @Now is the passage time, not the
        ' clock time.
        chargeTotalCommand.Parameters.AddWithValue("@CheckpointGroup", checkpointGroup)
        chargeTotalCommand.Parameters.AddWithValue("@ExternalSystem", externalSystem)
        chargeTotalCommand.Parameters.AddWithValue("@Now", timestamp)
        chargeTotalCommand.Parameters.AddWithValue("@DayStart", passageDay)
        chargeTotalCommand.Parameters.AddWithValue("@DayEnd", passageDay.AddDays(1))
        chargeTotalCommand.Parameters.AddWithValue("@MonthStart", firstOfMonth)
        chargeTotalCommand.Parameters.AddWithValue("@MonthEnd", firstOfMonth.AddMonths(1))
        chargeTotalCommand.Parameters.AddWithValue("@Resource", resourceId)

        Dim totalsReader As SqlDataReader = chargeTotalCommand.ExecuteReader()
        If Not totalsReader.Read() Then Return 0

        ' An aggregate with no GROUP BY returns one row even when nothing matches, and ISNULL and
        ' COUNT then give 0 for all three values.
        Dim accumulatedChargeToday As Double = CDbl(totalsReader("DayTotal"))
        Dim accumulatedChargeThisMonth As Double = CDbl(totalsReader("MonthTotal"))
        Dim monthlyPassageCount As Integer = CInt(totalsReader("MonthlyPassageCount"))
        Log.Debug("Passage: " & passageId & " Total fee for the day: " & accumulatedChargeToday)
        Log.Debug("Passage: " & passageId & " Total fee for the month: " & accumulatedChargeThisMonth)
        Log.Debug("Passage: " & passageId & " Total passages for the month: " & monthlyPassageCount)
        ' This reader is closed for the same one-reader rule before the discount query runs.
        totalsReader.Close()

        Dim query As String = "
            SELECT vehicle.dec_autopass_discount
            FROM vehicle
            WHERE vehicle.id = @vehicleId"

        Dim discount As Decimal = 0

        Using command As New SqlCommand(query, connection)
            command.Parameters.AddWithValue("@vehicleId", resourceId)
            Dim result = command.ExecuteScalar()
            If result IsNot Nothing AndAlso Not Convert.IsDBNull(result) Then
                ' The stored value is divided by 100, so 20 becomes 0.20 and a base of 50 becomes
                ' 40. Math.Max clamps the factor at 0, so 150 gives a charge of 0. A missing
                ' vehicle row or a NULL column leaves the discount at 0, and the charge is
                ' unchanged.
                discount = Convert.ToDecimal(result) / 100D ' Assuming stored as integer percentage
            End If
            Log.Debug("Applying discount of " & discount & ". Before: " & baseCharge & ". After: " & baseCharge * Math.Max(0, 1 - discount))
            baseCharge *= Math.Max(0, 1 - discount) ' Ensure non-negative result
        End Using

        ' Step 4: Apply daily and monthly reductions based on limits.
        ' This is done to remove unneccessary rows in invoice and is not desireable.
        Dim dailyReduction As Integer = 0
        Dim monthlyReduction As Integer = 0
        ' Example: a daily limit of 100, 90 already charged today and a base of 25 give 90 + 25 -
        ' 100 = 15, so the final charge is 10. CInt rounds to the nearest integer with halves to
        ' even, so a reduction of 14.5 becomes 14 even though charges are Doubles.
        If dailyChargeLimit > 0.0 Then
            dailyReduction = CInt(Math.Max(0, accumulatedChargeToday + baseCharge - dailyChargeLimit))
        End If
        ' The monthly reduction works the same way on the month's total. A limit of 100, 95
        ' already charged and a base of 25 give a reduction of 20.
        If monthlyChargeLimit > 0.0 Then
            monthlyReduction = CInt(Math.Max(0, accumulatedChargeThisMonth + baseCharge - monthlyChargeLimit))
        End If
        ' The larger reduction wins, so both caps hold at once. A limit of 0 turns that cap off,
        ' and CreateEvdatixPassage inserts both limits as 0, so passages it creates stay uncapped
        ' here unless the row is changed before this runs.
        Dim totalReduction As Integer = Math.Max(dailyReduction, monthlyReduction)

        ' Step 5: Calculate final charge
        Dim finalCharge As Double = Math.Max(0, baseCharge - totalReduction)

        Log.Debug("Passage: " & passageId & " Base charge for passage is: " & baseCharge)
        Log.Debug("Passage: " & passageId & " Daily limit: " & dailyChargeLimit)
        Log.Debug("Passage: " & passageId & " Monthly limit: " & monthlyChargeLimit)
        Log.Debug("Passage: " & passageId & " Base reduced by: " & totalReduction)
        ' If we have two passages in the hour window one of which is autopass, and the autopass has a discount, set charge to zero
        If hasPriorThresholdPassage AndAlso discount > 0 AndAlso baseCharge > 0 Then
            ' This condition tests this vehicle's discount, not the earlier passage's. A vehicle
            ' with a discount of 0 is charged in full even when an earlier passage falls in the
            ' window. A base charge that the discount already brought to 0 also skips this branch.
            finalCharge = 0
            Log.Debug("Charge set to zero because of hour rule with autopass")
        End If

        ' Zeroed passages are not counted in MonthlyPassageCount, so the count stops growing once
        ' it reaches the cap. With a cap of 40, passages with 0 to 39 earlier charged ones are
        ' billed (40 in all), and from the 41st on each is free.
        If monthlyMaxPassageCount > 0.0 AndAlso monthlyPassageCount >= monthlyMaxPassageCount Then
            ' ** If we have a monthly maxpass count, and it is reached, set charge to zero
            finalCharge = 0
            Log.Debug("Charge set to zero due to exceeding monthly maxpassage count")
        End If
        ' Step 6: Update the passage
        Dim updateCommand As New SqlCommand("
            UPDATE gps_fee_passage
            SET dec_charge_limited = @FinalCharge,
                dec_daily_charge_accumulated = @DayAccum,
                dec_monthly_charge_accumulated = @MonthAccum,
                int_monthly_passagecount_accumulated = @MonthlyCount

            WHERE id = @PassageId", connection)
        updateCommand.Parameters.AddWithValue("@FinalCharge", finalCharge)
        updateCommand.Parameters.AddWithValue("@DayAccum", accumulatedChargeToday + finalCharge)
        updateCommand.Parameters.AddWithValue("@MonthAccum", accumulatedChargeThisMonth + finalCharge)
        ' The stored day and month accumulators include this passage's final charge. The stored
        ' count is the number of earlier charged passages only: with 5 earlier ones, 5 is stored
        ' even when this passage is charged.
        updateCommand.Parameters.AddWithValue("@MonthlyCount", monthlyPassageCount)
        updateCommand.Parameters.AddWithValue("@PassageId", passageId)

        ' Returns the number of rows updated, 1 when the passage exists.
        Return updateCommand.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' The summary's own charge must be updated first, so that the parent's sum in
    ''' UpdateJoinedSummaries includes the new value. The result adds the affected rows of both
    ''' updates, 0 to 2 in all.
    ''' </summary>
    Friend Function UpdateSummaryFee(summaryId As Integer, connection As SqlConnection) As Integer
        Dim chargeLines As Integer = 0
        chargeLines += UpdateSummaryCharge(summaryId, connection)
        chargeLines += UpdateJoinedSummaries(summaryId, connection)
        Return chargeLines
    End Function
    ''' <summary>
    ''' Sets the summary's charge to the sum of the limited charges of its passages. With no
    ''' passages, or none postprocessed yet, it gets 0. NOLOCK lets the subquery read without
    ''' waiting on locks held by other transactions.
    ''' </summary>
    Private Function UpdateSummaryCharge(summaryId As Integer, connection As SqlConnection) As Integer
        Dim updateQuery As String = "
        UPDATE gps_summary
        SET dec_charge = (
            SELECT ISNULL(SUM(dec_charge_limited), 0)
            FROM gps_fee_passage WITH (NOLOCK)
            WHERE int_gps_summary = @SummaryId
        )
        WHERE id = @SummaryId"

        Dim updateCommand As New SqlCommand(updateQuery, connection)
        updateCommand.Parameters.AddWithValue("@SummaryId", summaryId)
        Return updateCommand.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Looks up the summary's int_joinreference and sets the row with that id to the sum of
    ''' dec_charge over every summary sharing that reference. For example, summaries with charges 30
    ''' and 45, both referencing row 10, give row 10 a charge of 75. A NULL reference matches no
    ''' row, so 0 is returned.
    ''' </summary>
    Private Function UpdateJoinedSummaries(summaryId As Integer, connection As SqlConnection) As Integer
        Dim updateQuery As String = "
        UPDATE gps_summary
        SET dec_charge = (
            SELECT ISNULL(SUM(dec_charge), 0)
            FROM gps_summary WITH (NOLOCK)
            WHERE int_joinreference = (
                SELECT int_joinreference
                FROM gps_summary WITH (NOLOCK)
                WHERE id = @SummaryId
            )
        )
        WHERE id = (
            SELECT int_joinreference
            FROM gps_summary WITH (NOLOCK)
            WHERE id = @SummaryId
        )"

        Dim updateCommand As New SqlCommand(updateQuery, connection)
        updateCommand.Parameters.AddWithValue("@SummaryId", summaryId)
        Return updateCommand.ExecuteNonQuery()
    End Function

    ' Method to create and return a VehicleDefinition object
    Public Function CreateVehicleDefinition(flags As NorwayPricelist) As VehicleDefinition
        ' Any of the three stays at its initial Nothing when no branch assigns it. With neither
        ' size flag set, the result has no size, no car type and a weight of 0.
        Dim vehicleSize As VehicleSize = Nothing
        Dim smallCarType As SmallCarType = Nothing
        Dim largeCarType As LargeCarType = Nothing

        Dim grossWeight As Decimal = 0.0D

        If (flags And NorwayPricelist.SmallVehicle) = NorwayPricelist.SmallVehicle Then
            ' Smallcar Setup
            vehicleSize = VehicleSize.Small
            grossWeight = 6
            ' Fuel flags are tested in a fixed order: Gasoline, Diesel, Electric, PlugInHybrid,
            ' then Hydrogen. SmallVehicle with both PlugInHybrid and Electric (16 + 64 + 128)
            ' therefore becomes Electric.
            If (flags And NorwayPricelist.Gasoline) = NorwayPricelist.Gasoline Then
                smallCarType = SmallCarType.Gasoline
            ElseIf (flags And NorwayPricelist.Diesel) = NorwayPricelist.Diesel Then
                smallCarType = SmallCarType.Diesel
            ElseIf (flags And NorwayPricelist.Electric) = NorwayPricelist.Electric Then
                smallCarType = SmallCarType.Electric
            ElseIf (flags And NorwayPricelist.PlugInHybrid) = NorwayPricelist.PlugInHybrid Then
                smallCarType = SmallCarType.ChargableHybrid
            ElseIf (flags And NorwayPricelist.Hydrogen) = NorwayPricelist.Hydrogen Then
                smallCarType = SmallCarType.Hydrogen
            End If
        ElseIf (flags And NorwayPricelist.LargeVehicle) = NorwayPricelist.LargeVehicle Then
            ' Largecar Setup
            vehicleSize = VehicleSize.Large
            grossWeight = 10
            ' The order here is EuroVI, EuroV, Electric, then PlugInHybrid. LargeVehicle with both
            ' EuroVI and EuroV (32 + 512 + 2) becomes EuroVI, and a large vehicle with only
            ' Hydrogen, Gasoline or Diesel keeps a car type of Nothing.
            If (flags And NorwayPricelist.EuroVI) = NorwayPricelist.EuroVI Then
                largeCarType = LargeCarType.EuroVI
            ElseIf (flags And NorwayPricelist.EuroV) = NorwayPricelist.EuroV Then
                largeCarType = LargeCarType.EuroV
            ElseIf (flags And NorwayPricelist.Electric) = NorwayPricelist.Electric Then
                largeCarType = LargeCarType.Electric
            ElseIf (flags And NorwayPricelist.PlugInHybrid) = NorwayPricelist.PlugInHybrid Then
                largeCarType = LargeCarType.ChargableHybrid
            End If
        End If
        ' Only the type matching the chosen size is set, so a small vehicle always carries a
        ' largeCarType of Nothing, and the reverse for a large vehicle.
        Return New VehicleDefinition(vehicleSize, smallCarType, largeCarType, grossWeight)
    End Function

    ''' <summary>
    ''' Returns Nothing when the vehicle is missing or the column is NULL. Opens a closed connection
    ''' and leaves it open.
    ''' </summary>
    Public Function GetGpsFeePriceListNorway(vehicleId As Integer, connection As SqlConnection) As Integer?
        If connection.State = ConnectionState.Closed Then
            connection.Open()
        End If

        Dim priceList As Integer? = Nothing

        Dim query As String = "
        SELECT vehicle.int_gps_fee_pricelist_norway
        FROM vehicle
        WHERE vehicle.id = @vehicleId
    "

            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@vehicleId", vehicleId)

                Dim result = command.ExecuteScalar()

                ' Convert potential DBNull to Nullable Integer
                If result IsNot Nothing AndAlso Not Convert.IsDBNull(result) Then
                    ' ExecuteScalar yields Nothing when no vehicle row matches and DBNull when the
                    ' column is NULL; the check turns both into an unset result.
                    priceList = Convert.ToInt32(result)
                End If
            End Using
        Return priceList
    End Function

    ''' <summary>
    ''' Rebuilds the salesman links for one summary from beacon data recorded during the trip. It
    ''' first deletes the summary's gps_summary_salesman rows, then counts per-salesman messages and
    ''' keeps every salesman whose count reaches 75% of the highest. When two or more pass, they are
    ''' inserted as rows; when exactly one passes, it becomes int_salesman if that is still NULL or
    ''' 0. Phases 2 and 3 commit together or roll back together.
    ''' </summary>
    Public Sub ProcessBeacons(summaryId As Integer, connection As SqlConnection)
        If connection.State = ConnectionState.Closed Then
            connection.Open()
        End If
        Log.Information($"Assigning beacons for summary {summaryId}")
        ' Phase 1: Delete existing rows from gps_summary_salesman for this summary
        Dim deleteQuery As String =
        "
            DELETE FROM gps_summary_salesman
            WHERE int_gps_summary = @summary_id;
        "

        ' The delete runs before the transaction and outside it, so it is already committed when
        ' Phase 2 starts, and a rollback below does not bring the rows back.
        Using deleteCmd As New SqlCommand(deleteQuery, connection)
            deleteCmd.Parameters.AddWithValue("@summary_id", summaryId)
            Dim rows As Integer = deleteCmd.ExecuteNonQuery()

            If rows > 0 Then
                Log.Information($"[INFO] Deleted beacon entries when re-processing beacons. Rows affected: {rows}")
            End If
        End Using

        Using transaction As SqlTransaction = connection.BeginTransaction()
            Try
                ' Phase 2: Insert salesmen into gps_summary_salesman only when more than one passes the filter
                Dim insertQuery As String =
                "
                        WITH summary AS (
                            SELECT top 1 id, int_gps_start, int_gps_stop, int_resource, int_salesman
                            FROM gps_summary
                            WHERE id = @summary_id
                        ),
                        vehicle_info AS (
                            SELECT v.id AS vehicle_id, v.int_gpsunit, v.int_company
                            FROM vehicle v
                            WHERE v.id = (SELECT int_resource FROM summary)
                        ),
                        matched_resources AS (
                            SELECT gps.int_resource
                            FROM gps
                            JOIN gpsunit_resource gur
                                ON gur.int_gpsunit = gps.int_resource
                               AND (gur.time_end IS NULL OR gur.time_end > GETDATE())
                            WHERE gps.int_resourcetype = 6
                              AND gps.id IN (
                                  SELECT int_gps
                                  FROM gps_reference gr
                                  WHERE int_gps BETWEEN 
                                      (SELECT int_gps_start FROM summary) AND 
                                      (SELECT int_gps_stop FROM summary)
                                    AND gr.str_reference IN (
                                        SELECT gu.str_imei
                                        FROM gpsunit gu
                                        WHERE gu.id = (SELECT int_gpsunit FROM vehicle_info)
                                          AND gu.int_company = (SELECT int_company FROM vehicle_info)
                                    )
                              )
                        ),
                        salesman_counts AS (
                            SELECT gur.int_resource AS salesman_id, COUNT(*) AS msg_count
                            FROM matched_resources mr
                            JOIN gpsunit_resource gur ON gur.int_gpsunit = mr.int_resource
                            WHERE gur.time_end IS NULL OR gur.time_end > GETDATE()
                            GROUP BY gur.int_resource
                        ),
                        max_count AS (
                            SELECT MAX(msg_count) AS top_count FROM salesman_counts
                        ),
                        top_candidates AS (
                            SELECT sc.salesman_id, sc.msg_count
                            FROM salesman_counts sc
                            CROSS JOIN max_count mc
                            WHERE sc.msg_count >= mc.top_count * 0.75
                        ),
                        candidate_check AS (
                            SELECT COUNT(*) AS cnt FROM top_candidates
                        )
                        INSERT INTO gps_summary_salesman (int_gps_summary, int_salesman)
                        SELECT s.id, tc.salesman_id
                        FROM summary s
                        JOIN top_candidates tc ON 1 = 1
                        WHERE (SELECT cnt FROM candidate_check) > 1
                        AND (s.int_salesman IS NULL OR tc.salesman_id <> s.int_salesman);"

                Using insertCmd As New SqlCommand(insertQuery, connection, transaction)
                    insertCmd.Parameters.AddWithValue("@summary_id", summaryId)
                    ' A candidate equal to the summary's current int_salesman is not inserted, and
                    ' a NULL int_salesman lets every candidate through. When cnt is 1, this
                    ' statement inserts nothing.
                    insertCmd.ExecuteNonQuery()
                End Using

                ' Phase 3: If only one salesman passes the filter, update gps_summary.int_salesman directly
                Dim updateQuery As String =
                "
                        WITH summary AS (
                            SELECT top 1 id, int_gps_start, int_gps_stop, int_resource
                            FROM gps_summary
                            WHERE id = @summary_id
                        ),
                        vehicle_info AS (
                            SELECT v.id AS vehicle_id, v.int_gpsunit, v.int_company
                            FROM vehicle v
                            WHERE v.id = (SELECT int_resource FROM summary)
                        ),
                        matched_resources AS (
                            SELECT gps.int_resource
                            FROM gps
                            JOIN gpsunit_resource gur
                                ON gur.int_gpsunit = gps.int_resource
                               AND (gur.time_end IS NULL OR gur.time_end > GETDATE())
                            WHERE gps.int_resourcetype = 6
                              AND gps.id IN (
                                  SELECT int_gps
                                  FROM gps_reference gr
                                  WHERE int_gps BETWEEN 
                                      (SELECT int_gps_start FROM summary) AND 
                                      (SELECT int_gps_stop FROM summary)
                                    AND gr.str_reference IN (
                                        SELECT gu.str_imei
                                        FROM gpsunit gu
                                        WHERE gu.id = (SELECT int_gpsunit FROM vehicle_info)
                                          AND gu.int_company = (SELECT int_company FROM vehicle_info)
                                    )
                              )
                        ),
                        salesman_counts AS (
                            SELECT gur.int_resource AS salesman_id, COUNT(*) AS msg_count
                            FROM matched_resources mr
                            JOIN gpsunit_resource gur ON gur.int_gpsunit = mr.int_resource
                            WHERE gur.time_end IS NULL OR gur.time_end > GETDATE()
                            GROUP BY gur.int_resource
                        ),
                        max_count AS (
                            SELECT MAX(msg_count) AS top_count FROM salesman_counts
                        ),
                        top_candidates AS (
                            SELECT sc.salesman_id, sc.msg_count
                            FROM salesman_counts sc
                            CROSS JOIN max_count mc
                            WHERE sc.msg_count >= mc.top_count * 0.75
                        ),
                        candidate_check AS (
                            SELECT COUNT(*) AS cnt FROM top_candidates
                        )
                        UPDATE gs
                        SET int_salesman = (SELECT TOP 1 tc.salesman_id FROM top_candidates tc)
                        FROM gps_summary gs
                        JOIN summary s ON gs.id = s.id
                        WHERE (SELECT cnt FROM candidate_check) = 1
                        AND (gs.int_salesman IS NULL OR gs.int_salesman = 0);
                        "

                ' With exactly one candidate, TOP 1 without ORDER BY can only return that one row.
                ' With no beacon data at all, max_count is NULL and no candidate passes, so
                ' neither Phase 2 nor Phase 3 writes anything.
                Using updateCmd As New SqlCommand(updateQuery, connection, transaction)
                    updateCmd.Parameters.AddWithValue("@summary_id", summaryId)
                    updateCmd.ExecuteNonQuery()
                End Using

                ' The commit makes the Phase 2 insert and the Phase 3 update visible together.
                transaction.Commit()
            Catch ex As Exception
                ' Any failure in Phase 2 or 3 undoes both of them before the exception is rethrown
                ' to the caller.
                transaction.Rollback()
                Throw
            End Try
        End Using
    End Sub

End Module
