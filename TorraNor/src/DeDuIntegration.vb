' Forwards queued external_sync rows to DeDu and records the outcome on each row. SyncHandlerDeDu
' selects due rows with a retry back-off and keeps its reader open on conn2 as the shared
' MelroroCommon.rs2. For each row that passes a project filter, it sets MelroroCommon.id, raises
' the attempt count and calls processEntryDeDu. processEntryDeDu reads the current rs2 row's XML,
' rechecks the project and builds a DeDuTask from the work order or time report. It then sends a
' CreateTask or UpdateTask request and marks the row completed, or writes the error so the row is
' retried. The handler must position rs2 and set id before each call, because processEntryDeDu
' reads both and does all of its own SQL on conn3.
Imports System.Xml
Imports System.IO.Compression
Imports System.Text
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ServiceModel
Imports ZalsaLio.Integration.DeDu
Imports ZalsaLio.Integration.DeDu.Actions
Imports ZalsaLio.Integration.DeDu.Models
Imports ZalsaLio.Integration
Imports ZalsaLio.Data.Models
Imports ZalsaLio.ExternalSync.Edi
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.__ExternalSync
Imports System.Net.Http
Imports System.Xml.Serialization
Imports Serilog
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

''' <summary>
''' Forwards queued work orders (object type 7) and time reports (object type 8) from external_sync
''' to DeDu. It relies on the shared MelroroCommon state (rs2, id, conn2, conn3) that
''' SyncHandlerDeDu sets for the current row.
''' </summary>
Module DeDuIntegration

    ''' <summary>
    ''' Huvudmetod för synkning av arbetsorder till DeDu
    ''' </summary>
    ''' <param name="syncConfig">Synkinställningar för anslutning till DeDu API</param>
    ''' <param name="debugg">Används endast för utvecklingssyfte</param>
    Public Sub processEntryDeDu(ByVal syncConfig As ExternalSyncConfig, Optional debugg As Boolean = False)

        ' debug becomes the row's str_debugdata at the end. logging collects entries that are
        ' joined into it with ", " on success and with line breaks on failure.
        Dim debug As String = ""
        Dim logging As New List(Of String)()

        Dim content As Object
        ' rs2 must already be on the current row through Read in SyncHandlerDeDu; nothing here
        ' advances it.
        content = rs2.Item("str_data")
        Dim xml As XDocument

        ' The numbered config parameters carry the DeDu credentials, the endpoint, a project key
        ' (Parameter4, matched against projectview.int_custom3) and the mapping defaults.
        Dim user As String = syncConfig.Parameter1
        Dim pw As String = syncConfig.Parameter2
        Dim url As String = syncConfig.Parameter3
        Dim sendAllTasks As String = syncConfig.Parameter5
        Dim professionId As String = syncConfig.Parameter6
        Dim projectId As String = syncConfig.Parameter4
        ' Commas on both sides let a substring test match whole ids only. With Parameter9 "3,12"
        ' the list is ",3,12,", so order type 1 is tested as ",1," and does not match inside
        ' ",12,". An empty Parameter9 gives ",," and blocks no numbered type.
        Dim blockedWorkOrderTypes As String = "," & syncConfig.Parameter9 & ","
        ' Parameter10 and Parameter11 are fallbacks used only for work orders, and only when no
        ' mapped deduvalue is found.
        Dim taskSubCategoryId As String = syncConfig.Parameter10
        Dim taskpriorityID As String = syncConfig.Parameter11

        Try
            ' Assuming 'content' contains the original XML data
            Dim finalString As String = MelroroCommon.EscapeXmlContent(content)

            ' The stored fragment is wrapped in a syncdata element before parsing so it has a
            ' single root; Descendants then finds each field by name at any depth.
            xml = XDocument.Parse($"<syncdata>{finalString}</syncdata>")
            Dim suitedForSync As Boolean = False
            ' This check is stricter than the one in SyncHandlerDeDu. The project's int_custom3
            ' must equal Parameter4 here, so a row whose project has a null value passes the
            ' handler but is skipped here and still marked completed below. The work-order id
            ' comes from the "id" node for object type 7 and from "int_workorder" for type 8.
            Dim rsFwCheck As SqlDataReader = New SqlCommand("select top 1 projectview.int_custom3 " &
                                                            "from workorderview with(nolock) " &
                                                            "left join projectview with(nolock) on projectview.int_project0 = workorderview.int_project0 and projectview.int_project1 = workorderview.int_project1 and projectview.int_project2 = workorderview.int_project2 " &
                                                            "where workorderview.id = " & toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2.Item("str_data"), IIf(MelroroCommon.rs2.Item("int_objecttype") = 7, "id", "int_workorder"), vbNullChar)) & " " &
                                                            "and projectview.int_custom3 = " & toSQLint(projectId), MelroroCommon.conn3).ExecuteReader()

            ' Only whether a row exists matters; the selected value is never read.
            suitedForSync = rsFwCheck.Read()
            rsFwCheck.Close()
            If suitedForSync Then

                Dim objecttype = rs2.Item("int_objecttype")

                If objecttype = 7 Then 'case

                    Dim workorderId As String

                    ' Value on a Descendants sequence returns the first element's text, or Nothing
                    ' when the element is missing. Previous status 6 and new status 0 give "6:0",
                    ' and a missing previous status gives ":0", which no Case below matches.
                    Dim statusPreviousId As String = xml.Descendants("int_status_previous").Value()
                    Dim statusNewId As String = xml.Descendants("int_status").Value()
                    Dim statusTransaction As String = $"{statusPreviousId}:{statusNewId}"
                    Dim workorderMessage As String = xml.Descendants("str_comment").Value()
                    workorderId = xml.Descendants("id").Value()

                    'DeDu fields
                    Dim taskSubCategoryId_ As Integer = 0

                    ' The order's int_custom2 selects an object_value row of property
                    ' workorder_custom2. The "deduvalue" key of that row's str_parameter becomes
                    ' the DeDu sub-category id. Without such a row the id falls back to
                    ' Parameter10, and otherwise stays 0.
                    Dim rsTaskSupCat As SqlDataReader = New SqlCommand("select top 1 str_parameter from object_value where int_property = (select top 1 id from object_property where str_name = 'workorder_custom2') and int_no = " & toSQLint(xml.Descendants("int_custom2")?.Value()), conn3).ExecuteReader()
                    If rsTaskSupCat.Read Then 'Try to get from synctarget parameter
                        taskSubCategoryId_ = toSQLint(querystringValue(rsTaskSupCat.Item("str_parameter"), "deduvalue"))
                    ElseIf Not String.IsNullOrEmpty(taskSubCategoryId) Then 'Use default value from Melroro APP
                        taskSubCategoryId_ = toSQLint(taskSubCategoryId)
                    End If
                    rsTaskSupCat.Close()


                    Dim taskPriority_ As Integer = 0

                    ' Priority is resolved the same way from int_custom6 and the workorder_custom6
                    ' property, falling back to Parameter11 and then to 0.
                    Dim rsTaskPriority As SqlDataReader = New SqlCommand("select top 1 str_parameter from object_value where int_property = (select top 1 id from object_property where str_name = 'workorder_custom6') and int_no = " & toSQLint(xml.Descendants("int_custom6")?.Value()), conn3).ExecuteReader()
                    If rsTaskPriority.Read Then 'Try to get from synctarget parameter
                        taskPriority_ = toSQLint(querystringValue(rsTaskPriority.Item("str_parameter"), "deduvalue"))
                    ElseIf Not String.IsNullOrEmpty(taskpriorityID) Then 'Use default value from Melroro APP
                        taskPriority_ = toSQLint(taskpriorityID)
                    End If
                    rsTaskPriority.Close()



                    ' The project's str_customtext1 becomes the DeDu structure destination, with
                    ' "0" when there is no project row or the value is null.
                    Dim organizationNumber As String = "0"

                    Dim rsCreditor As SqlDataReader = New SqlCommand("select top 1 str_customtext1 from project where int_project0 = " & toSQLint(xml.Descendants("int_project0")?.Value()) & " and int_project1 = " & toSQLint(xml.Descendants("int_project1")?.Value()) & " and int_project2 = " & toSQLint(xml.Descendants("int_project2")?.Value()), conn3).ExecuteReader()
                    If rsCreditor.Read() AndAlso Not IsDBNull(rsCreditor.Item("str_customtext1")) Then
                        organizationNumber = rsCreditor.Item("str_customtext1")
                    End If

                    ' When the text holds a comma, only its second comma-separated part is kept:
                    ' "A,B" gives "B", and "A,B,C" also gives "B".
                    If InStr(organizationNumber, ",") > 0 Then
                        organizationNumber = Split(organizationNumber, ",")(1)

                    End If

                    rsCreditor.Close()
                    ' The transition is logged before any decision, so it appears in the debug
                    ' data even when nothing is sent.
                    logging.Add($"Status transition: {statusTransaction}")

                    Dim deduTask = New DeDuTask()
                    ' sendData decides whether any request is made; createHandLeTask chooses
                    ' CreateTask over UpdateTask.
                    Dim sendData As Boolean = False
                    Dim createHandLeTask As Boolean = False

                    Using context = New MelroroContext(dsn)
                        Try

                            ' The id from the XML is compared as a Double. A missing order gives
                            ' Nothing, so neither branch runs, nothing is sent and the row is
                            ' still completed.
                            Dim workorder As workorder = context.workorder.SingleOrDefault(Function(w) w.id = CDbl(workorderId))

                            If workorder IsNot Nothing Then

                                ' A blocked order type jumps past both branches with sendData
                                ' False, so the row is completed without a request.
                                If (Not workorder.int_ordertype Is Nothing AndAlso blockedWorkOrderTypes.Contains("," & workorder.int_ordertype.ToString() & ",")) Then 'Kontrollerar om Arbetsordertypen är blockerad från synkning i befintlig integration.
                                    GoTo SkipSending
                                End If

                                ' The update branch needs an existing reference that does not
                                ' start with "NOUPDATE_" and an external system equal to "dedu" in
                                ' any letter case.
                                If Not workorder.str_external_reference Is Nothing AndAlso workorder.str_external_reference <> "" AndAlso Left(workorder.str_external_reference, Len("NOUPDATE_")) <> "NOUPDATE_" AndAlso LCase(workorder.str_external_system) = "dedu" Then

                                    Log.Information($"Found workorder id = {workorder?.id} with external ref = {workorder?.str_external_reference} and statusTransaction = {statusTransaction}")

                                    deduTask.OrderNumber = workorder.str_external_reference

                                    ' Only the listed transitions produce an update. "6:0" and
                                    ' "0:0" send a carbon-copy note without mail, the three
                                    ' transitions into 2 send a keeping comment with mail, and
                                    ' every other transition sends nothing.
                                    Select Case statusTransaction
                                        Case "6:0"

                                            deduTask.Comment = "Order mottagen!"
                                            deduTask.CommentType = "DK" '[K]eeping - information for keeping, [DK] - carbon copy (information), [H] - Update (exchange communication based on a status update), [EK] - Delete information

                                            deduTask.SendTaskMail = 0
                                            deduTask.TaskSubCategory = New TaskSubCategory With {.Id = taskSubCategoryId_}
                                            deduTask.TaskPriority = New TaskPriority With {.Id = taskPriority_}

                                            sendData = True

                                        Case "6:2", "0:2", "1:2"
                                            Dim lastTimeReport As String = getLastTimeReportComment(workorderId)
                                            ' str_salesman is not in the XML; it is the
                                            ' salesman-name column added by the selection query in
                                            ' SyncHandlerDeDu.
                                            deduTask.Comment = $"Ärendet avslutat, av [{rs2.Item("str_salesman")}]"
                                            deduTask.CommentType = "K"
                                            deduTask.SendTaskMail = 1
                                            deduTask.TaskSubCategory = New TaskSubCategory With {.Id = taskSubCategoryId_}
                                            deduTask.TaskPriority = New TaskPriority With {.Id = taskPriority_}
                                            sendData = True

                                        Case "0:0"
                                            deduTask.Comment = "Ärendet uppdaterat"
                                            deduTask.CommentType = "DK" '[K]eeping - information for keeping, [DK] - carbon copy (information), [H] - Update (exchange communication based on a status update), [EK] - Delete information


                                            deduTask.SendTaskMail = 0
                                            deduTask.TaskSubCategory = New TaskSubCategory With {.Id = taskSubCategoryId_}
                                            deduTask.TaskPriority = New TaskPriority With {.Id = taskPriority_}
                                            sendData = True

                                        Case Else
                                            sendData = False
                                    End Select
                                ElseIf (sendAllTasks = "1" And rs2.Item("int_task") = 0 And (workorder.str_external_reference Is Nothing OrElse workorder.str_external_reference = "")) Then
                                    deduTask.SendTaskMail = 1
                                    If taskSubCategoryId_ <> 0 Then deduTask.TaskSubCategory = New TaskSubCategory With {.Id = taskSubCategoryId_}
                                    If taskPriority_ <> 0 Then deduTask.TaskPriority = New TaskPriority With {.Id = taskPriority_}
                                    deduTask.Description = workorder.str_description
                                    ' Parameter6 is sent as the profession id, and the destination
                                    ' is the organization number worked out above.
                                    deduTask.Profession = New Profession With {.Id = professionId}
                                    deduTask.Structure = New [Structure] With {.DestinationId = organizationNumber}

                                    ' A reporter is attached only when a contact person is named;
                                    ' phone and email are added individually when non-empty.
                                    If workorder.str_contactperson <> "" Then

                                        Dim deduUser = New User() With {.Name = workorder.str_contactperson}

                                        If workorder.str_contactphone <> "" Then deduUser.Phone = workorder.str_contactphone
                                        If workorder.str_contactemail <> "" Then deduUser.Email = workorder.str_contactemail

                                        deduTask.ReportedBy = deduUser
                                    End If
                                    createHandLeTask = True
                                    sendData = True
                                End If
                            End If

