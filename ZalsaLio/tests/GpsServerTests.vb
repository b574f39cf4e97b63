Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports ZalsaLio

Public Class GpsServerTests
    ''' <summary>
    ''' Splits value into size bytes, most significant first, keeping only the low size bytes; for
    ''' example, BigEndian(15, 2) gives {0, 15}.
    ''' </summary>
    Private Shared Function BigEndian(value As Long, size As Integer) As Byte()
        Return Enumerable.Range(0, size).Select(Function(i) CByte((value >> (8 * (size - 1 - i))) And &HFF)).ToArray()
    End Function

    ''' <summary>
    ''' A Teltonika unit's connection through the server's handler: IMEI handshake, one codec 8
    ''' record, the record-count acknowledgement and the gps row, with the server made as the
    ''' program makes it.
    ''' </summary>
    <Fact>
    Public Sub TeltonikaCodec8Packet_IsAcceptedStoredAsAGpsRowAndAcknowledged()
        Dim dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If dsn Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        Dim server As New rekylgpsserver(dsn, "1", 0, "", "", "", "", False, 0, 0, 180, 0)
        ' "35", nine random digits and "0000" always make 15 characters, the length the handshake
        ' below announces.
        Dim imei = "35" & New Random().Next(100000000, 999999999) & "0000", unit As Integer
        Using connection As New SqlConnection(dsn)
            connection.Open()
            Dim cmd As New SqlCommand("insert into gpsunit (str_imei, int_deleted) values (@imei, 0)", connection)
            cmd.Parameters.AddWithValue("@imei", imei)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "select id from gpsunit where str_imei = @imei"
            ' The unit's id is how the final query finds the stored row (int_resource, with
            ' resourcetype 6).
            unit = CInt(cmd.ExecuteScalar())
        End Using
        ' A codec 8 AVL payload: codec 8, one record, the time in milliseconds since 1970,
        ' priority 0, longitude then latitude (read back divided by 10^7, so 593293000 gives
        ' 59.3293), altitude, angle 90, 9 satellites, speed 50, no event IO, two IOs (one 1-byte
        ' IO 21 = 4, one 2-byte IO 66 = 12500), no 4- or 8-byte IOs, then the record count 1
        ' again.
        Dim record = {BigEndian(8, 1), BigEndian(1, 1), BigEndian(CLng((New Date(2024, 1, 31, 12, 0, 0) - New Date(1970, 1, 1)).TotalMilliseconds), 8), BigEndian(0, 1),
            BigEndian(180686000, 4), BigEndian(593293000, 4), BigEndian(30, 2), BigEndian(90, 2), BigEndian(9, 1), BigEndian(50, 2),
            BigEndian(0, 1), BigEndian(2, 1), New Byte() {1, 21, 4}, New Byte() {1, 66}, BigEndian(12500, 2), New Byte() {0, 0, 1}}.SelectMany(Function(b) b).ToArray()
        ' Framing: four zero bytes, the payload length, the payload, then four zero bytes in the
        ' trailing checksum field.
        Dim packet = BigEndian(0, 4).Concat(BigEndian(record.Length, 4)).Concat(record).Concat(BigEndian(0, 4)).ToArray()
        ' Port 0 lets the system pick a free port; the listener only hands over one accepted
        ' socket.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Using device As New TcpClient()
            device.Connect(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            ' Connect completes through the listen backlog, so AcceptSocket returns at once and
            ' the handler gets the server side while the test drives the client side.
            Call New rekylgpsserver.GPSHandler().startClient(listener.AcceptSocket())
            listener.Stop()
            Dim stream = device.GetStream()
            ' Makes a missing answer fail the read after 20 seconds instead of hanging the test.
            stream.ReadTimeout = 20000
            Dim hello = BigEndian(15, 2).Concat(Text.Encoding.ASCII.GetBytes(imei)).ToArray()
            stream.Write(hello, 0, hello.Length)
            ' The handler answers the IMEI handshake with the single byte 1.
            Assert.Equal(1, stream.ReadByte())
            stream.Write(packet, 0, packet.Length)
            ' The acknowledgement is the accepted record count as four big-endian bytes.
            Assert.Equal({0, 0, 0, 1}, New BinaryReader(stream).ReadBytes(4).Select(Function(b) CInt(b)))
        End Using
        Using connection As New SqlConnection(dsn)
            connection.Open()
            Dim cmd As New SqlCommand("select time_timestamp, dec_latitude, dec_longitude, dec_heading, dec_speed, int_satellites, int_gsmsignal, int_voltage from gps where int_resourcetype = 6 and int_resource = @unit", connection)
            cmd.Parameters.AddWithValue("@unit", unit)
            Using reader = cmd.ExecuteReader()
                Assert.True(reader.Read())
                Assert.Equal(New Date(2024, 1, 31, 12, 0, 0), reader.GetDateTime(0))
                ' Columns 1 to 7 are compared as decimals, in query order, with latitude,
                ' longitude, angle, speed, satellites and IO 21 and IO 66 values.
                Assert.Equal({59.3293D, 18.0686D, 90D, 50D, 9D, 4D, 12500D}, Enumerable.Range(1, 7).Select(Function(i) CDec(reader(i))))
                ' Exactly one row must exist for the new unit.
                Assert.False(reader.Read())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A Teltonika unit that resets its connection right after sending its IMEI, so that the
    ''' server's answer fails, has its socket closed by the server.
    ''' </summary>
    <Fact>
    Public Sub TeltonikaUnitResettingItsConnectionBeforeTheAnswer_HasItsSocketClosed()
        Dim dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If dsn Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        Dim server As New rekylgpsserver(dsn, "1", 0, "", "", "", "", False, 0, 0, 180, 0)
        Dim imei = "35" & New Random().Next(100000000, 999999999) & "0000"
        Using connection As New SqlConnection(dsn)
            connection.Open()
            Dim cmd As New SqlCommand("insert into gpsunit (str_imei, int_deleted) values (@imei, 0)", connection)
            cmd.Parameters.AddWithValue("@imei", imei)
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Not in a Using block, because it is closed by hand below.
        Dim device As New TcpClient()
        device.Connect(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim accepted = listener.AcceptSocket()
        listener.Stop()
        Call New rekylgpsserver.GPSHandler().startClient(accepted)
        Dim hello = BigEndian(15, 2).Concat(Text.Encoding.ASCII.GetBytes(imei)).ToArray()
        device.GetStream().Write(hello, 0, hello.Length)
        ' A zero linger timeout makes Close send a reset rather than a normal shutdown, so the
        ' handler's answer to the handshake fails.
        device.LingerState = New LingerOption(True, 0)
        device.Close()
        Dim closed = False
        ' Polls for up to ten seconds (100 × 100 ms); Available throws ObjectDisposedException
        ' only once the handler has closed its socket, while a SocketException from the reset
        ' itself just keeps the loop polling.
        For i = 1 To 100
            Threading.Thread.Sleep(100)
            Try
                Dim available = accepted.Available
            Catch disposed As ObjectDisposedException
                closed = True
                Exit For
            Catch reset As SocketException
            End Try
        Next
        Assert.True(closed)
    End Sub
End Class
