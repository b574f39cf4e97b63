Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Web
Imports System.Math
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Mail
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class rekylgpsserver
    ''' <summary>
    ''' Bit 128 is added to the status of Queclink GTNMR reports whose field 5 is "1".
    ''' </summary>
    Private Const gpsFlagMovement As Int32 = &H80
    ''' <summary>
    ''' Window size given to every new unitdata entry, from both the binary and the ASCII path.
    ''' </summary>
    Private Const minavgmaxwindow As Int32 = 1000

    Private Shared systemid As String
    Private Shared DSN As String
    Private GPSListener As TcpListener
    ''' <summary>
    ''' Equals 15. Only unknown IMEIs of exactly this length trigger the notice mail in
    ''' getIMEIstatus.
    ''' </summary>
    Private Const standardIMEILength As Integer = &HF
    Private Shared GPS_PORT As Integer
    Private Shared adminEmail As String
    Private Shared smtpserver As String
    Private Shared smtpserver_username As String
    Private Shared smtpserver_password As String
    Private Shared exportcoords As Boolean
    ''' <summary>
    ''' Shared by every connection handler and keyed by IMEI string.
    ''' </summary>
    Private Shared gpsunitdata As Hashtable

    ''' <summary>
    ''' Maps an IMEI to the time its last notice mail was sent. getIMEIstatus uses it to limit mails
    ''' to one per 60 minutes per IMEI.
    ''' </summary>
    Private Shared rejectedgpslist As Hashtable
    ''' <summary>
    ''' Checked only between accepts. AcceptSocket blocks, so a stop takes effect after the next
    ''' incoming connection.
    ''' </summary>
    Private Shared Stopped As Object

#Region "gps"
    ''' <summary>
    ''' Asks the offset web service about a position and time and returns its "offset" field as an
    ''' Integer. The return type is Object. Any failure, whether network, JSON or a missing field,
    ''' gives 0, so callers cannot tell a zero offset from an error.
    ''' </summary>
    Public Function getTimeZoneOffset(dec_latitude As Object, dec_longitude As Object, time_timestamp As Object)
        Dim offset = 0
        Try

            Const credentialStringRaw = "SHAREDSECRET:YOUR_SHARED_SECRET_HERE"
            ' The credential string is Base64-encoded with the system default encoding to form the
            ' Basic authorization header.
            Dim credentialString = Convert.ToBase64String(Encoding.Default.GetBytes(credentialStringRaw))

            Using client = New WebClient()
                client.Encoding = Encoding.UTF8
                client.Headers.Add(HttpRequestHeader.Authorization, $"Basic {credentialString}")
                ' Commas in the coordinates become dots, so values formatted with a decimal comma
                ' still give a valid query.
                Dim result = JObject.Parse(client.DownloadString(String.Format(ZalsaLio.Core.Types.OutsideHost.Url("https://admin.gps-timezone.example/api/gps/utc-offset?latitude={0}&longitude={1}&timestamp={2}"), Replace(dec_latitude, ",", "."), Replace(dec_longitude, ",", "."), time_timestamp)))
                offset = CInt(result.Item("offset"))
            End Using
        Catch
            offset = 0
        End Try

        Return offset
    End Function

    ''' <summary>
    ''' Starts the TCP listener on all interfaces. If the listener cannot start, it logs and returns
    ''' without accepting anything. Otherwise it loops, handing each accepted socket to a new
    ''' GPSHandler. An exception in the loop ends the loop and is logged without its details.
    ''' </summary>
    Public Sub GPSServer()

        Try
            GPSListener = New TcpListener(System.Net.IPAddress.Any, GPS_PORT)

            GPSListener.Start()
            Serilog.Log.Information("GPS server started on port {GPS_PORT}", GPS_PORT)

            ' Start the pipeline if it should be running
            If exportcoords Then
                ' The coordinate export service starts only when exportcoords is set, and only
                ' after the listener has started.
                Serilog.Log.Information("Starting service to export coordinates to zennoto")
                ZalsaLio.ExternalSync.Zennoto.Service.Instance.Start()
            End If

        Catch ex As Exception
            Serilog.Log.Error(ex, "Could not start TcpListener on port {GPS_PORT}", GPS_PORT)
            Exit Sub
        End Try

        Try
            While True
                If Stopped Then
                    ' Server stopped
                    Exit While
                End If

                Dim incomingGPSHandler As New GPSHandler
                incomingGPSHandler.startClient(GPSListener.AcceptSocket)
            End While
        Catch ex As Exception
            Serilog.Log.Error("Error in server loop")
        End Try
    End Sub

    ''' <summary>
    ''' Handles one comma-separated ASCII report. Only GTSTR, GTCTN and GTNMR are processed; any
    ''' other type is ignored without a log line. Fields are read by position, and a short message
    ''' throws an index error that the Catch logs.
    ''' </summary>
    Public Shared Sub parseQueclinkMessage(ByVal message As String, ByRef IMEI As String)

        Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] parseQueclinkMessage: " & message)

        Try
            Dim str() As String = Split(message, ",")
            If (str(0) = "+RESP:GTSTR" Or str(0) = "+RESP:GTCTN" Or str(0) = "+RESP:GTNMR") Then
                IMEI = str(2)

                ' Creates the unitdata entry even for IMEIs that getIMEIstatus will reject.
                If Not gpsunitdata.ContainsKey(IMEI) Then gpsunitdata.Add(IMEI, New unitdata(minavgmaxwindow))

                Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI)

                Dim int_gpsunit As Integer = 0
                Dim int_vehicle As Integer = 0
                Dim int_vehicleflags As Integer = 0
                Dim IMEIstatus = getIMEIstatus(IMEI, int_gpsunit, int_vehicle, int_vehicleflags)
                If (IMEIstatus > 0) Then

                    Dim time_eventtime = "'2000-01-01 00:00:00'"
                    ' Field 15 is fourteen digits in year, month, day, hour, minute, second order.
                    ' It is split by position into a quoted SQL datetime literal.
                    If str(15) <> "" Then time_eventtime = "'" & Left(str(15), 4) & "-" & Mid(str(15), 5, 2) & "-" & Mid(str(15), 7, 2) & " " & Mid(str(15), 9, 2) & ":" & Mid(str(15), 11, 2) & ":" & Mid(str(15), 13, 2) & "'"

                    Dim str_address As String = "null"
                    Dim dec_latitude As String = "0"
                    ' Val reads the leading number with a dot decimal, so a value with trailing
                    ' text still parses.
                    If str(13) <> "" Then dec_latitude = Val(str(13))
                    Dim dec_longitude As String = "0"
                    If str(14) <> "" Then dec_longitude = Val(str(14))
                    ' An empty speed field gives an empty string, not "0" or "null" as the other
                    ' fields do.
                    Dim dec_speed As String = If(str(11) <> "", CStr(Val(str(11))), "")
                    Dim dec_course As String = "0"
                    Dim str_battery As String = "null"
                    ' A minus sign is prefixed to the raw text of field 8, so "12" becomes "-12".
                    Dim int_altitude As String = "-" & str(8)
                    Dim str_gpsid As String = str(10)
                    Dim int_status As Integer = 0

                    If (str(0) = "+RESP:GTNMR" And str(5) = "1") Then
                        int_status = int_status + gpsFlagMovement
                    End If

                    ' A fixed 2 is passed in the visibility position of insertNewCoordinate.
                    Dim int_satellite As Integer = 2
                    Dim int_svpflags As Integer = 0
                    Dim str_mobilenetwork As String = str(7)
                    Dim str_servingcell As String = ""
                    Dim int_celltransmittimingvalue As Integer = 0
                    ' The connection is passed closed, as readAVL does, and is closed again after
                    ' the insert.
                    Dim conn As SqlConnection = New SqlConnection(DSN)
                    insertNewCoordinate(conn, IMEI, int_gpsunit, int_vehicle, time_eventtime, dec_latitude, dec_longitude, dec_course, dec_speed, int_status, int_satellite, "null", "null", "null", "", 0, 0, "null", int_vehicleflags)
                    conn.Close()
                    conn = Nothing

                Else
                    Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] rejected, invalid IMEI: " & IMEI)
                End If
            End If
        Catch ex As Exception
            Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] Error in parseQueclinkMessage (" & message & "): " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the IMEI and fills the ByRef ids only on a match. int_vehicle and int_vehicleflags
    ''' are set only for status 2, so callers keep their own initial values otherwise.
    ''' </summary>
    Public Shared Function getIMEIstatus(ByVal IMEI, ByRef int_gpsunit, ByRef int_vehicle, ByRef int_vehicleflags)
        ' Returns 0 = IMEI not registered
        '         1 = IMEI registered on unit, but not installed
        '         2 = IMEI registered on unit and installed on vehicle

        Dim rVal As Integer = 0

        Dim conn As SqlConnection = Nothing

        ' A failure to construct the connection is logged and rethrown to the caller.
        Try
            conn = New SqlConnection(DSN)
        Catch ex As Exception
            Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI & ": ERROR on database connection " & ex.Message)
            Throw
        End Try

        Dim unit_reader As SqlDataReader = Nothing
        Try
        conn.Open()

        ' The left join keeps units with no vehicle. Ordering by install time picks the most
        ' recently installed vehicle when several reference the unit.
        Dim unit_query As SqlCommand = New SqlCommand("select top 1 gpsunit.id as int_gpsunit, vehicle.id as int_vehicle, isnull(int_vehicleflags, 0) as int_vehicleflags from gpsunit with(nolock) left join vehicle with(nolock) on vehicle.int_gpsunit = gpsunit.id and vehicle.int_deleted = 0 where str_imei = @imei and gpsunit.int_deleted = 0 order by vehicle.time_gpsinstalled desc", conn)
        ' Nothing becomes an empty string, which matches no IMEI.
        unit_query.Parameters.AddWithValue("@imei", If(CStr(IMEI), ""))
        unit_reader = unit_query.ExecuteReader()
        If unit_reader.Read() Then
            Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI & " gpsunit: " & unit_reader.Item("int_gpsunit"))
            int_gpsunit = CInt(unit_reader.Item("int_gpsunit"))
            If IsDBNull(unit_reader.Item("int_vehicle")) Then
                rVal = 1
            Else
                rVal = 2
                Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI & " vehicle: " & unit_reader.Item("int_vehicle"))
                int_vehicle = CInt(unit_reader.Item("int_vehicle"))
                int_vehicleflags = CInt(unit_reader.Item("int_vehicleflags"))
            End If
        End If
        Finally
        ' Runs even when the query throws, so the reader and connection are closed before the
        ' exception reaches the caller.
        If unit_reader IsNot Nothing Then unit_reader.Close()
        unit_reader = Nothing

        conn.Close()
        End Try

        ' Mail failures are logged only and do not change the returned status.
        If rVal = 0 And Len(IMEI) = standardIMEILength Then
            Try
                Dim sendMail As Boolean = True

                If rejectedgpslist.ContainsKey(IMEI) Then
                    ' DateDiff in minutes, so a mail sent 59 minutes ago still suppresses a new
                    ' one.
                    If DateDiff("n", rejectedgpslist.Item(IMEI), Date.Now) < 60 Then
                        sendMail = False
                    End If
                End If

                If sendMail Then
                    sendInvalidIMEIEmail(IMEI)
                End If

            Catch ex As Exception
                Serilog.Log.Error(ex, ex.ToString)
            End Try
        End If

        Try
            conn.Close()
        Catch ex As Exception
        End Try

        conn = Nothing

        getIMEIstatus = rVal

    End Function

    ''' <summary>
    ''' Builds a Swedish notice with the IMEI, system id and port. Credentials are attached when
    ''' either the username or the password is non-blank. The client and message are disposed
    ''' whether or not Send succeeds.
    ''' </summary>
    Public Shared Sub sendInvalidIMEIEmail(ByVal IMEI)

        Serilog.Log.Information("GPS [" & Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI & " sending unknown gpsunit notification mail to " & adminEmail & " using smtp " & smtpserver)

        Dim qfrom As New MailAddress("Melroro <noreply@gps-server.example>")
        Dim qto As New MailAddress(adminEmail)

        Dim noticeMail As MailMessage = New MailMessage(qfrom, qto)
        noticeMail.Subject = "Okänd GPS-enhet, IMEI: " & IMEI
        noticeMail.Body = "En okänd GPS-enhet har anslutit." & vbNewLine & vbNewLine & _
                    "IMEI-nummer: " & IMEI & vbNewLine & _
                    "System-ID: " & systemid & vbNewLine & _
                    "Port: " & GPS_PORT

        Dim mailClient As SmtpClient = New SmtpClient(smtpserver)
        If Trim(smtpserver_username) <> "" Or Trim(smtpserver_password) <> "" Then
            Dim AuthInfo As New NetworkCredential(smtpserver_username, smtpserver_password)
            mailClient.Credentials = AuthInfo
        End If

        Try
            mailClient.Send(noticeMail)
        Finally
            mailClient.Dispose()
            noticeMail.Dispose()
        End Try

        ' Reached only after a successful Send, so a failed send leaves the previous time and
        ' allows a retry on the next connection.
        rejectedgpslist.Item(IMEI) = DateTime.Now
    End Sub

    ''' <summary>
    ''' Builds the IMEI from the low four bits of each byte, so ASCII digits '0' to '9' give 0 to 9.
    ''' A low nibble of 10 to 15 adds two characters, so the result can end longer than IMEIlength.
    ''' </summary>
    Public Shared Function readIMEI(ByRef socket As Socket, ByVal IMEIlength As Integer)
        Dim rval = ""

        Do While Len(rval) < IMEIlength
            rval = rval & (readByteInteger(socket) And &HF)
        Loop

        readIMEI = rval
    End Function


    Public Shared Function readProtocolType(ByRef socket As Socket, ByRef IMEILength As Integer, Optional ByRef firstTwoBytes As String = "") As Object
        ' Read first two bytes to see if the message is ASCII based ("+A" or "+R") or binary (first two bytes is the length of the message) 
        Dim int_first As Integer = readByteInteger(socket)
        ' Both bytes are always consumed. In the ASCII case they are handed back through
        ' firstTwoBytes so the caller can keep them as the start of the message.
        Dim int_second As Integer = readByteInteger(socket)

        If int_first = 43 Then
            ' First data byte is "+", indicating this is an ASCII-based protocol
            firstTwoBytes = Chr(int_first) & Chr(int_second)
            Return 1
        Else
            ' This is a length field for the binary interpretation
            IMEILength = int_first * 256 + int_second
            Return 0
        End If
    End Function

#End Region
End Class