' Both the blocked-type jump and the normal flow arrive here; with sendData False the Using block
' ends without a request.
SkipSending:

                            If sendData Then
                                Try
                                    ' The serialized XML only goes into the debug log; TaskAsync
                                    ' is handed the DeDuTask object itself.
                                    Dim xmlSerializer As New XmlSerializer(GetType(DeDuTask))
                                    Dim sb As StringBuilder = New StringBuilder()
                                    Dim sw As New StringWriterWithEncoding(sb, System.Text.Encoding.UTF8)

                                    xmlSerializer.Serialize(sw, deduTask)
                                    Dim VerificationString = sw.ToString()

                                    logging.Add($"{VerificationString}")

                                    ' log and url are shared fields on Requests, so they are
                                    ' assigned again before every call.
                                    ZalsaLio.Integration.DeDu.Actions.Requests.log = New Action(Of String)(AddressOf Log.Information)

                                    ZalsaLio.Integration.DeDu.Actions.Requests.url = url
                                    If createHandLeTask Then
                                        ' Wait blocks until DeDu answers. The id of the new task
                                        ' is read from the response header "ID"; if that header is
                                        ' absent, reading its value throws and the catch below
                                        ' handles it.
                                        Dim result As Task(Of HttpResponseMessage) = ZalsaLio.Integration.DeDu.Actions.Requests.TaskAsync("CreateTask", deduTask, user, pw)
                                        result.Wait()

                                        Dim returnHeaders = result.Result.Headers
                                        Dim externalID As String = returnHeaders.FirstOrDefault(Function(x) x.Key = "ID").Value.FirstOrDefault

                                        ' Storing the returned id with system "DeDu" makes the
                                        ' order pass the reference test above on later status
                                        ' changes, so it then takes the update branch.
                                        workorder.str_external_reference = externalID
                                        workorder.str_external_system = "DeDu"

                                        context.Entry(workorder).State = EntityState.Modified
                                        context.SaveChanges()

                                    Else
                                        ZalsaLio.Integration.DeDu.Actions.Requests.TaskAsync("UpdateTask", deduTask, user, pw).Wait()
                                    End If

                                    ' The config's sync time is updated only after a successful
                                    ' request.
                                    MelroroSyncHandler.UpdateSyncTime(syncConfig.Id)
                                Catch ex As Exception
                                    Dim errorText As String = $"Error on processing dedu task update workorder - '{ex.Message}' with inner exception '{ex.InnerException?.Message}' and stack trace: {ex.StackTrace}"
                                    Log.Error(ex, errorText)
                                    ' The exception is wrapped again by the catch below and
                                    ' finally recorded by the outer catch. time_completed is
                                    ' therefore left null and the handler retries the row after
                                    ' its back-off.
                                    Throw New Exception($"Error on processing dedu task update workorder - {ex.Message}", ex)
                                End Try
                            End If
                        Catch ex As Exception
                            ' Any failure while loading the order or sending is logged, added to
                            ' the debug entries and rethrown to the outer catch.
                            Dim errorText As String = $"Error on setting up dedu task workorder - {ex.Message} {ex.InnerException?.Message}"
                            Log.Error(ex, errorText)
                            logging.Add(errorText)
                            Throw New Exception(errorText, ex)
                        End Try
                    End Using

                ElseIf objecttype = 8 Then 'Time report

                    Dim workorderId As String

                    Dim timeReportId As String = xml.Descendants("id").Value()
                    workorderId = xml.Descendants("int_workorder").Value()
                    Dim note As String = xml.Descendants("str_description").Value()
                    Dim statusPreviousId As String = xml.Descendants("int_status_previous").Value()
                    Dim newStatus As String = xml.Descendants("int_status").Value()

                    ' Only a time report that moves into status 1 from a different status is
                    ' forwarded; any other report is just marked completed.
                    If newStatus = 1 And statusPreviousId <> 1 Then

                        Using context As New MelroroContext(dsn)

                            ' The query already excludes orders without a reference, so such an
                            ' order yields Nothing and the report is completed without a request.
                            Dim workorder As workorder = context.workorder.Where(Function(w) w.str_external_reference <> "").Where(Function(w) w.str_external_reference <> Nothing).SingleOrDefault(Function(w) w.id = CDbl(workorderId))

                            ' This path checks the NOUPDATE_ prefix but not str_external_system.
                            If workorder IsNot Nothing AndAlso Not workorder.str_external_reference Is Nothing AndAlso workorder.str_external_reference <> "" AndAlso Left(workorder.str_external_reference, Len("NOUPDATE_")) <> "NOUPDATE_" Then

                                If (Not workorder.int_ordertype Is Nothing AndAlso blockedWorkOrderTypes.Contains("," & workorder.int_ordertype.ToString() & ",")) Then 'Kontrollerar om Arbetsordertypen är blockerad från synkning i befintlig integration.
                                    GoTo SkipTimeReport
                                End If


                                Log.Information($"Found workorder, from time report, id = {workorder?.id} with external ref = {workorder?.str_external_reference}")

                                Dim deduTaskTr As New DeDuTask

                                Try

                                    deduTaskTr.OrderNumber = workorder.str_external_reference
                                    ' The DeDu comment is the time report's description with the
                                    ' salesman name appended.
                                    deduTaskTr.Comment = note & $", av [{rs2.Item("str_salesman")}]"
                                    deduTaskTr.CommentType = "DK"
                                    deduTaskTr.SendTaskMail = 1

                                    Dim taskSubCategoryId_tr As Integer = 0
                                    ' Here the mapping uses the int_custom2 and int_custom6 stored
                                    ' on the order, not the XML, and has no parameter fallback. An
                                    ' unmapped value therefore sends id 0.
                                    Dim rsTaskSupCatTr As SqlDataReader = New SqlCommand("select top 1 str_parameter from object_value where int_property = (select top 1 id from object_property where str_name = 'workorder_custom2') and int_no = " & toSQLint(workorder.int_custom2), conn3).ExecuteReader()
                                    If rsTaskSupCatTr.Read Then 'Try to get from synctarget parameter
                                        taskSubCategoryId_tr = toSQLint(querystringValue(rsTaskSupCatTr.Item("str_parameter"), "deduvalue"))
                                    End If
                                    rsTaskSupCatTr.Close()

                                    Dim taskPriority_tr As Integer = 0
                                    Dim rsTaskPriorityTr As SqlDataReader = New SqlCommand("select top 1 str_parameter from object_value where int_property = (select top 1 id from object_property where str_name = 'workorder_custom6') and int_no = " & toSQLint(workorder.int_custom6), conn3).ExecuteReader()
                                    If rsTaskPriorityTr.Read Then 'Try to get from synctarget parameter
                                        taskPriority_tr = toSQLint(querystringValue(rsTaskPriorityTr.Item("str_parameter"), "deduvalue"))
                                    End If
                                    rsTaskPriorityTr.Close()

                                    deduTaskTr.TaskSubCategory = New TaskSubCategory With {.Id = taskSubCategoryId_tr}
                                    deduTaskTr.TaskPriority = New TaskPriority With {.Id = taskPriority_tr}

                                    Dim xmlSerializer As New XmlSerializer(GetType(DeDuTask))
                                    Dim sb As StringBuilder = New StringBuilder()
                                    Dim sw As New StringWriterWithEncoding(sb, System.Text.Encoding.UTF8)

                                    xmlSerializer.Serialize(sw, deduTaskTr)
                                    Dim VerificationString = sw.ToString()

                                    logging.Add($"{VerificationString}")


                                    ZalsaLio.Integration.DeDu.Actions.Requests.log = New Action(Of String)(AddressOf Log.Information)
                                    ZalsaLio.Integration.DeDu.Actions.Requests.url = url
                                    ZalsaLio.Integration.DeDu.Actions.Requests.TaskAsync("UpdateTask", deduTaskTr, user, pw).Wait()
                                    Log.Information($"Updated order {deduTaskTr.OrderNumber} with time report, {deduTaskTr.CommentType} {deduTaskTr.Comment}")
                                    MelroroSyncHandler.UpdateSyncTime(syncConfig.Id)
                                Catch ex As Exception
                                    Log.Error(ex, $"Error on procssing dedu task update timereport - {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}") 'Update external_sync
                                    ' The rethrow reaches the outer catch, which stores the error
                                    ' on the queue row.
                                    Throw New Exception($"Error on processing dedu task update timereport connected to workorder.id = {workorder.id} - {ex.Message}", ex)
                                End Try

                            End If

