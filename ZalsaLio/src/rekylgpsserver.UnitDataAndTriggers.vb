' Keeps rolling per-unit sample buffers and checks XML-defined triggers against incoming unit
' data, firing URL actions when every condition of a trigger holds. Trigger definitions are read
' from the gps_trigger table into a shared table keyed by resource type and id. testTrigger
' rebuilds that table at most hourly under a type-wide lock. It walks each trigger with the
' string-based nodeContent reader and hands each action to performAction, which loads the unit or
' vehicle row, fills URL placeholders through insertvalues and sends the request via HttpRequest.
' Each database step opens and closes the shared SqlConnection itself, so the connection must be
' closed whenever these methods are entered.
Imports Evdatix.DBEngine
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Serilog

Partial Public Class rekylgpsserver
    ''' <summary>
    ''' Time of the last successful refresh. It starts at DateTime.MinValue, so the first
    ''' testTrigger call always triggers a load.
    ''' </summary>
    Private Shared triggerListTimestamp As DateTime
    ''' <summary>
    ''' Maps keys such as "6_123" (GPS unit 123) or "5_45" (vehicle 45) to the concatenated
    ''' &lt;trigger&gt; blocks for that resource. It is replaced as a whole, never edited in place.
    ''' </summary>
    Private Shared triggerList As Hashtable

    ''' <summary>
    ''' Each series is a ring buffer holding at most maxvalues samples. An array starts empty and
    ''' grows by one slot per add until it reaches maxvalues entries. After that, the write position
    ''' wraps to 0 and overwrites the oldest sample.
    ''' </summary>
    Public Class unitdata
        Public satellites() As Integer = New Integer() {}
        ''' <summary>
        ''' Next slot to write. It always stays in the range 0 to maxvalues-1.
        ''' </summary>
        Dim satellitespos As Integer = 0
        Public voltage() As Integer = New Integer() {}
        Dim voltagepos As Integer = 0
        Public gsmsignal() As Integer = New Integer() {}
        Dim gsmsignalpos As Integer = 0
        Public int_flags As Object = 0
        Public maxvalues As Integer

        Public Sub New(maxvalues As Object)
            Me.maxvalues = maxvalues
        End Sub

        Public Sub addsatellites(satellites As Object)
            ' Non-positive satellite counts are ignored, so they neither take a slot nor advance
            ' the position.
            If satellites > 0 Then
                ' While the buffer is still filling, the position equals the length, so the array
                ' grows by one. For example, with maxvalues 3, adds four to six reuse slots 0, 1
                ' and 2. A maxvalues of 0 makes the Mod below throw after the first store.
                If UBound(Me.satellites) < satellitespos Then
                    ReDim Preserve Me.satellites(UBound(Me.satellites) + 1)
                End If
                Me.satellites(satellitespos) = satellites
                satellitespos = (satellitespos + 1) Mod maxvalues
            End If
        End Sub

        Public Sub addvoltage(voltage As Object)
            If UBound(Me.voltage) < voltagepos Then
                ReDim Preserve Me.voltage(UBound(Me.voltage) + 1)
            End If
            Me.voltage(voltagepos) = voltage
            voltagepos = (voltagepos + 1) Mod maxvalues
        End Sub

        Public Sub addgsmsignal(gsmsignal As Object)
            If UBound(Me.gsmsignal) < gsmsignalpos Then
                ReDim Preserve Me.gsmsignal(UBound(Me.gsmsignal) + 1)
            End If
            Me.gsmsignal(gsmsignalpos) = gsmsignal
            gsmsignalpos = (gsmsignalpos + 1) Mod maxvalues
        End Sub
    End Class

    ''' <summary>
    ''' Reads text from XML-like markup by plain string search, not a parser. A path such as
    ''' "a/b[1]" takes the first &lt;a&gt; element, then recurses into its inner text for the second
    ''' &lt;b&gt; (the index is 0-based). If a step is not found, the function returns
    ''' returnvalueontagnotfound (Chr(0) by default), so callers compare against Chr(0).
    ''' </summary>
    Public Shared Function nodeContent(ByVal content, ByVal nodepath, Optional ByVal returnvalueontagnotfound = Chr(0))
        Dim result = returnvalueontagnotfound
        Dim path() = Split(nodepath, "/")
        Dim elementnr As Integer = 0
        If UBound(Split(path(0), "[")) = 1 Then
            elementnr = Split(Split(path(0), "[")(1), "]")(0)
        End If
        Dim startpos As Integer = 0
        ' Each pass searches from just after the previous hit, so the loop lands on occurrence
        ' elementnr. An exact "<name>" is preferred, then "<name " with attributes, then any tag
        ' starting with the name.
        For i = 0 To elementnr
            Dim startpos1 = InStr(startpos + 1, content, "<" & Split(path(0), "[")(0) & ">")
            Dim startpos2 = InStr(startpos + 1, content, "<" & Split(path(0), "[")(0) & " ")
            startpos = InStr(startpos + 1, content, "<" & Split(path(0), "[")(0))
            If startpos1 > 0 Then
                startpos = startpos1
            ElseIf startpos2 > 0 Then
                startpos = startpos2
            End If
            If startpos = 0 Then
                Exit For
            End If
        Next
        Dim endpos As Integer = 0
        ' The end is the first closing tag after the start. Nested elements with the same name
        ' therefore end at the inner closing tag.
        endpos = InStr(startpos + 1, content, "</" & Split(path(0), "[")(0))
        If startpos > 0 And endpos > startpos Then
            Dim start2 As Integer = InStr(startpos, content, ">") + 1
            If UBound(path) > 0 Then
                result = nodeContent(Mid(content, start2, endpos - start2), Mid(nodepath, Len(path(0)) + 2), returnvalueontagnotfound)
            Else
                ' Only the leaf value is unescaped, with &amp; handled first. For example, "&gt;="
                ' becomes ">=".
                result = Replace(Replace(Replace(Mid(content, start2, endpos - start2), "&amp;", "&"), "&gt;", ">"), "&lt;", "<")
            End If
        End If
        Return result
    End Function
    Public Shared Function HttpRequest(url As String, timeOut As Integer) As HttpWebResponse

        Dim request As HttpWebRequest = HttpWebRequest.Create(url)

        request.Timeout = timeOut

        ' The caller owns the response and must dispose it. Error HTTP statuses surface as a
        ' WebException from GetResponse.
        Return request.GetResponse

    End Function

    ''' <summary>
    ''' Replaces each token-delimited name with its value from indatars. For example, with token
    ''' "$$", "id=$$int_resource$$" becomes "id=42" when the value is 42. The token is assumed to be
    ''' two characters long.
    ''' </summary>
    Public Shared Function insertvalues(indata, indatars, token)
        Dim result = indata
        Do While InStr(result, token) > 0
            Dim startpos = InStr(result, token)
            Dim endpos = InStr(startpos + 2, result, token)
            Dim value = "[" & Mid(result, startpos + 2, endpos - startpos - 2) & " missing]"
            Try
                ' A Hashtable returns Nothing for an unknown key, which concatenates as empty
                ' text. A data reader throws for an unknown column, which leaves the "[name
                ' missing]" text in place.
                Dim fieldvalue = indatars(Mid(result, startpos + 2, endpos - startpos - 2))
                If IsDBNull(fieldvalue) Then
                    value = ""
                Else
                    value = fieldvalue
                End If
            Catch ex As Exception

            End Try
            result = Left(result, startpos - 1) & value & Mid(result, endpos + 2)
        Loop
        Return result
    End Function

    Partial Public Class GPSHandler
        Dim IMEI = ""
        Dim IMEIstatus = 0
        Dim int_gpsunit = 0
        Dim int_vehicle = 0
        Dim int_vehicleflags = 0

        <MTAThread>
        Public Sub startClient(ByVal inClientSocket As System.Net.Sockets.Socket)

            If Stopped Then
                Exit Sub
            End If
            clientSocket = inClientSocket
            ' The receive timeout is in milliseconds (30 seconds).
            clientSocket.ReceiveTimeout = 30000
            System.Threading.ThreadPool.SetMaxThreads(10000, 10000)
            Dim availableWorkerThreads As Integer
            Dim availableCompletionPortThreads As Integer
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf handleGPS)
            Threading.ThreadPool.GetAvailableThreads(availableWorkerThreads, availableCompletionPortThreads)
            ' The thread counts are logged only when the pool is running low on free worker
            ' threads.
            If availableWorkerThreads < 700 Then
                Log.Information("workerThreads/completionPortThreads: {workerThreads}/{completionPortThreads}", availableWorkerThreads, availableCompletionPortThreads)
            End If
        End Sub

    End Class

    Public Shared Sub refreshTriggerList(ByRef conn As SqlClient.SqlConnection)
        Try

            ' The new table is built in full before being swapped in. Concurrent readers therefore
            ' see either the old table or the new one, never a partial one.
            Dim newTriggerList As New Hashtable
            conn.Open()
            Dim cmd As New SqlClient.SqlCommand("select int_gpsunit, int_vehicle, str_xmlcondition, str_xmlaction from gps_trigger with(nolock) where int_status = 1", conn)
            Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader
            Do While reader.Read
                ' A row with both a unit id and a vehicle id is registered under both keys. Prefix
                ' 6 marks a GPS unit and prefix 5 marks a vehicle, matching the int_resourcetype
                ' check in performAction.
                If reader("int_gpsunit") > 0 Then
                    newTriggerList(6 & "_" & reader("int_gpsunit")) = newTriggerList(6 & "_" & reader("int_gpsunit")) & "<trigger>" & vbNewLine & reader("str_xmlcondition") & vbNewLine & reader("str_xmlaction") & vbNewLine & "</trigger>" & vbNewLine
                End If
                If reader("int_vehicle") > 0 Then
                    newTriggerList(5 & "_" & reader("int_vehicle")) = newTriggerList(5 & "_" & reader("int_vehicle")) & "<trigger>" & vbNewLine & reader("str_xmlcondition") & vbNewLine & reader("str_xmlaction") & vbNewLine & "</trigger>" & vbNewLine
                End If
            Loop
            reader.Close()
            reader = Nothing
            conn.Close()
            triggerList = newTriggerList
            ' The timestamp is set only on success. After a failure, the old table stays in use
            ' and the next testTrigger call retries the refresh.
            triggerListTimestamp = Date.Now
        Catch ex As Exception
            Log.Information("refreshTriggerList Error: " & ex.ToString)
            Try
                conn.Close()
            Catch ex2 As Exception

            End Try
        End Try

    End Sub
    Public Shared Sub performAction(ByRef conn As SqlClient.SqlConnection, ByVal action As String, ByVal resourceIdentifier As String, ByRef data As Hashtable)
        Try
            Log.Information("Action triggered for resourceIdentifier " & resourceIdentifier & ".")
            Log.Information("action: " & action)
            conn.Open()
            ' The table name is chosen by int_resourcetype: 6 reads gpsunit, and any other value
            ' reads vehicle. The row id comes from data("int_resource").
            Dim cmd As New SqlClient.SqlCommand("select * from " & IIf(data("int_resourcetype") = 6, "gpsunit", "vehicle") & " with(nolock) " & "where id = @id", conn)
            cmd.Parameters.AddWithValue("@id", data("int_resource"))
            Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader
            If reader.Read Then


                If nodeContent(action, "type") = "url" Then
                    ' Placeholders are filled in two passes. $$name$$ takes values from the
                    ' incoming data, then %%name%% takes columns of the loaded row.
                    Dim url = insertvalues(insertvalues(nodeContent(action, "url"), data, "$$"), reader, "%%")
                    Log.Information("URL: " & url)
                    Using response As HttpWebResponse = HttpRequest(url, 60000)
                        Dim StreamReceive As Stream = response.GetResponseStream
                        Dim streamReaderUTF = New StreamReader(StreamReceive, System.Text.Encoding.UTF8)
                        Log.Information("response: " & streamReaderUTF.ReadToEnd)
                    End Using

                End If
            End If
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Log.Information("performAction Error: " & ex.ToString)
            Try
                conn.Close()
            Catch ex2 As Exception

            End Try
        End Try

    End Sub
    Public Shared Sub testTrigger(ByRef conn As SqlClient.SqlConnection, ByVal resourceIdentifier As String, ByRef data As Hashtable)
        Try
            SyncLock GetType(rekylgpsserver)
                ' The lock keeps concurrent handlers from refreshing at the same time. The table
                ' itself is read after the lock is released.
                If DateDiff("s", triggerListTimestamp, Date.Now) > 3600 Then
                    refreshTriggerList(conn)
                End If
            End SyncLock
            ' A resource with no triggers yields Nothing here. nodeContent then finds nothing, so
            ' the loop below is skipped.
            Dim trigdata = triggerList(resourceIdentifier)
            Dim trigger As Integer = 0
            Dim currentnodecontent = nodeContent(trigdata, "trigger[" & trigger & "]")
            Do While currentnodecontent <> Chr(0)
                Dim condition As Integer = 0
                Dim currentconditioncontent = nodeContent(currentnodecontent, "condition[" & condition & "]")
                ' Conditions are ANDed together. A trigger without any condition starts as False,
                ' so it never fires.
                Dim evaluatedconditionresult = currentconditioncontent <> Chr(0)
                Do While currentconditioncontent <> Chr(0)

                    Dim usedoperator = nodeContent(currentconditioncontent, "operator")
                    ' A missing operator means equality. Both sides are compared as Decimal, so a
                    ' non-numeric value throws and ends the evaluation of all remaining triggers.
                    If usedoperator = "=" OrElse usedoperator = Chr(0) Then
                        evaluatedconditionresult = CDec(data(nodeContent(currentconditioncontent, "field"))) = CDec(nodeContent(currentconditioncontent, "operand"))
                    ElseIf usedoperator = "!=" OrElse usedoperator = "<>" Then
                        evaluatedconditionresult = CDec(data(nodeContent(currentconditioncontent, "field"))) <> CDec(nodeContent(currentconditioncontent, "operand"))
                    ElseIf usedoperator = ">" Then
                        evaluatedconditionresult = CDec(data(nodeContent(currentconditioncontent, "field"))) > CDec(nodeContent(currentconditioncontent, "operand"))
                    ElseIf usedoperator = "<" Then
                        evaluatedconditionresult = CDec(data(nodeContent(currentconditioncontent, "field"))) < CDec(nodeContent(currentconditioncontent, "operand"))
                    ElseIf usedoperator = ">=" Then
                        evaluatedconditionresult = CDec(data(nodeContent(currentconditioncontent, "field"))) >= CDec(nodeContent(currentconditioncontent, "operand"))
                    ElseIf usedoperator = "<=" Then
                        evaluatedconditionresult = CDec(data(nodeContent(currentconditioncontent, "field"))) <= CDec(nodeContent(currentconditioncontent, "operand"))
                    ElseIf usedoperator = "&" Then
                        ' A bit test: for example, field value 6 with operand 2 gives 6 And 2 = 2,
                        ' which is true. An operator not listed here leaves the previous result
                        ' unchanged.
                        evaluatedconditionresult = CDec(data(nodeContent(currentconditioncontent, "field")) And CDec(nodeContent(currentconditioncontent, "operand"))) > 0
                    End If
                    If Not evaluatedconditionresult Then
                        Exit Do
                    Else
                        condition += 1
                        currentconditioncontent = nodeContent(currentnodecontent, "condition[" & condition & "]")
                    End If


                Loop
                If evaluatedconditionresult Then
                    ' Perform action
                    Dim action = 0
                    Dim currentactioncontent = nodeContent(currentnodecontent, "action[" & action & "]")
                    Do While currentactioncontent <> Chr(0)
                        ' performAction catches its own errors, so one failing action does not
                        ' stop the next.
                        performAction(conn, currentactioncontent, resourceIdentifier, data)
                        action += 1
                        currentactioncontent = nodeContent(currentnodecontent, "action[" & action & "]")
                    Loop
                End If
                trigger += 1
                currentnodecontent = nodeContent(trigdata, "trigger[" & trigger & "]")
            Loop
        Catch ex As Exception
            Log.Information("testTrigger Error: " & ex.ToString)
        End Try

    End Sub
    Public Sub StopServer()
        ' The listener is stopped before the flag is set. Once the flag is set, startClient
        ' returns at once for any socket that still arrives.
        GPSListener.Stop()
        Stopped = True
        Log.Information("Server stopped")
    End Sub

End Class
