Imports ZalsaLio.Core.Infrastructure
Imports ZalsaLio.Core.Infrastructure.Core
Imports ZalsaLio.Core.Cqrs
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Infrastructure.Encryption
Imports ZalsaLio.EntityFramework
Imports Evdatix

Partial Public Class rekylgpsserver
    Partial Public Class GPSHandler

        'Call class instance socket object
        Private clientSocket As System.Net.Sockets.Socket


        ''' <summary>
        ''' Handles one connection from start to finish. The first two bytes choose the protocol.
        ''' ASCII messages are read until '$' and parsed once. Binary units send an IMEI, then get a
        ''' one-byte verdict, then send AVL packets until the socket disconnects. Every exception is
        ''' logged rather than rethrown, and the socket is closed again at the end in every case.
        ''' </summary>
        Private Sub handleGPS()
            Try



                ' RemoteEndPoint is cast to IPEndPoint so the address and port can be logged
                ' separately.
                Dim clientEndPoint As System.Net.IPEndPoint = CType(clientSocket.RemoteEndPoint, System.Net.IPEndPoint)
                Serilog.Log.Information("GPS [" & Threading.Thread.CurrentThread.ManagedThreadId & "] connected: " & clientEndPoint.Address.ToString & ": " & clientEndPoint.Port.ToString)

                'unit identified IMEI in class instance
                Dim imeiLength As Integer
                Dim message As String
                ' Both cases consume two bytes. A result of 1 means the first byte was '+', and
                ' message then holds those two characters. A result of 0 means they form a
                ' big-endian IMEI length, so bytes 0x00 0x0F give 15. proto is Object, so the
                ' comparisons below are late-bound.
                Dim proto As Object = readProtocolType(clientSocket, imeiLength, message)

                If proto = 1 Then
                    'Quectel
                    Dim bitstring As String = message

                    ' The two bytes already read start the buffer. Bytes are appended one at a
                    ' time until the '$' terminator arrives.
                    Do Until bitstring.EndsWith("$")
                        bitstring = bitstring & Chr(readByteInteger(clientSocket))
                    Loop
                    ' The socket is closed before parsing, so an ASCII unit gets no reply and
                    ' sends one message per connection.
                    If clientSocket.Connected = True Then clientSocket.Close()
                    ' IMEI is passed ByRef. parseQueclinkMessage fills it from field 2, so the log
                    ' lines in the Catch blocks below can show it.
                    parseQueclinkMessage(bitstring, IMEI)
                ElseIf proto = 0 Then
                    'Teltonika
                    'get IMEI from message need get total first
                    IMEI = readIMEI(clientSocket, imeiLength)
                    ' The IMEI is logged before validation, so rejected units appear here too.
                    Serilog.Log.Information("GPS [" & Threading.Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI)

                    'validate IMEI
                    IMEIstatus = getIMEIstatus(IMEI, int_gpsunit, int_vehicle, int_vehicleflags)
                    ' A single-element array. The unit reads 1 as accepted and 0 as rejected.
                    Dim reply(0) As Byte


                    ' Status 1 (registered, not installed) and status 2 (installed on a vehicle)
                    ' are both accepted; only 0 is rejected.
                    If IMEIstatus > 0 Then


                        ' gpsunitdata is shared by all connections and keyed by IMEI. An entry is
                        ' created the first time an IMEI is accepted and kept after that.
                        If gpsunitdata.ContainsKey(IMEI) = False Then
                            gpsunitdata.Add(IMEI, New unitdata(minavgmaxwindow))

                        End If

                        reply(0) = 1
                        'accept unit
                        clientSocket.Send(reply)


                        'handle unit
                        Do While (clientSocket.Connected = True)
                            ' Each call reads and acknowledges one whole packet. The loop ends
                            ' when Connected turns false or a read throws into the Catch blocks
                            ' below.
                            readAVL(clientSocket, IMEI, int_gpsunit, int_vehicle, int_vehicleflags)
                        Loop

                    Else
                        reply(0) = 0
                        'reject unit
                        clientSocket.Send(reply)

                        Serilog.Log.Information("GPS [" & Threading.Thread.CurrentThread.ManagedThreadId & "] rejected, invalid IMEI: " & IMEI)

                    End If

                End If

            Catch ex As System.TimeoutException
                ' A timeout ends the session without an error level. The socket is still closed by
                ' the Try that follows.
                Serilog.Log.Information("GPS [" & Threading.Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI & " socket timed out")

            Catch wsaex As System.Net.Sockets.SocketException
                Serilog.Log.Information("GPS [" & Threading.Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI & " disconnected (" & wsaex.SocketErrorCode.ToString & ": " & wsaex.Message & ")")
            Catch unknownex As Exception
                Serilog.Log.Information("GPS [" & Threading.Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI & " error: " & unknownex.ToString)
            End Try

            ' Runs after normal completion and after any caught exception. Errors while closing an
            ' already closed socket are ignored.
            Try
                clientSocket.Close()
            Catch closeex As Exception

            End Try

        End Sub

    End Class


    Public Enum checkpointMatch
        none
        isCheckpoint
        isWaypoint
    End Enum

    ''' <summary>
    ''' A new HttpClient is built on each call, with its base address resolved through
    ''' OutsideHost.Url. The library's progress messages are forwarded to Serilog at debug level.
    ''' </summary>
    Private Async Function GetEvdatixAsync(coords As List(Of Evdatix.Models.Coordinate), vehicle As Evdatix.Models.VehicleDefinition) As Task(Of DrivingLogService.Evdatix.Models.Route)
        Dim client = New Net.Http.HttpClient() With {.BaseAddress = New Uri(OutsideHost.Url("https://dibkunnskapapi.azure-api.net"))}
        Dim evdatixsClient = New Evdatix.EvdatixApiClient(client, "YOUR_SUBSCRIPTION_KEY")
        Return Await evdatixsClient.CalculateEvdatix(coords, vehicle, Sub(msg) Serilog.Log.Debug(msg))
    End Function

End Class

