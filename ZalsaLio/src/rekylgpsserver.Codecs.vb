' Decodes one binary data packet from a GPS unit's socket and stores each record it carries.
' readAVL reads a length-prefixed frame, then decodes each record according to the codec id: the
' GPS fields first, then up to five optional sections of tagged values chosen by bits of a
' priority value. Each decoded record goes to insertNewCoordinate with the shared SqlConnection.
' That connection is opened and closed around each badge lookup or firmware update. At the end the
' record count is echoed back as a four-byte acknowledgement, except for the firmware-text codec.
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Threading
Imports Serilog

Partial Public Class rekylgpsserver


    ''' <summary>
    ''' Codec id whose record counts, section counts and tag ids are two bytes wide instead of one,
    ''' and which also enables the variable-length section.
    ''' </summary>
    Private Const codecIdFMXXXXextended As Integer = 142
    ''' <summary>
    ''' Codec id whose payload is comma-separated firmware text rather than position records.
    ''' </summary>
    Private Const codecIdFMXXXX12 As Integer = 12

    Private Const gpsFlagPriorityHigh As Integer = 16


#Region "Codecs"

    ''' <summary>
    ''' Reads exactly one frame from the socket, in wire order, so every field must be consumed even
    ''' when its value is discarded, or all later reads misalign. The unit, vehicle and vehicle
    ''' flags are passed through to insertNewCoordinate unchanged. The reads block on the socket,
    ''' and read errors propagate to the caller.
    ''' </summary>
    Public Shared Sub readAVL(ByRef socket As Socket, ByVal IMEI As String, ByVal int_gpsunit As Integer, ByVal int_vehicle As Integer, ByVal int_vehicleflags As Integer)

        Dim sqlconnection As New SqlConnection(DSN)

        ' The leading four-byte value is consumed and ignored; only the following data field
        ' length decides whether records follow.
        readFourByteInteger(socket)
        Dim long_datafieldlength As Long = readFourByteInteger(socket)

        Dim boolean_sendAcknowledgement As Boolean = True
        ' Acknowledgement buffer; it stays four zero bytes when the data field length is zero.
        Dim byteArray_numberofData As Byte() = New Byte(3) {}

        If long_datafieldlength > 0 Then

            Dim int_codecid As Integer = readByteInteger(socket)
            Dim int_numberofdata As Integer = readByteInteger(socket)
            For loop_count As Integer = 1 To int_numberofdata

                ' Defaults are SQL-style literal text ("null", or an empty quoted string for the
                ' timestamp), so fields a codec never fills still reach insertNewCoordinate as
                ' usable values.
                Dim str_gps_timestamp As String = "''"
                Dim int_gps_priority As Integer = 0
                Dim str_gps_eventpriority As String = "null"
                Dim str_gps_longtitude As String = "null"
                Dim str_gps_lattitude As String = "null"
                Dim str_gps_course As String = "null"
                Dim str_gps_visibility As String = "null"
                Dim str_gps_gsmsignal As String = "null"
                Dim str_gps_voltage As String = "null"
                Dim str_gps_speed As String = "null"
                Dim int_gps_flags As Integer = 0
                Dim int_ioel_tagvalue As Integer = 0
                Dim int_gps_salesman As Integer = 0
                Dim str_gps_temperature As String = "null"
                Dim str_gps_tag As String = ""
                Dim ulong_tempRFID As ULong

                ' Only the cases below set int_gps_priority. For codec 12 or an unknown codec it
                ' stays 0, so no section is read, yet insertNewCoordinate is still called with the
                ' defaults.
                Select Case int_codecid

                    Case 7

                        ' The low 30 bits are seconds since 2007-01-01 and the top bits are the
                        ' event priority, scaled by 4. Example: 2^30 + 60 gives the time
                        ' 2007-01-01 00:01:00 and priority 1 * 4 = 4.
                        Dim long_timestamp As Long = readFourByteInteger(socket)
                        str_gps_timestamp = "'" & DateAdd("s", long_timestamp Mod 2 ^ 30, "2007-01-01 00:00:00") & "'"
                        str_gps_eventpriority = (long_timestamp \ 2 ^ 30) * 4
                        ' For this codec the byte read here is a section bitmask: bit 1 gates the
                        ' GPS element below, and bits 2 to 32 gate the shared sections after the
                        ' Select.
                        int_gps_priority = readByteInteger(socket)

#Region "GPS element"
                        If (int_gps_priority And 1) > 0 Then

                            ' Each mask bit says whether one optional field is present. Absent
                            ' fields keep their "null" defaults, and present but unused fields are
                            ' still read to keep the stream aligned.
                            Dim int_gpsmask As Integer = readByteInteger(socket)

                            If (int_gpsmask And 1) > 0 Then
                                ' For this codec latitude comes before longitude; the codec 8
                                ' branch reads them in the opposite order.
                                str_gps_lattitude = readCoordinateIEEE754(socket)
                                str_gps_longtitude = readCoordinateIEEE754(socket)
                            End If

                            If (int_gpsmask And 2) > 0 Then
                                readTwoByteInteger(socket)
                            End If

                            If (int_gpsmask And 4) > 0 Then
                                ' Course arrives as one byte covering a full circle, so 64 becomes
                                ' 64 * 360 / 256 = 90 degrees.
                                str_gps_course = readByteInteger(socket) * 360 / 256
                            End If

                            If (int_gpsmask And 8) > 0 Then
                                str_gps_speed = readByteInteger(socket)
                            End If

                            If (int_gpsmask And 16) > 0 Then
                                str_gps_visibility = readByteInteger(socket)
                            End If

                            If (int_gpsmask And 32) > 0 Then
                                readTwoByteInteger(socket)
                                readTwoByteInteger(socket)
                            End If

                            If (int_gpsmask And 64) > 0 Then
                                readByteInteger(socket)
                            End If

                            If (int_gpsmask And 128) > 0 Then
                                ' Four bytes are consumed here; the value is not stored.
                                Dim int_gps_operator As Integer = readFourByteInteger(socket)
                            End If

                        End If
#End Region

                    Case 8, codecIdFMXXXXextended

                        ' These codecs always carry the GPS element and the first four sections,
                        ' so the mask is fixed at &H1F = 31 (bits 1, 2, 4, 8, 16). Codec 142 adds
                        ' 32, giving 63, which also enables the variable-length section.
                        int_gps_priority = &H1F
                        If int_codecid = codecIdFMXXXXextended Then
                            int_gps_priority += 2 ^ 5
                        End If

#Region "GPS element"
                        If (int_gps_priority And 1) > 0 Then

                            str_gps_timestamp = "'" & readTimestamp(socket) & "'"
                            str_gps_eventpriority = readByteInteger(socket)
                            str_gps_longtitude = readCoordinate(socket)
                            str_gps_lattitude = readCoordinate(socket)
                            ' Two bytes between the coordinates and the course are skipped; course
                            ' and speed here are two-byte values, unlike codec 7.
                            readTwoByteInteger(socket)
                            str_gps_course = readTwoByteInteger(socket)
                            str_gps_visibility = readByteInteger(socket)
                            str_gps_speed = readTwoByteInteger(socket)

                        End If
#End Region

#Region "IO element"

                        ' Two header values come before the sections: two bytes each for the
                        ' extended codec, one byte each otherwise. Both are consumed and not used.
                        If int_codecid = codecIdFMXXXXextended Then
                            readTwoByteInteger(socket)
                        Else
                            readByteInteger(socket)
                        End If

                        If int_codecid = codecIdFMXXXXextended Then
                            readTwoByteInteger(socket)
                        Else
                            readByteInteger(socket)
                        End If


#End Region

                    Case codecIdFMXXXX12

                        Dim str_firmware As String = ""
                        ' The text length is the data field length minus the three one-byte fields
                        ' read outside this loop: codec id, record count and the closing count at
                        ' the end.
                        For loop_count2 As Integer = 1 To long_datafieldlength - 3
                            str_firmware &= Chr(readByteInteger(socket))
                        Next
                        sqlconnection.Open()
                        Try
                        Dim sqlcommand As New SqlCommand("update gpsunit set str_firmware = @firmware where id = " & int_gpsunit, sqlconnection)
                        ' Only the third comma-separated field is stored. Text with fewer than
                        ' three fields makes the index throw, and Finally still closes the
                        ' connection.
                        sqlcommand.Parameters.AddWithValue("@firmware", Split(str_firmware, ",")(2))
                        sqlcommand.ExecuteNonQuery()
                        Finally
                            sqlconnection.Close()
                        End Try

                        ' Firmware replies get no count acknowledgement.
                        boolean_sendAcknowledgement = False

                End Select

#Region "Data"

                ' Section with one-byte values. Tags 1 or 239, 2 and 3 add 2, 4 and 8 to
                ' int_gps_flags when their value is nonzero; for example, tags 1 and 3 both
                ' nonzero give 10. Tag 21's value becomes the GSM signal.
                If (int_gps_priority And 2) > 0 Then

                    Dim int_numberofIOelements As Object

                    If int_codecid = codecIdFMXXXXextended Then
                        int_numberofIOelements = readTwoByteInteger(socket)
                    Else
                        int_numberofIOelements = readByteInteger(socket)
                    End If


                    For loop_count2 As Object = 1 To int_numberofIOelements

                        Dim int_tagid As Object
                        If int_codecid = codecIdFMXXXXextended Then
                            int_tagid = readTwoByteInteger(socket)
                        Else
                            int_tagid = readByteInteger(socket)
                        End If

                        Dim int_tagvalue As Integer = readByteInteger(socket)

                        If int_tagvalue > 0 Then

                            Select Case int_tagid

                                Case 1, 239
                                    int_gps_flags += 2

                                Case 2
                                    int_gps_flags += 4

                                Case 3
                                    int_gps_flags += 8

                            End Select

                        End If

                        ' The empty cases only mark tags as known; their bytes were already
                        ' consumed above.
                        Select Case int_tagid

                            Case 1, 2, 3, 239, 240

                            Case 21
                                str_gps_gsmsignal = int_tagvalue

                            Case 253

                            Case 254

                        End Select

                    Next

                End If

#End Region

#Region "IO element"

                ' Section with two-byte values; only tag 66 is kept, as voltage.
                If (int_gps_priority And 4) > 0 Then

                    Dim int_numberofIOelements As Object
                    If int_codecid = codecIdFMXXXXextended Then
                        int_numberofIOelements = readTwoByteInteger(socket)
                    Else
                        int_numberofIOelements = readByteInteger(socket)
                    End If

                    For loop_count2 As Object = 1 To int_numberofIOelements

                        Dim int_tagid As Object
                        If int_codecid = codecIdFMXXXXextended Then
                            int_tagid = readTwoByteInteger(socket)
                        Else
                            int_tagid = readByteInteger(socket)
                        End If

                        Dim int_tagvalue As Integer
                        int_tagvalue = readTwoByteInteger(socket)

                        Select Case int_tagid

                            Case 66
                                str_gps_voltage = int_tagvalue

                            Case 206

                        End Select

                    Next

                End If

#End Region

#Region "Temperature"

                ' Section with four-byte values. Tag 72 is decoded by readTemperature. Any other
                ' tag has its four bytes read and formatted as hex, and the result is discarded.
                If (int_gps_priority And 8) > 0 Then

                    Dim int_numberofIOelements As Object
                    If int_codecid = codecIdFMXXXXextended Then
                        int_numberofIOelements = readTwoByteInteger(socket)
                    Else
                        int_numberofIOelements = readByteInteger(socket)
                    End If

                    For loop_count2 As Object = 1 To int_numberofIOelements

                        Dim int_tagid As Object
                        If int_codecid = codecIdFMXXXXextended Then
                            int_tagid = readTwoByteInteger(socket)
                        Else
                            int_tagid = readByteInteger(socket)
                        End If

                        If int_tagid = 72 Then

                            str_gps_temperature = readTemperature(socket)

                        Else

                            Dim str_temp As String = ""
                            For loop_count3 As Integer = 0 To 3
                                Dim int_tempbyte As Integer = readByteInteger(socket)
                                str_temp &= Right("0" & Hex(int_tempbyte), 2)
                            Next

                        End If

                    Next

                End If

#End Region

#Region "GPS RFID"

                ' Section with eight-byte values. Each value is built as hex in received order and
                ' in reversed order; the reversed form is what is matched against badges.
                If (int_gps_priority And 16) > 0 Then

                    Dim int_numberofIOelements As Object
                    If int_codecid = codecIdFMXXXXextended Then
                        int_numberofIOelements = readTwoByteInteger(socket)
                    Else
                        int_numberofIOelements = readByteInteger(socket)
                    End If

                    For loop_count2 As Object = 1 To int_numberofIOelements

                        Dim int_tagid As Object
                        If int_codecid = codecIdFMXXXXextended Then
                            int_tagid = readTwoByteInteger(socket)
                        Else
                            int_tagid = readByteInteger(socket)
                        End If

                        Dim str_tempRFID As String = ""
                        Dim str_reversedRFID As String = ""
                        For loop_count3 As Integer = 0 To 7
                            Dim int_tempbyte As Integer = readByteInteger(socket)
                            str_tempRFID &= Right("0" & Hex(int_tempbyte), 2)
                            str_reversedRFID = Right("0" & Hex(int_tempbyte), 2) & str_reversedRFID
                            ulong_tempRFID += int_tempbyte * 2 ^ (7 - loop_count3)
                        Next

                        Select Case int_tagid

                            Case 78, 207
                                ' An all-zero reversed value is treated as no badge, and no lookup
                                ' is done.
                                If str_reversedRFID <> "0000000000000000" Then
                                    ' Takes hex digits 3 to 14 of the reversed string, dropping
                                    ' its first and last byte, converts them to decimal and pads
                                    ' to 14 digits. Example: bytes 01 39 30 00 00 00 00 00 reverse
                                    ' to 0000000000303901. Digits 3 to 14 are 000000003039, which
                                    ' is 12345, so the tag becomes 00000000012345.
                                    str_gps_tag = Right("00000000000000" & CStr(Convert.ToInt64(Mid(str_reversedRFID, 3, 12), 16)), 14)
                                    sqlconnection.Open()
                                    Try
                                    ' A badge matches either on the full reversed hex or on the
                                    ' last nine decimal digits of the tag, which are compared with
                                    ' the last nine characters of str_badge.
                                    Dim sqlcommand_tag As New SqlCommand("select top 1 id from salesman with(nolock) where str_badge = @badge or right(str_badge, " & 9 & ") = @badgedec", sqlconnection)
                                    sqlcommand_tag.Parameters.AddWithValue("@badge", str_reversedRFID)
                                    sqlcommand_tag.Parameters.AddWithValue("@badgedec", Right(str_gps_tag, 9))
                                    Dim sqlreader_tag As SqlDataReader = sqlcommand_tag.ExecuteReader()
                                    If sqlreader_tag.Read Then
                                        ' The first matching salesman id is attached to this
                                        ' record; when nothing matches, the record keeps 0.
                                        int_gps_salesman = sqlreader_tag("id")
                                        sqlreader_tag.Close()
                                    Else
                                        sqlreader_tag.Close()
                                        ' An unknown badge raises a type 2 notification for the
                                        ' vehicle. The record time is shifted by the server's
                                        ' local-minus-UTC hour difference. The insert is skipped
                                        ' when the same text was already notified for that vehicle
                                        ' less than 60 minutes earlier, so repeated reads of one
                                        ' tag produce one notice per hour.
                                        sqlcommand_tag = New SqlCommand("insert into notification (int_type, int_resource, time_date, str_text) select " & 2 & ", " & int_vehicle & ", dateadd(hh, datediff(hh, getutcdate(), getdate()), " & str_gps_timestamp & "), @text where not exists (select top 1 id from notification with(nolock) where int_type = " & 2 & " and int_resource = " & int_vehicle & " and datediff(n, time_date, dateadd(hh, datediff(hh, getutcdate(), getdate()), " & str_gps_timestamp & ")) < 60 and str_text = @text)", sqlconnection)
                                        sqlcommand_tag.Parameters.AddWithValue("@text", str_reversedRFID & " (" & str_gps_tag & ")")
                                        sqlcommand_tag.ExecuteNonQuery()
                                        Log.Warning("GPS [" & Thread.CurrentThread.ManagedThreadId & "] IMEI " & IMEI & " OneWire tag " & str_reversedRFID & " (" & str_gps_tag & ") unknown.")
                                    End If
                                    sqlreader_tag = Nothing
                                    Finally
                                        ' Closing here leaves the shared connection closed for the
                                        ' next lookup and for insertNewCoordinate.
                                        sqlconnection.Close()
                                    End Try
                                End If

                            Case 11, 14

                        End Select

                    Next

                End If

#End Region

#Region "Variable length"

                ' Only reachable for the extended codec. Each element carries a two-byte length
                ' followed by that many bytes, and a zero length reads nothing. The bytes are
                ' collected as hex, reversed hex and text, but none of it is stored.
                If (int_gps_priority And 32) > 0 Then

                    Dim int_numberofIOelements As Object
                    If int_codecid = codecIdFMXXXXextended Then
                        int_numberofIOelements = readTwoByteInteger(socket)
                    Else
                        int_numberofIOelements = readByteInteger(socket)
                    End If

                    For loop_count2 As Object = 1 To int_numberofIOelements

                        Dim int_tagid As Object
                        If int_codecid = codecIdFMXXXXextended Then
                            int_tagid = readTwoByteInteger(socket)
                        Else
                            int_tagid = readByteInteger(socket)
                        End If

                        Dim int_length As Integer = readTwoByteInteger(socket)

                        Dim str_tempHex As String = ""
                        Dim str_reversedHex As String = ""
                        Dim str_tempText As String = ""
                        For loop_count3 As Integer = 0 To int_length - 1
                            Dim int_tempbyte As Integer = readByteInteger(socket)
                            str_tempHex &= Right("0" & Hex(int_tempbyte), 2)
                            str_reversedHex = Right("0" & Hex(int_tempbyte), 2) & str_reversedHex
                            str_tempText &= Chr(int_tempbyte)
                        Next

                        Select Case int_tagid

                            Case 256

                        End Select

                    Next

                End If

#End Region

                ' Called once per record whatever the codec, with every field still at its default
                ' unless a section above filled it.
                Call insertNewCoordinate(sqlconnection, IMEI, int_gpsunit, int_vehicle, str_gps_timestamp, str_gps_lattitude, str_gps_longtitude, str_gps_course, str_gps_speed, int_gps_flags, str_gps_visibility, str_gps_gsmsignal, str_gps_voltage, str_gps_temperature, str_gps_tag, int_ioel_tagvalue, int_gps_salesman, str_gps_eventpriority, int_vehicleflags)

            Next

            ' Consumes the closing one-byte record count that ends the data field.
            readByteInteger(socket)


            ' Big-endian encoding of the record count for the acknowledgement. Example: 300 gives
            ' 00 00 01 2C.
            byteArray_numberofData(0) = CByte(int_numberofdata \ 16777216)
            byteArray_numberofData(1) = CByte((int_numberofdata \ 65536) Mod 256)
            byteArray_numberofData(2) = CByte((int_numberofdata \ 256) Mod 256)
            byteArray_numberofData(3) = CByte(int_numberofdata Mod 256)

        End If

        ' A trailing four-byte value ends the frame. It is read but not checked, so the next call
        ' starts on a fresh frame.
        readFourByteInteger(socket)

        If boolean_sendAcknowledgement Then
            socket.Send(byteArray_numberofData)
        End If


        ' The connection is closed again here even though each use above already closed it in
        ' Finally.
        sqlconnection.Close()
        sqlconnection = Nothing


    End Sub

#End Region




End Class
