Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net.Sockets

' The socket readers, the gps insert, the purge and the address text the GPS server calls.
Partial Public Class rekylgpsserver

    ' Trip settings, like the Shared settings in rekylgpsserver.Listener.vb given by the server's configuration.
    Private Shared adjustmenttolerancemeters As Integer
    Private Shared addressCacheCoordOffset As Decimal
    Private Shared maximumaverageheadingdeviation As Decimal
    Private Shared minimumcoordinateradiusmeters As Decimal
    Private Shared lastDeleteStopwatch As Stopwatch = Stopwatch.StartNew()

    ''' <summary>
    ''' Gives the server the settings the program reads with its others (TorraNor's
    ''' ReadSystemConfiguration) and empty unit, rejection and trigger tables. The program then runs
    ''' GPSServer and AddressLookup on threads of their own and calls StopServer when it ends.
    ''' </summary>
    Public Sub New(dsn As String, systemid As String, port As Integer, adminEmail As String, smtpserver As String, smtpserver_username As String, smtpserver_password As String, exportcoords As Boolean, adjustmenttolerancemeters As Integer, addressCacheCoordOffset As Decimal, maximumaverageheadingdeviation As Decimal, minimumcoordinateradiusmeters As Decimal)
        rekylgpsserver.DSN = dsn
        rekylgpsserver.systemid = systemid
        GPS_PORT = port
        rekylgpsserver.adminEmail = adminEmail
        rekylgpsserver.smtpserver = smtpserver
        rekylgpsserver.smtpserver_username = smtpserver_username
        rekylgpsserver.smtpserver_password = smtpserver_password
        rekylgpsserver.exportcoords = exportcoords
        rekylgpsserver.adjustmenttolerancemeters = adjustmenttolerancemeters
        rekylgpsserver.addressCacheCoordOffset = addressCacheCoordOffset
        rekylgpsserver.maximumaverageheadingdeviation = maximumaverageheadingdeviation
        rekylgpsserver.minimumcoordinateradiusmeters = minimumcoordinateradiusmeters
        gpsunitdata = New Hashtable()
        rejectedgpslist = New Hashtable()
        triggerList = New Hashtable()
        Stopped = False
    End Sub

    ''' <summary>One byte; a unit that closed the connection ends the read with a SocketException.</summary>
    Public Shared Function readByteInteger(ByRef socket As Socket) As Integer
        Dim b(0) As Byte
        If socket.Receive(b) = 0 Then Throw New SocketException(SocketError.ConnectionReset)
        Return b(0)
    End Function

    ''' <summary>Teltonika numbers are big-endian: 01 02 gives 258.</summary>
    Public Shared Function readTwoByteInteger(ByRef socket As Socket) As Integer
        Return readByteInteger(socket) * 256 + readByteInteger(socket)
    End Function

    Public Shared Function readFourByteInteger(ByRef socket As Socket) As Long
        Return readTwoByteInteger(socket) * 65536L + readTwoByteInteger(socket)
    End Function

    ''' <summary>Codec 8: a signed four-byte number of 1/10000000 degrees.</summary>
    Public Shared Function readCoordinate(ByRef socket As Socket) As Double
        Return signed(readFourByteInteger(socket)) / 10000000.0
    End Function

    ''' <summary>Codec 7: degrees as a four-byte IEEE 754 float.</summary>
    Public Shared Function readCoordinateIEEE754(ByRef socket As Socket) As Double
        Return BitConverter.ToSingle(BitConverter.GetBytes(CUInt(readFourByteInteger(socket))), 0)
    End Function

    ''' <summary>Eight bytes of milliseconds since 1970-01-01 UTC.</summary>
    Public Shared Function readTimestamp(ByRef socket As Socket) As Date
        Return New Date(1970, 1, 1).AddMilliseconds(readFourByteInteger(socket) * 4294967296L + readFourByteInteger(socket))
    End Function

    ''' <summary>IO 72: a signed four-byte number of 1/10 degrees Celsius.</summary>
    Public Shared Function readTemperature(ByRef socket As Socket) As Double
        Return signed(readFourByteInteger(socket)) / 10
    End Function

    Private Shared Function signed(value As Long) As Long
        Return If(value > Integer.MaxValue, value - 4294967296L, value)
    End Function

    ''' <summary>
    ''' Stores one fix as a gps row of the vehicle (resource type 5), or of the unit (6) when no
    ''' vehicle has it. The values come as SQL text: "null" when absent, the timestamp quoted. Opens
    ''' and closes conn.
    ''' </summary>
    Public Shared Sub insertNewCoordinate(conn As SqlConnection, IMEI As String, int_gpsunit As Integer, int_vehicle As Integer, time_timestamp As String, dec_latitude As String, dec_longitude As String, dec_heading As String, dec_speed As String, int_flags As Integer, int_satellites As String, int_gsmsignal As String, int_voltage As String, dec_temperature As String, str_badge As String, int_tagvalue As Integer, int_salesman As Integer, int_eventpriority As String, int_vehicleflags As Integer)
        Dim timestamp = Replace(time_timestamp, "'", "")
        Dim cmd As New SqlCommand("insert into gps (int_resourcetype, int_resource, time_timestamp, dec_latitude, dec_longitude, dec_heading, dec_speed, int_flags, int_satellites, int_gsmsignal, int_voltage, dec_temperature, str_badge, int_salesman, int_processed, time_received) values (@type, @resource, @time, @lat, @lon, @heading, @speed, @flags, @satellites, @gsmsignal, @voltage, @temperature, @badge, @salesman, 0, getutcdate())", conn)
        cmd.Parameters.AddWithValue("@type", If(int_vehicle > 0, 5, 6))
        cmd.Parameters.AddWithValue("@resource", If(int_vehicle > 0, int_vehicle, int_gpsunit))
        cmd.Parameters.AddWithValue("@time", If(IsDate(timestamp), CDate(timestamp), DBNull.Value))
        cmd.Parameters.AddWithValue("@lat", sqlNumber(dec_latitude))
        cmd.Parameters.AddWithValue("@lon", sqlNumber(dec_longitude))
        cmd.Parameters.AddWithValue("@heading", sqlNumber(dec_heading))
        cmd.Parameters.AddWithValue("@speed", sqlNumber(dec_speed))
        cmd.Parameters.AddWithValue("@flags", int_flags)
        cmd.Parameters.AddWithValue("@satellites", sqlNumber(int_satellites))
        cmd.Parameters.AddWithValue("@gsmsignal", sqlNumber(int_gsmsignal))
        cmd.Parameters.AddWithValue("@voltage", sqlNumber(int_voltage))
        cmd.Parameters.AddWithValue("@temperature", sqlNumber(dec_temperature))
        cmd.Parameters.AddWithValue("@badge", If(str_badge = "", DBNull.Value, str_badge))
        cmd.Parameters.AddWithValue("@salesman", int_salesman)
        conn.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            conn.Close()
        End Try
        ' A vehicle's fix also goes to the Zennoto export (ZalsaLioExternalSyncZennoto) when the server exports coordinates.
        If exportcoords AndAlso int_vehicle > 0 AndAlso IsNumeric(dec_latitude) AndAlso IsNumeric(dec_longitude) AndAlso IsDate(timestamp) Then
            ZalsaLio.ExternalSync.Zennoto.Service.Instance.Add(CDbl(dec_longitude), CDbl(dec_latitude), If(IsNumeric(dec_speed), CDbl(dec_speed), 0), If(IsNumeric(dec_heading), CDbl(dec_heading), 0), CStr(int_vehicle), CDate(timestamp))
        End If
    End Sub

    Private Shared Function sqlNumber(value As String) As Object
        Return If(IsNumeric(value), CDec(value), DBNull.Value)
    End Function

    ''' <summary>
    ''' Deletes the points older than the 120 days AddressLookup looks back over, which no pass
    ''' summarises any more. Opens and closes conn; an error is logged.
    ''' </summary>
    Private Shared Sub deleteOldGPSdata(conn As SqlConnection)
        Try
            conn.Open()
            Dim cmd As New SqlCommand("delete from gps where time_timestamp < dateadd(d, -120, getutcdate())", conn)
            cmd.CommandTimeout = 900
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Serilog.Log.Error(ex, "deleteOldGPSdata")
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>No address service is named, so a point's address is its coordinates as text.</summary>
    Private Shared Function lookupAddress(lat As Object, lon As Object, ByRef address As String) As Boolean
        address = CDec(lat).ToString(CultureInfo.InvariantCulture) & ", " & CDec(lon).ToString(CultureInfo.InvariantCulture)
        Return True
    End Function

End Class