' The blocked-type jump lands here inside the Using, so the context is still disposed.
SkipTimeReport:

                        End Using

                    End If

                End If

            End If

            ' The success path also covers rows that sent nothing: not suited, blocked, an
            ' unmatched transition or a missing order. Each of these is marked completed.
            debug = debug & Join(logging.ToArray(), ", ")

            ' id is the shared MelroroCommon.id set by SyncHandlerDeDu. Apostrophes in the debug
            ' text are doubled to keep the SQL literal intact.
            Dim text = "update external_sync set time_completed = getdate(), str_debugdata = '" & Replace(debug, "'", "''") & "' where id = " & id

            query = New SqlCommand(text, MelroroCommon.conn3)
            query.ExecuteNonQuery()

        Catch ex As Exception
            ' Failure leaves time_completed null, so the row stays eligible for retry under the
            ' back-off in SyncHandlerDeDu.
            Log.Error(ex, $"Error on DeDU export: {ex.Message}")


            debug = debug & Join(logging.ToArray(), vbNewLine)
            ' Err.Description holds the message of the exception just caught, normally the wrapped
            ' message from the inner handlers.
            query = New SqlCommand("update external_sync set str_error = '" & toSQLstr(Err.Description) & "', str_debugdata = '" & Replace(debug, "'", "''") & "' where id = " & id, conn3)
            query.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Vi behöver senaste informationen för att kommunicera till kund hos DeDu. Denna metod hämtar den texten använd det objId vi fått
    ''' </summary>
    ''' <param name="id">Arbetsorderns id</param>
    Function getLastTimeReportComment(id As Integer) As String
        ' The function opens its own connection from dsn and takes the description of the most
        ' recently modified time report for the order. It returns "" when there is no report or
        ' its description is null.
        Dim comment As String = ""
        Using connection As New SqlConnection(MelroroCommon.dsn)
            connection.Open()

            Dim query As String = "select top 1 str_description from timereport where int_workorder = @int_workorder order by time_modified desc"
            Dim command As New SqlCommand(query, connection)
            command.Parameters.AddWithValue("@int_workorder", id)

            Dim result As Object = command.ExecuteScalar()

            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                comment = CStr(result)
            End If
        End Using

        Return comment
    End Function

    ''' <summary>
    ''' Denna metod fortsätter processen till processEntryDeDu och styr justering av in-parametrar för integration.
    ''' detta kan göras genom att sätta parameter till vilket SyncTarget som önskas. Att sätta kriterier är i dagsläget aktuellt och en bra idé.
    ''' </summary>
    ''' <param name="syncConfig">DeDu config</param>
    Public Sub SyncHandlerDeDu(ByVal syncConfig As ExternalSyncConfig)

        ' Only configs of the DeDu export type are handled; for any other type the method returns
        ' without work.
        If syncConfig.ResourceType = ExternalSyncType.ExportDeDu Then

            ' The cheaper existence check skips the main query when the company has nothing
            ' queued.
            If MelroroSyncHandler.externalSyncToProcessExists(syncConfig.Company) Then
                Dim projectId As String = syncConfig.Parameter4
                Dim objectTypes As New List(Of String) From {CStr(7), CStr(8)}
                ' Retries back off by attempt count: a new row is taken at once, after one attempt
                ' it waits 600 s, after two 7200 s, after three 72000 s, and after four it is
                ' never selected again. Rows with a nonzero int_noretry are taken only on their
                ' first attempt. At most 1000 rows are read per run, oldest id first.
                Dim query$ =
                    "select top 1000 *, (select str_name from salesman with(nolock) where salesman.id = int_salesman) as str_salesman " &
                    "from external_sync with (nolock) " &
                    "where time_completed is null " &
                    "and int_company = " & syncConfig.Company & " " &
                    "and int_objecttype in (" & Join(objectTypes.ToArray(), ",") & ") " &
                    "and ( (isnull(int_attempts, 0) = 0) " &
                    "or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) " &
                    "or (isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200) " &
                    "or (isnull(int_attempts, 0) = 3 and datediff(second,time_executed, getdate()) > 72000) " &
                    ") " &
                    "and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) " &
                    "order by int_company, id"

                ' The reader stays open on conn2 for the whole loop, so every other command here
                ' and in processEntryDeDu runs on conn3.
                MelroroCommon.query = New SqlCommand(query, MelroroCommon.conn2)
                MelroroCommon.rs2 = MelroroCommon.query.ExecuteReader()

                Try
                While MelroroCommon.rs2.Read()

                    ' This filter is looser than the one in processEntryDeDu because it also
                    ' accepts projects whose int_custom3 is null or 0. Rows that fail it are left
                    ' untouched for the next run.
                    Dim rsFwCheck As SqlDataReader = New SqlCommand("select top 1 workorderview.id from workorderview with(nolock) " &
                                                                    "left join projectview with(nolock) on projectview.int_project0 = workorderview.int_project0 and projectview.int_project1 = workorderview.int_project1 and projectview.int_project2 = workorderview.int_project2 " &
                                                                    "where workorderview.id = " & toSQLint(MelroroCommon.nodeContent(MelroroCommon.rs2.Item("str_data"), IIf(MelroroCommon.rs2.Item("int_objecttype") = 7, "id", "int_workorder"), vbNullChar)) & " " & "and (projectview.int_custom3 = " & toSQLint(projectId) & " or isnull(projectview.int_custom3, 0) = 0) ", conn3).ExecuteReader()

                    Dim suitedForSync As Boolean = rsFwCheck.Read()
                    rsFwCheck.Close()
                    If suitedForSync Then

                        ' id and int_attempts are shared state; processEntryDeDu writes its result
                        ' to the external_sync row with this id.
                        MelroroCommon.id = MelroroCommon.rs2.Item("id")
                        MelroroCommon.int_attempts = MelroroCommon.rs2.Item("int_attempts")
                        Log.Information("Begin processing external_sync.id: " & id)

                        Try
                            ' syncStatus is cleared before each row, so a value left by an earlier
                            ' failed row does not carry over.
                            MelroroCommon.syncStatus = False            'Ready for next job if status all ready is been on but error been taken 


                            Dim Stopwatch As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew

                            ' Increment sync attempts
                            Dim incrementSql As String = MelroroCommon.IncrementSyncAttemptsSql(MelroroCommon.id)
                            ' The attempt is counted before processing, so a failure still moves
                            ' the row to the next back-off step.
                            MelroroCommon.query = New SqlCommand(incrementSql, conn3)
                            MelroroCommon.query.ExecuteNonQuery()

                            ' processEntryDeDu catches its own errors and records them on the row.
                            ' As a result, the config's time_sync and str_synckey are usually
                            ' updated even after a failed send.
                            processEntryDeDu(syncConfig)
                            MelroroCommon.query = New SqlCommand("update external_sync_config set time_sync = getdate(), str_synckey = " & id & " where id = " & syncConfig.Id, conn3)
                            MelroroCommon.query.ExecuteNonQuery()

                        Catch ex As Exception
                            ' Errors from counting or recording are only logged, and the loop
                            ' continues with the next row.
                            Log.Error(ex, ex.ToString())
                        End Try
                    End If

                End While

                Finally
                ' The shared reader is closed even if the loop throws, which frees conn2 for its
                ' next use.
                rs2.Close()
                End Try
            End If
        End If

    End Sub

End Module
