' Exports one queued sync record to a remote XML web service and records the outcome in the
' database. The record's str_data fragment is parsed, and int_objecttype picks a branch for
' customers, projects, time reports, sales invoices, supplier invoices or article orders. Each
' branch maps the data through an Export instance and serializes it with XmlSerializer. It then
' either posts the XML with MakeRequest or, when Parameter4 is not "1", writes it to a timestamped
' file in UPLOAD_FOLDER. Every serialized request and response is appended to allRequest, which is
' stored in external_sync.str_debugdata whether the export succeeds or fails. Document numbers
' parsed from responses flow through conditionalInvoiceNo into the preinvoice or supplierinvoice
' writeback, and any exception escaping a branch is caught at the end, where error text is stored
' instead of a completion time.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.Web.Mail
Imports TorraNor.RekylCommon
Imports ZalsaLio.Data.Models
Imports ZalsaLio.Integration
Imports ZalsaLio.Integration.Dynamics.Nav.Models.xml
Imports ZalsaLio.Integration.Dynamics.Nav
Imports ZalsaLio.Integration.Dynamics.Nav.Actions
Imports ZalsaLio.Integration.Infrastructure.Oauth
Imports ZalsaLio.Integration.Infrastructure.AdInvoicing

Partial Module NavIntegration

    ''' <summary>
    ''' rs2, query, conn3, dsn and id are not declared here and are used as already prepared.
    ''' Nothing is returned: failures inside the Try are written to the database rather than thrown
    ''' to the caller.
    ''' </summary>
    Private Sub processEntryNav()

        ' Stays 0 unless a sales invoice, supplier invoice or article order response is parsed.
        ' The writeback after the Select stores it as int_documentno, so a file-only run writes 0
        ' there.
        Dim conditionalInvoiceNo As Integer
        ' Collects every serialized payload, the plus/minus markers and each response, in order.
        ' It is written to str_debugdata in both the success update and the error update, so
        ' whatever was built before a failure is still kept.
        Dim allRequest As String = ""

        ' Loaded in a short-lived context before the Try, so a database failure here escapes the
        ' routine without the error update. The entity is used only as the argument to
        ' HandleSynkException in the time report branch.
        Dim externalSyncConfig As Object
        Using _db As New RekylContext(dsn)
            Dim es As Short = __global__externalSyncConfig.Id
            ' SingleOrDefault gives Nothing when no row has this id and throws when more than one
            ' does.
            externalSyncConfig = _db.external_sync_config.SingleOrDefault(
                Function(o) o.id = es)
        End Using

        Try
            If sync_debug Then
                Serilog.Log.Information("Entering processEntryNav")
            End If

            ' str_data holds sibling elements with no single root, so it is wrapped in a syncdata
            ' element before parsing. CStr throws on a DBNull value, and the outer catch records
            ' that as the sync error.
            Dim xdata As String = CStr(rs2("str_data"))
            ' Kept as the raw column value. Only the supplier invoice mapping receives it in this
            ' form; other branches re-read and convert the column themselves.
            Dim writebackid = rs2("int_writebackid")
            Dim syncdata As XDocument = XDocument.Parse(String.Format("<syncdata>{0}</syncdata>", xdata))
            ' Parameter1 to Parameter4 supply the endpoint URL, the credentials and the send
            ' switch. Parameter2 must contain a slash because every Export below splits it into
            ' Domain and UserName, e.g. "DOMAIN/user" gives "DOMAIN" and "user".
            Dim url As String = __global__externalSyncConfig.Parameter1
            Dim upuser As String = __global__externalSyncConfig.Parameter2
            Dim uppass As String = __global__externalSyncConfig.Parameter3
            ' Only the exact string "1" enables posting. Any other value, including empty or
            ' Nothing, makes every branch write its payload to a file under UPLOAD_FOLDER and skip
            ' response parsing.
            Dim sendRequests As Boolean = __global__externalSyncConfig.Parameter4 = "1"
            Dim connEmpCode As String = __global__externalSyncConfig.Parameter5
            ' CInt throws for a non-numeric Company value. The number is used only to look up the
            ' company row in the project branch.
            Dim companyId = CInt(__global__externalSyncConfig.Company)

            ' Branches exist for 0, 1, 8, 2, 3 and 10. Any other type exports nothing but still
            ' falls through to the writeback and the completion update, so the record is marked
            ' done.
            Dim objectType = rs2.GetInt32(rs2.GetOrdinal("int_objecttype"))
            Select Case objectType
                Case 0 'Customer
                    Dim syncdataFolder As String = UPLOAD_FOLDER
                    Dim objectName As String = GetSyncDisplayName("externalSyncObjecttypeCustomer")
                    Dim cusSerializer = New XmlSerializer(GetType(ZalsaLio.Integration.Infrastructure.Syncdata.CustomerSyncdata))
                    Dim cusReader As XmlReader
                    Dim cusdata As ZalsaLio.Integration.Infrastructure.Syncdata.CustomerSyncdata
                    Try
                        ' The fragment is wrapped in an element named after CustomerSyncdata so
                        ' the root element matches the name of the type the serializer is built
                        ' for. A parse or deserialization failure is logged and rethrown to the
                        ' outer catch.
                        cusReader = XDocument.Parse(
                        String.Format("<{0}>{1}</{2}>",
                        NameOf(ZalsaLio.Integration.Infrastructure.Syncdata.CustomerSyncdata),
                        xdata,
                        NameOf(ZalsaLio.Integration.Infrastructure.Syncdata.CustomerSyncdata))).CreateReader

                        cusdata = CType(cusSerializer.Deserialize(cusReader), ZalsaLio.Integration.Infrastructure.Syncdata.CustomerSyncdata)
                    Catch e As Exception
                        ' Logged before the plain Throw, which keeps the original exception and
                        ' stack trace. The outer catch stores its message as str_error.
                        Serilog.Log.Error(e, String.Format("Error on parsing customer sync data to xml: {0}", e.Message))
                        Throw
                    End Try
                    ' Remains Nothing in file mode, and StoreUpdateId below is still called with
                    ' it.
                    Dim requestNumber As String = Nothing
                    Try
                        ' Organisation numbers shorter than 10 characters are rejected before
                        ' mapping, e.g. "12345" throws while a 10-character value passes. The
                        ' catch below wraps the exception as "Error exporting customer: Invalid
                        ' organisation number ...".
                        If cusdata.str_corporateno.Length < 10 Then

                            Throw New Exception(String.Format("Invalid organisation number {0}", cusdata.str_corporateno))
                        End If
                        ' This Export is built with the Serilog logger object, while the other
                        ' branches pass AddressOf Serilog.Log.Information and so use a different
                        ' constructor.
                        Dim navActionExport = New Export(Serilog.Log.Logger) With {.Domain = upuser.Split("/"c)(0), .UserName = upuser.Split("/"c)(1), .Password = uppass}

                        ' CustomerMapping turns the deserialized record into the CustomerList that
                        ' is serialized, logged and posted or written to file.
                        Dim cusList = navActionExport.CustomerMapping(cusdata)

                        Dim ns = New XmlSerializerNamespaces
                        ' Mapping an empty prefix to an empty namespace stops XmlSerializer from
                        ' adding the xsi and xsd namespace declarations to the root element. Every
                        ' branch below does the same.
                        ns.Add("", "")

                        Dim fortnoxSerializer As New XmlSerializer(GetType(CustomerList))
                        Dim sd1 As String
                        Using sw As StringWriter = New StringWriter
                            Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(sw)
                                'Serialize custom. 
                                wtr.WriteStartDocument(False)

                                fortnoxSerializer.Serialize(wtr, cusList, ns)
                                ' The string is taken inside the Using block, before the writer is
                                ' disposed. It is reused as the request body and in the debug log.
                                sd1 = sw.ToString()

                                'log serialized data...
                                allRequest = allRequest & sd1
                            End Using
                        End Using

                        ' do the actual request.
                        If (sendRequests) Then
                            Dim response = ""
                            Try
                                ' MakeRequest posts the XML to url under the named operation and
                                ' returns the response body as a string. The catch folds the
                                ' message, inner message and stack trace into one exception, which
                                ' the outer handler stores as str_error.
                                response = navActionExport.MakeRequest(url, sd1, "PostCustomerXml")
                                allRequest = allRequest & $"{vbCrLf}Response:{vbCrLf}{response}{vbCrLf}"
                            Catch ex As Exception
                                Throw New Exception(
                                String.Format(
                                "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                response,
                                ex.Message,
                                ex.InnerException?.Message,
                                ex.StackTrace))
                            End Try

                            Try
                                ' The response must be well-formed XML.
                                ' ParseCustomerTransactionResult reads the PostCustomerResponse
                                ' result from it, and that value becomes the update id stored
                                ' after the Try.
                                requestNumber = ParseCustomerTransactionResult(XDocument.Parse(response), "PostCustomerResponse")
                            Catch ex As Exception
                                Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}",
                                    ex.Message,
                                    ex.InnerException?.Message,
                                    ex.StackTrace)
                                Serilog.Log.Error(ex, errmsg)
                                Throw
                            End Try
                        Else
                            ' File mode names the file from the customer number, the company and a
                            ' timestamp. The FFFF part drops trailing zeros of the fraction, so
                            ' names can differ in length. This branch uses GetDateTimeNow where
                            ' the other branches use DateTime.Now.
                            Dim ct = GetDateTimeNow()

                            Using testtw As TextWriter _
                                = New StreamWriter(
                                Path.Combine(syncdataFolder,
                                $"Customer-{cusdata.str_no} (company-{cusdata.int_company})-{ct:yyyyMMddHHmmssFFFF}.xml"))

                                fortnoxSerializer.Serialize(testtw, cusList, ns)
                            End Using
                        End If
                    Catch ex As Exception
                        Dim errmsg = $"Error exporting customer: {ex.Message}"
                        Serilog.Log.Error(ex, errmsg)

                        ' Wrapping keeps the original as InnerException. The outer catch stores
                        ' only this message, so the "Error exporting customer:" prefix is what
                        ' appears in str_error.
                        Throw New Exception(errmsg, ex)
                    End Try
                    ' Reached only when the export did not throw. StoreUpdateId receives the
                    ' display name prefixed with "Export " and the number parsed from the
                    ' response.
                    StoreUpdateId("Export " & objectName, requestNumber)

                Case 1 'Project
                    Dim syncdataFolder As String = UPLOAD_FOLDER
                    Dim projdata As ZalsaLio.Integration.Infrastructure.Syncdata.ProjectSyncData
                    Try
                        ' Project data is wrapped in a ProjectSyncData root before
                        ' deserialization. Failures are logged with message, inner message and
                        ' stack trace, then rethrown unchanged.
                        Dim projSyncdata As XDocument = XDocument.Parse(
                            String.Format("<ProjectSyncData>{0}</ProjectSyncData>",
                            xdata))
                        Dim projSerializer As New XmlSerializer(GetType(ZalsaLio.Integration.Infrastructure.Syncdata.ProjectSyncData))
                        Dim reader As XmlReader = projSyncdata.CreateReader
                        projdata = CType(projSerializer.Deserialize(reader), ZalsaLio.Integration.Infrastructure.Syncdata.ProjectSyncData)
                    Catch ex As Exception
                        Serilog.Log.Error(ex, String.Format("Error on parsing propject sync data to xml {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace))
                        Throw
                    End Try
                    Try
                        Dim terminatedcustomerno As String = ""

                        Using _db As New RekylContext(dsn)
                            ' The company row for companyId must exist: FirstOrDefault returns
                            ' Nothing otherwise, and the property read then throws and ends the
                            ' export. The row's str_trashcustomerno is passed to WorkorderMapping.
                            Dim tcomp As ZalsaLio.Data.company = _db.company.FirstOrDefault(Function(c) c.id = companyId)
                            terminatedcustomerno = tcomp.str_trashcustomerno
                        End Using

                        Dim navActionExport = New Export(AddressOf Serilog.Log.Information) With {.Domain = upuser.Split("/"c)(0), .UserName = upuser.Split("/"c)(1), .Password = uppass}
                        ' WorkorderMapping builds the single Project wrapped in the ProjectList.
                        ' BillToName is passed through toHTML afterwards, and the status fields
                        ' set by the mapping are overwritten in the block below.
                        Dim projList As ProjectList = New ProjectList With {.Project = navActionExport.WorkorderMapping(projdata, terminatedcustomerno)}
                        projList.Project.BillToName = toHTML(projList.Project.BillToName)

                        'Custom mapping for projects status. 
                        Try
                            ' int_status is read as a string, converted with CInt and later
                            ' compared with 4 through implicit conversion. A non-numeric value
                            ' fails, and the catch wraps it as "Error on custom mappings for
                            ' project".
                            Dim rsprojstatus As String = projdata.int_status
                            Dim finalInvoice As Boolean = False

                            ' Status 1, 2 and 6 give FinalInvoice False, and 4 and 5 give True.
                            ' Any other value, e.g. 3, also leaves False and keeps
                            ' TerminatedWithoutFinalInvoice as mapped.
                            Select Case CInt(rsprojstatus)
                                Case 1, 2, 6 'Open,Tied up, and Waiting for materials map to 0
                                    finalInvoice = False
                                Case 4, 5 'Closed or final invoiced map to 1
                                    finalInvoice = True

                                    ' For status 4 the flag comes from
                                    ' int_terminatedwithoutfinalinvoice through toSQLint, and for
                                    ' 5 it is forced to 1. Example: int_status "5" yields
                                    ' FinalInvoice True and TerminatedWithoutFinalInvoice 1.
                                    If rsprojstatus = 4 Then
                                        projList.Project.TerminatedWithoutFinalInvoice = toSQLint(projdata.int_terminatedwithoutfinalinvoice)
                                    Else
                                        projList.Project.TerminatedWithoutFinalInvoice = 1
                                    End If
                            End Select
                            ' Status is sent as 2 for every project whatever the source status.
                            ' Only FinalInvoice and TerminatedWithoutFinalInvoice carry the mapped
                            ' state.
                            projList.Project.Status = 2
                            projList.Project.FinalInvoice = finalInvoice
                        Catch ex As Exception
                            Throw New Exception("Error on custom mappings for project", ex)
                        End Try

                        ' Captured once, before serialization, and used only in the file name.
                        Dim ct As DateTime = DateTime.Now

                        Try
                            Dim projTypeOf As Type = GetType(ProjectList)
                            Dim s As New XmlSerializer(projTypeOf)
                            Dim ns As New XmlSerializerNamespaces()
                            ns.Add("", "")
                            Dim req As String = ""
                            Try
                                Dim str As New StringWriter()
                                Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(str)
                                    ' The request string is read from the StringWriter while the
                                    ' writer is still open and is appended to the debug log before
                                    ' any network call.
                                    s.Serialize(wtr, projList, ns)
                                    req = str.ToString()

                                    allRequest &= req
                                End Using
                            Catch ex As Exception
                                Serilog.Log.Error(ex, "Error on serializing xmldata to string")
                                Throw
                            End Try

                            If (sendRequests) Then
                                Dim response As String = ""
                                Try
                                    ' Posted as PostProjectXml. A failed request is wrapped in the
                                    ' same way as in the customer branch, carrying response,
                                    ' message, inner message and stack trace.
                                    response = navActionExport.MakeRequest(url, req, "PostProjectXml")
                                    allRequest &= $"{vbCrLf}Response:{vbCrLf}{response}"
                                Catch ex As Exception
                                    Throw New Exception(
                                String.Format(
                                "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                response,
                                ex.Message,
                                ex.InnerException?.Message,
                                ex.StackTrace))
                                End Try

                                Try
                                    ' The result parsed from PostProjectResponse is discarded. The
                                    ' project branch therefore leaves conditionalInvoiceNo at 0,
                                    ' and there is no writeback case for type 1.
                                    ParseTransactionResult(XDocument.Parse(response), "PostProjectResponse", 0)
                                Catch ex As Exception
                                    Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}",
                                    ex.Message,
                                    ex.InnerException?.Message,
                                    ex.StackTrace)
                                    Serilog.Log.Error(ex, errmsg)
                                    Throw
                                End Try
                            Else
                                ' File mode names the file after the trimmed int_writebackid and
                                ' the timestamp captured earlier.
                                Using sw As TextWriter = New StreamWriter(
                                    Path.Combine(
                                    syncdataFolder,
                                    $"Project-{rs2("int_writebackid").Trim()}-{ct:yyyyMMddHHmmssFFFF}.xml"))
                                    s.Serialize(sw, projList, ns)
                                End Using
                            End If
                        Catch ex As Exception
                            Serilog.Log.Error(ex, String.Format("Error createing files for project {0}", ex.Message))
                            ' Errors are wrapped twice on the way out: first as "Error creating
                            ' files for project ...", then below as "Error exporting project ..."
                            ' with the stack trace. The stored message nests both texts.
                            Throw New Exception(String.Format("Error creating files for project {0}", ex.Message), ex)
                        End Try
                    Catch ex As Exception
                        Serilog.Log.Error(ex, String.Format("Error exporting project {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace))
                        Throw New Exception(String.Format("Error exporting project {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace), ex)
                    End Try

                Case 8 'Time report
                    Dim syncdataFolder As String = UPLOAD_FOLDER

                    ' One Export instance serves every plus and minus post made for this time
                    ' report.
                    Dim navActionExport = New Export(AddressOf Serilog.Log.Information) _
                        With {.Domain = upuser.Split("/"c)(0), .UserName = upuser.Split("/"c)(1), .Password = uppass}

                    'Only post time if it is Approved and it was approved before as well...
                    If syncdata.Root.Element("int_status")?.Value.Trim() = "1" AndAlso
                        syncdata.Root.Element("int_status_previous")?.Value.Trim() = "1" Then
                        ' In the approved-to-approved case, presence of the elements is tested,
                        ' not their values. A current project without a previous one gives a plus
                        ' post only. Both present gives a minus post then a plus post, even if
                        ' they name the same project. No current project posts nothing. A missing
                        ' int_status makes the ?. chain yield Nothing, which is not equal to "1",
                        ' so such records go to the Else branch.
                        If ((syncdata.Root.Element("str_project") IsNot Nothing) AndAlso (syncdata.Root.Element("str_project_previous") Is Nothing)) Then '... and the project was added, then plus post.
                            'ADDED Project but time was not posted and now it is, (all data needed should be in plus post)
                            Serilog.Log.Information($"Time report on order moved to project {syncdata.Root.Element("str_project")?.Value}")

                            Try
                                ' The "plus post" and "minus post" markers separate the payloads
                                ' inside str_debugdata.
                                allRequest &= $"plus post{vbCrLf}"
                                ' TimereportMapping builds the TimeTransaction from the whole
                                ' syncdata document. The second argument selects the plus or minus
                                ' mapping.
                                Dim plusTimeReport As TimeTransaction = navActionExport.TimereportMapping(syncdata, "plus")
                                Dim ns = New XmlSerializerNamespaces
                                ns.Add("", "")

                                Dim serializerPlus As New XmlSerializer(GetType(TimeTransaction))
                                Dim ctPlus As DateTime = DateTime.Now
                                Dim reqPlus = ""

                                Dim strPlus As New StringWriter()
                                Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(strPlus)
                                    serializerPlus.Serialize(wtr, plusTimeReport, ns)
                                    reqPlus = strPlus.ToString()
                                    allRequest &= reqPlus
                                End Using

                                If (sendRequests) Then
                                    Dim responsePlus = ""
                                    Try
                                        responsePlus = navActionExport.MakeRequest(url, reqPlus, "PostProjectJournalLineXml")
                                        allRequest &= $"{vbCrLf}Response:{vbCrLf}{responsePlus}{vbCrLf}"
                                    Catch ex As Exception
                                        Throw New Exception(
                                    String.Format(
                                    "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                    responsePlus,
                                    ex.Message,
                                    ex.InnerException?.Message,
                                    ex.StackTrace))
                                    End Try

                                    Try
                                        ' Only a well-formed response containing a
                                        ' ProjectJournalLineAnswer passes. The parsed value is
                                        ' ignored because there is no writeback for time reports.
                                        ParseTransactionResult(XDocument.Parse(responsePlus), "ProjectJournalLineAnswer", 0)

                                    Catch ex As Exception
                                        ' Only the message is logged here. The rethrow sends the
                                        ' original exception to the HandleSynkException catch
                                        ' below.
                                        Dim errmsg = String.Format("Error, {0}", ex.Message)
                                        Serilog.Log.Error(ex, errmsg)
                                        Throw
                                    End Try
                                Else
                                    Using testplustw As TextWriter =
                                        New StreamWriter(Path.Combine(syncdataFolder, $"TimeReport-Plus-{rs2("int_writebackid").Trim()}-{ctPlus:yyyyMMddHHmmssFFFF}.xml"))
                                        serializerPlus.Serialize(testplustw, plusTimeReport, ns)
                                    End Using
                                End If
                            Catch ex As Exception
                                ' This catch does not rethrow. Unless HandleSynkException itself
                                ' throws, the routine continues and the record is marked completed
                                ' at the end, keeping the partial debug data.
                                HandleSynkException(externalSyncConfig, String.Format("Error creating plus post: ${0} ${1} ${2}" _
                                                                  , ex.Message _
                                                                  , ex.InnerException?.Message _
                                                                  , ex.StackTrace))
                            End Try
                        End If
                        If ((syncdata.Root.Element("str_project") IsNot Nothing) AndAlso (syncdata.Root.Element("str_project_previous") IsNot Nothing)) Then '... plus project was changed post minus and then plus. 
                            ' The project has been changed on a time report already posted to NAV. Post MINUS to old project
                            Serilog.Log.Information($"Time report moved from project: {syncdata.Root.Element("str_project_previous")?.Value} to project: {syncdata.Root.Element("str_project")?.Value}")
                            Try

                                ' ct, ns, serializer and sw are shared by the minus post and the
                                ' plus post that follow.
                                Dim ct As DateTime = DateTime.Now
                                Dim req As String = ""

                                Dim ns = New XmlSerializerNamespaces
                                ns.Add("", "")
                                Dim serializer As New XmlSerializer(GetType(TimeTransaction))
                                Dim sw As New StringWriter
                                allRequest &= $"minus post{vbCrLf}"
                                Try
                                    ' ChangePostSign is applied to every JobJournalLine of the
                                    ' minus mapping before serialization. The minus payload is
                                    ' therefore the sign-changed form of what TimereportMapping
                                    ' returned.
                                    Dim minusTimeReport As TimeTransaction = navActionExport.TimereportMapping(syncdata, "minus")
                                    'set final post to negative
                                    Array.ForEach(minusTimeReport.JobJournalLine, Sub(jobLine) jobLine.ChangePostSign())

                                    Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(sw)
                                        serializer.Serialize(wtr, minusTimeReport, ns)
                                        req = sw.ToString()
                                        allRequest &= req
                                    End Using

                                    If (sendRequests) Then
                                        Dim response = ""
                                        Try
                                            response = navActionExport.MakeRequest(url, req, "PostProjectJournalLineXml")
                                            allRequest &= $"{vbCrLf}Response:{vbCrLf}{response}{vbCrLf}"
                                        Catch ex As Exception
                                            Throw New Exception(
                                        String.Format(
                                        "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                        response,
                                        ex.Message,
                                        ex.InnerException?.Message,
                                        ex.StackTrace))
                                        End Try

                                        Try
                                            ParseTransactionResult(XDocument.Parse(response), "ProjectJournalLineAnswer", 0)
                                        Catch ex As Exception
                                            Dim errmsg = String.Format("Error, {0}", ex.Message)
                                            Serilog.Log.Error(ex, errmsg)
                                            Throw
                                        End Try
                                    Else
                                        Using testtw As TextWriter = New StreamWriter(
                                            Path.Combine(syncdataFolder, $"TimeReport-Minus-{rs2("int_writebackid").Trim()}-{ct:yyyyMMddHHmmssFFFF}.xml"))
                                            serializer.Serialize(testtw, minusTimeReport, ns)
                                        End Using
                                    End If
                                Catch ex As Exception
                                    HandleSynkException(externalSyncConfig, String.Format("Error creating minus post: ${0} ${1} ${2}" _
                                                                      , ex.Message _
                                                                      , ex.InnerException?.Message _
                                                                      , ex.StackTrace))
                                    ' Rethrowing skips the plus post below, so the new project is
                                    ' never posted when the minus post to the old project failed.
                                    ' The enclosing catch wraps the exception as a time report
                                    ' error.
                                    Throw
                                End Try
                                ' project WAS changed post PLUS to new project
                                allRequest &= $"plus post{vbCrLf}"
                                Try
                                    Dim plusTimeReport As TimeTransaction = navActionExport.TimereportMapping(syncdata, "plus")
                                    ' A fresh StringWriter is needed because reusing sw would
                                    ' place the minus XML in front of the plus request. The new ct
                                    ' gives the plus file its own time.
                                    ct = DateTime.Now
                                    sw = New StringWriter

                                    Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(sw)
                                        serializer.Serialize(wtr, plusTimeReport, ns)

                                        req = sw.ToString()
                                        allRequest &= req
                                    End Using

                                    If (sendRequests) Then
                                        Dim response = ""
                                        Try
                                            response = navActionExport.MakeRequest(url, req, "PostProjectJournalLineXml")
                                            allRequest &= $"{vbCrLf}Response:{vbCrLf}{response}{vbCrLf}"
                                        Catch ex As Exception
                                            Throw New Exception(
                        String.Format(
                        "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                        response,
                        ex.Message,
                        ex.InnerException?.Message,
                        ex.StackTrace))
                                        End Try

                                        Try
                                            ' A parse failure here goes to the catch below, which
                                            ' handles it without rethrowing. Unlike the minus
                                            ' post, a failed plus post does not stop the record
                                            ' from being marked completed.
                                            ParseTransactionResult(XDocument.Parse(response), "ProjectJournalLineAnswer", 0)
                                        Catch ex As Exception
                                            Dim errmsg = String.Format("Error, {0}", ex.Message)
                                            Serilog.Log.Error(ex, errmsg)
                                            Throw
                                        End Try
                                    Else
                                        Using testtw As TextWriter =
                                            New StreamWriter(
                                            Path.Combine(syncdataFolder, $"TimeReport-Plus-{rs2("int_writebackid").Trim()}-{ct:yyyyMMddHHmmssFFFF}.xml"))
                                            serializer.Serialize(testtw, plusTimeReport, ns)
                                        End Using
                                    End If
                                Catch ex As Exception
                                    HandleSynkException(externalSyncConfig, String.Format("Error creating plus post: ${0} ${1} ${2}" _
                                                                      , ex.Message _
                                                                      , ex.InnerException?.Message _
                                                                      , ex.StackTrace))
                                End Try
                            Catch ex As Exception
                                ' A failed minus post is rethrown to this catch after its
                                ' handler above; a failed plus post is only handled above.
                                Throw New Exception(String.Format("Error exporting time report {0} - {1}", ex.Message, ex.InnerException?.Message), ex)
                            End Try
                        End If
                    Else
                        'DO PLUSPOST
                        Dim statusDebugOn As Boolean = False
                        ' A fragment without the literal <int_status_previous> text is treated as
                        ' having no previous status. The previous status then stays 0, and an
                        ' approved status alone triggers a plus post. This is a plain text test,
                        ' so a self-closing or attributed tag does not match it.
                        If (Not xdata.Contains("<int_status_previous>")) Then
                            statusDebugOn = True
                        End If
                        Dim intStatusPrevious As Integer = 0
                        Try
                            If (statusDebugOn = False) Then
                                ' When the tag is present but its value is not an integer, the
                                ' parse error is only logged. intStatusPrevious stays 0, so the
                                ' record is treated as never approved before.
                                intStatusPrevious = Integer.Parse(syncdata...<int_status_previous>.Value)
                            End If
                        Catch ex As Exception
                            Dim errmsg2 = String.Format("Error on setting selfattest 2 {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                            Serilog.Log.Error(ex, errmsg2)
                        End Try

                        ' The int_status element must exist because .Value is read before the
                        ' IsNothing test. An empty element gives "", which is not Nothing, so the
                        ' conversion below then fails into the wrapping catch.
                        If Not IsNothing(syncdata.Root.Element("int_status").Value) Then
                            Try
                                ' The element text is converted implicitly to Integer. A
                                ' non-numeric value throws and is wrapped as "Error exporting time
                                ' report ..." by the catch below.
                                Dim intStatus As Integer = syncdata.Root...<int_status>.Value
                                ' Worked cases: status 1 with previous 0 gives a plus post only;
                                ' status 0 or 2 with previous 1 gives a minus post only; status 0
                                ' with previous 0 gives neither. The two flags can never both be
                                ' True, because one needs status 1 and the other excludes it.
                                ' Status 1 with previous 1 never reaches this branch.
                                Dim plusPost As Boolean = (intStatus = 1 AndAlso Not intStatusPrevious = 1) Or (statusDebugOn = True AndAlso intStatus = 1)
                                Dim minusPost As Boolean = intStatusPrevious = 1 AndAlso Not intStatus = 1
                                If (plusPost) Then
                                    allRequest &= $"plus post{vbCrLf}"
                                    Dim transactionPlusPost As TimeTransaction = navActionExport.TimereportMapping(syncdata, "plus")
                                    Dim ns = New XmlSerializerNamespaces
                                    ns.Add("", "")
                                    Dim serializerPlus As New XmlSerializer(GetType(TimeTransaction))
                                    Dim ctPlus As DateTime = DateTime.Now
                                    Dim reqPlus = ""
                                    Dim strPlus As New StringWriter()
                                    Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(strPlus)
                                        serializerPlus.Serialize(wtr, transactionPlusPost, ns)
                                        reqPlus = strPlus.ToString()
                                        allRequest &= reqPlus
                                    End Using
                                    If (sendRequests) Then
                                        Dim responsePlus = ""
                                        Try
                                            responsePlus = navActionExport.MakeRequest(url, reqPlus, "PostProjectJournalLineXml")
                                            allRequest &= $"{vbCrLf}Response:{vbCrLf}{responsePlus}{vbCrLf}"
                                        Catch ex As Exception
                                            Throw New Exception(
                                                String.Format(
                                                    "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                                    responsePlus,
                                                    ex.Message,
                                                    ex.InnerException?.Message,
                                                    ex.StackTrace))
                                        End Try

                                        Try
                                            ' Unlike the approved-to-approved branch, failures
                                            ' here propagate to the wrapping catch and then to the
                                            ' outer handler. The record therefore gets str_error
                                            ' instead of a completion time.
                                            ParseTransactionResult(XDocument.Parse(responsePlus), "ProjectJournalLineAnswer", 0)

                                        Catch ex As Exception
                                            Dim errmsg = String.Format("Error, {0}", ex.Message)
                                            Serilog.Log.Error(ex, errmsg)
                                            Throw
                                        End Try
                                    Else
                                        Using testplustw As TextWriter =
                                            New StreamWriter(Path.Combine(syncdataFolder, $"TimeReport-Plus-{rs2("int_writebackid").Trim()}-{ctPlus:yyyyMMddHHmmssFFFF}.xml"))
                                            serializerPlus.Serialize(testplustw, transactionPlusPost, ns)
                                        End Using
                                    End If
                                End If
                                If (minusPost) Then
                                    allRequest &= $"minus post{vbCrLf}"
                                    ' The lines are sent as TimereportMapping returns them for
                                    ' "minus"; no ChangePostSign pass is made on this path.
                                    Dim transactionMinusPost As TimeTransaction = navActionExport.TimereportMapping(syncdata, "minus")

                                    Dim ns2 = New XmlSerializerNamespaces
                                    ns2.Add("", "")
                                    Dim serializerMinus As New XmlSerializer(GetType(TimeTransaction))
                                    Dim ctMinus As DateTime = DateTime.Now
                                    Dim reqMinus = ""
                                    Dim strMinus As New StringWriter
                                    Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(strMinus)
                                        serializerMinus.Serialize(wtr, transactionMinusPost, ns2)
                                        reqMinus = strMinus.ToString()
                                        allRequest &= reqMinus
                                    End Using
                                    If (sendRequests) Then

                                        Dim responseMinus = ""
                                        Try
                                            responseMinus = navActionExport.MakeRequest(url, reqMinus, "PostProjectJournalLineXml")
                                            allRequest &= $"{vbCrLf}Response:{vbCrLf}{responseMinus}{vbCrLf}"
                                        Catch ex As Exception
                                            Throw New Exception(
                                                    String.Format(
                                                        "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                                        responseMinus,
                                                        ex.Message,
                                                        ex.InnerException?.Message,
                                                        ex.StackTrace))
                                        End Try

                                        Try
                                            ParseTransactionResult(XDocument.Parse(responseMinus), "ProjectJournalLineAnswer", 0)

                                        Catch ex As Exception
                                            Dim errmsg = String.Format("Error, {0}", ex.Message)
                                            Serilog.Log.Error(ex, errmsg)
                                            Throw
                                        End Try
                                    Else
                                        Using testminustw As TextWriter _
                                                = New StreamWriter(Path.Combine(syncdataFolder, $"TimeReport-Minus-{rs2("int_writebackid").Trim()}-{ctMinus:yyyyMMddHHmmssFFFF}.xml"))
                                            serializerMinus.Serialize(testminustw, transactionMinusPost, ns2)
                                        End Using
                                    End If
                                End If
                            Catch ex As Exception
                                ' Messages from this branch carry only the message and the inner
                                ' message, not the stack trace.
                                Throw New Exception(String.Format("Error exporting time report {0} - {1}", ex.Message, ex.InnerException?.Message), ex)
                            End Try
                        End If
                    End If

                Case 2 'Invoicing: Create sales invoices in Nav
                    Dim syncdataFolder As String = UPLOAD_FOLDER
                    ' The invoice fragment gets its own InvoiceSyncdata root and is passed to
                    ' InvoiceMapping as an XDocument rather than deserialized.
                    Dim invsyncdata As XDocument =
                        XDocument.Parse(
                            String.Format("<InvoiceSyncdata>{0}</InvoiceSyncdata>", xdata))
                    Try
                        Dim navActionExport = New Export(AddressOf Serilog.Log.Information) With {.Domain = upuser.Split("/"c)(0), .UserName = upuser.Split("/"c)(1), .Password = uppass}
                        ' int_writebackid is converted with CInt for the mapping, so it must be
                        ' numeric. The salesperson code from int_salesman then replaces whatever
                        ' the mapping set.
                        Dim lines = navActionExport.InvoiceMapping(invsyncdata, CInt(rs2("int_writebackid")))
                        lines.SalesInvoiceHeader.SalespersonCode = rs2("int_salesman")

                        Dim ct As DateTime = DateTime.Now
                        Try
                            Dim salesInvoiceTypeOf As Type = GetType(SalesInvoiceList)
                            Dim s As New XmlSerializer(salesInvoiceTypeOf)
                            Dim ns As New XmlSerializerNamespaces()
                            ns.Add("", "")
                            Dim req As String = ""
                            Dim str As New StringWriter()
                            Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(str)
                                s.Serialize(wtr, lines, ns)
                                req = str.ToString()
                                'log serialized data...
                                allRequest &= req
                            End Using

                            ' do the actual request.
                            If (sendRequests) Then
                                Dim response As String = ""
                                Try
                                    response = navActionExport.MakeRequest(url, req, "PostSalesInvoiceXml")
                                    allRequest &= $"{vbCrLf}Response:{vbCrLf}{response}{vbCrLf}"
                                Catch ex As Exception
                                    Throw New Exception(
                                        String.Format(
                                            "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                            response,
                                            ex.Message,
                                            ex.InnerException?.Message,
                                            ex.StackTrace))
                                End Try

                                Try
                                    Dim response2 = New PostSalesInvoiceResponse()

                                    ' The value parsed from PostSalesInvoiceResponse becomes the
                                    ' document number written to preinvoice after the Select.
                                    conditionalInvoiceNo = ParseTransactionResult(XDocument.Parse(response), "PostSalesInvoiceResponse", 0)

                                Catch ex As Exception
                                    Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}",
                                                ex.Message,
                                                ex.InnerException?.Message,
                                                ex.StackTrace)
                                    Serilog.Log.Error(ex, errmsg)
                                    Throw
                                End Try
                            Else
                                ' File mode leaves conditionalInvoiceNo at 0. The writeback then
                                ' sets preinvoice int_documentno to 0 and clears str_exporterror.
                                Using sw As TextWriter _
                                   = New StreamWriter(
                                   Path.Combine(syncdataFolder,
                                   $"Invoice-{rs2("int_writebackid").Trim()}-{ct:yyyyMMddHHmmssFFFF}.xml"))
                                    s.Serialize(sw, lines, ns)
                                End Using
                            End If
                        Catch ex As Exception
                            Throw New Exception(String.Format("Error createing files for invoice {0}", ex.Message), ex)
                        End Try

                    Catch ex As Exception
                        ' Two wrapping layers produce a message of the form "Error exporting
                        ' invoice Error createing files for invoice ...". In the error handler, a
                        ' failed type 2 export also writes this message to
                        ' preinvoice.str_exporterror.
                        Throw New Exception(String.Format("Error exporting invoice {0}", ex.Message), ex)
                    End Try

                Case 3 'Nav export supllierinvoice
                    Dim syncdataFolder As String = UPLOAD_FOLDER
                    ' Utils.CreateSyncData builds the typed supplier invoice from the wrapped
                    ' fragment. It runs outside the branch's Try, so a failure here reaches the
                    ' outer handler unwrapped.
                    Dim supplierInvoiceSyncData As ZalsaLio.Integration.Infrastructure.Syncdata.SupplierinvoiceSyncdata =
                        Utils.CreateSyncData(Of ZalsaLio.Integration.Infrastructure.Syncdata.SupplierinvoiceSyncdata)(XDocument.Parse(
                            String.Format("<SupplierinvoiceSyncdata>{0}</SupplierinvoiceSyncdata>",
                            xdata)))

                    Try
                        ' Status below 2 skips mapping and posting entirely. The writeback after
                        ' the Select still runs and sets int_documentno to 0 for this supplier
                        ' invoice.
                        If supplierInvoiceSyncData.int_status >= 2 Then
                            'Post invoice only if status is 2 or higher.

                            Dim navActionExport = New Export(AddressOf Serilog.Log.Information) With {.Domain = upuser.Split("/"c)(0), .UserName = upuser.Split("/"c)(1), .Password = uppass}
                            ' SupplierinvoiceMapping receives the raw writebackid column value
                            ' together with the two fixed arguments shown.
                            Dim navSupplierInvoice As PurchaseInvoice = navActionExport.SupplierinvoiceMapping(supplierInvoiceSyncData, writebackid, 3, 4)

                            Dim ct As DateTime = DateTime.Now
                            Try
                                Dim cp As Type = GetType(PurchaseInvoice)
                                Dim s As New XmlSerializer(cp)
                                Dim ns As New XmlSerializerNamespaces()
                                ns.Add("", "")
                                Dim req As String = ""
                                Dim str As New StringWriter()
                                Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(str)
                                    s.Serialize(wtr, navSupplierInvoice, ns)
                                    req = str.ToString()
                                    'log serialized data...
                                    allRequest &= req
                                End Using
                                ' do the actual request.
                                If (sendRequests) Then
                                    Dim response As String = ""
                                    Try
                                        response = navActionExport.MakeRequest(url, req, "PostPurchaseInvoiceXml")
                                        allRequest &= $"{vbCrLf}Response:{vbCrLf}{response}{vbCrLf}"
                                    Catch ex As Exception
                                        Throw New Exception(
                                        String.Format(
                                        "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                        response,
                                        ex.Message,
                                        ex.InnerException?.Message,
                                        ex.StackTrace))
                                    End Try

                                    Try
                                        Dim response2 = New PostPurchaseInvoiceResponse()
                                        ' The third argument comes from the record's str_updateid
                                        ' through toSQLint. The parsed number feeds the
                                        ' supplierinvoice writeback.
                                        conditionalInvoiceNo =
                                        ParseTransactionResult(XDocument.Parse(response),
                                                   "PostPurchaseInvoiceResponse",
                                                   CType(toSQLint(rs2("str_updateid")), Integer))

                                    Catch ex As Exception
                                        Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}",
                                                    ex.Message,
                                                    ex.InnerException?.Message,
                                                    ex.StackTrace)
                                        Serilog.Log.Error(ex, errmsg)
                                        Throw
                                    End Try

                                Else
                                    Using sw As TextWriter _
                               = New StreamWriter(
                               Path.Combine(syncdataFolder,
                               $"Supplierinvoice-{rs2("int_writebackid").Trim()}-{ct:yyyyMMddHHmmssFFFF}.xml"))
                                        s.Serialize(sw, navSupplierInvoice, ns)
                                    End Using
                                End If
                            Catch ex As Exception
                                Dim errmsg = String.Format("Error createing files for supplierinvoice {0}", ex.Message)
                                Serilog.Log.Error(ex, errmsg)
                                ' The wrapped message is logged here and wrapped once more below
                                ' as "Error exporting supplierinvoice ...", which is the text that
                                ' reaches str_error and supplierinvoice.str_exporterror.
                                Throw New Exception(errmsg, ex)
                            End Try
                        End If
                    Catch ex As Exception
                        Throw New Exception(String.Format("Error exporting supplierinvoice {0}", ex.Message), ex)
                    End Try

                Case 10 '"articleorder"   'nav export articleorder
                    Dim syncdataFolder As String = UPLOAD_FOLDER
                    Dim artSyncdata As XDocument =
                        XDocument.Parse(
                            String.Format("<ArticleorderSyncdata>{0}</ArticleorderSyncdata>", xdata))

                    Try
                        Dim navActionExport = New Export(AddressOf Serilog.Log.Information) With {.Domain = upuser.Split("/"c)(0), .UserName = upuser.Split("/"c)(1), .Password = uppass}
                        ' ArticleorderMapping reads the syncdata document parsed at the start of
                        ' the routine, whose root is <syncdata>.
                        Dim lines = navActionExport.ArticleorderMapping(syncdata)

                        Dim ct As DateTime = DateTime.Now
                        Try
                            ' The article order payload is serialized as a TimeTransaction and
                            ' posted as PostProjectJournalLineXml, the same operation the time
                            ' report branch uses.
                            Dim salesInvoiceTypeOf As Type = GetType(TimeTransaction)
                            Dim s As New XmlSerializer(salesInvoiceTypeOf)

                            Dim ns As New XmlSerializerNamespaces()
                            ns.Add("", "")
                            Dim req As String = ""
                            Dim str As New StringWriter()
                            Using wtr = New Infrastructure.Utilities.XmlTextWriterFull(str)
                                s.Serialize(wtr, lines, ns)
                                req = str.ToString()

                                'log serialized data...
                                allRequest &= req
                            End Using

                            ' do the actual request.
                            If (sendRequests) Then
                                Dim response As String = ""
                                Try
                                    response = navActionExport.MakeRequest(url, req, "PostProjectJournalLineXml")
                                    allRequest &= $"{vbCrLf}Response:{vbCrLf}{response}{vbCrLf}"
                                Catch ex As Exception
                                    Throw New Exception(
                                        String.Format(
                                            "Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}",
                                            response,
                                            ex.Message,
                                            ex.InnerException?.Message,
                                            ex.StackTrace))
                                End Try

                                Try
                                    Dim response2 = New PostSalesInvoiceResponse()

                                    ' The parsed ProjectJournalLineAnswer value is placed in
                                    ' conditionalInvoiceNo. The writeback below has no case for
                                    ' type 10, so the value is not stored.
                                    conditionalInvoiceNo = ParseTransactionResult(XDocument.Parse(response), "ProjectJournalLineAnswer", 0)

                                Catch ex As Exception
                                    Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}",
                                                ex.Message,
                                                ex.InnerException?.Message,
                                                ex.StackTrace)
                                    Serilog.Log.Error(ex, errmsg)
                                    Throw
                                End Try

                            Else
                                ' File mode reuses the Invoice- prefix of the sales invoice
                                ' branch, so such files are told apart from invoice files only by
                                ' the writeback id in the name.
                                Using sw As TextWriter _
                               = New StreamWriter(
                               Path.Combine(syncdataFolder,
                               $"Invoice-{rs2("int_writebackid").Trim()}-{ct:yyyyMMddHHmmssFFFF}.xml"))
                                    s.Serialize(sw, lines, ns)
                                End Using
                            End If
                        Catch ex As Exception
                            Throw New Exception(String.Format("Error createing files for articleorder {0}", ex.Message), ex)
                        End Try

                    Catch ex As Exception
                        Throw New Exception(String.Format("Error exporting articleorder {0}", ex.Message), ex)
                    End Try

            End Select

            ' Writeback runs only when the record points at a source row. It does not depend on
            ' sendRequests, so file mode also writes conditionalInvoiceNo, which is then 0.
            If Not IsDBNull(rs2("int_writebackid")) Then
                ' Custom return data to Rekyl depending on Dynamics object
                Dim writebackObjectType As Object = rs2("int_objecttype")
                ' int_objecttype is re-read as Object and compared through late binding. Only
                ' types 2 and 3 update a source table; other types go straight to the completion
                ' update.
                Select Case writebackObjectType
                    Case 2 ' Invoicing: Posted invoice should update the preinvoice with the new invoiceno
                        ' Setting str_exporterror to '' clears any message left on the same
                        ' preinvoice by an earlier failed attempt.
                        query = New SqlCommand("update preinvoice set int_documentno = @documentno, str_exporterror = '' where id = @id", conn3)
                        query.Parameters.AddWithValue("@documentno", conditionalInvoiceNo)
                        query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                        query.ExecuteNonQuery()
                    Case 3 'Supplierinvoice should update with conditional InvoiceNo
                        Dim componentId As String = ""

                        ' When the int_status read from the raw str_data is "3", the supplier
                        ' invoice is also set to status 3. Otherwise its status is left unchanged,
                        ' and only the document number and the error text are updated.
                        If (nodeContent(rs2("str_data"), "int_status", vbNullChar) = "3") Then
                            componentId = "update supplierinvoice set int_status = 3, int_documentno = @documentno, str_exporterror = '' where id = @id"
                        Else
                            componentId = "update supplierinvoice set int_documentno = @documentno, str_exporterror = '' where id = @id"
                        End If

                        query = New SqlCommand(componentId, conn3)
                        query.Parameters.AddWithValue("@documentno", conditionalInvoiceNo)
                        query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                        query.ExecuteNonQuery()

                End Select
            End If

            ' Marks the row matched by id as completed, using the server time from getdate(), and
            ' stores the full request and response log. This runs only when nothing above threw.
            query = New SqlCommand("update external_sync set time_completed = getdate(), str_debugdata = @debugdata where id = @id", conn3)
            query.Parameters.AddWithValue("@debugdata", allRequest)
            query.Parameters.AddWithValue("@id", id)
            query.ExecuteNonQuery()


        Catch ex As Exception
            ' On failure, time_completed is left untouched, and the outermost exception message
            ' goes to str_error together with the debug data collected so far. The exception is
            ' not rethrown, so the routine returns normally.
            Dim errupd As String = "update external_sync set str_error = @error, str_debugdata = @debugdata where id = @id"
            query = New SqlCommand(errupd, conn3)
            query.Parameters.AddWithValue("@error", ex.Message)
            query.Parameters.AddWithValue("@debugdata", allRequest)
            query.Parameters.AddWithValue("@id", id)
            query.ExecuteNonQuery()
            'Insert error into field exporterror...
            If (Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 2) Then
                Serilog.Log.Information("Setting exporterror on preinvoice with id " & rs2("int_writebackid"))
                Dim transinvoicestring = "update preinvoice set str_exporterror = @error where id = @id"
                query = New SqlCommand(transinvoicestring, conn3)
                query.Parameters.AddWithValue("@error", ex.Message)
                query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                query.ExecuteNonQuery()
            End If
            ' The CASE moves status 2 with no document number (NULL or 0) back to 1 and status 3
            ' to 6, leaving other statuses unchanged. Example: status 2 with int_documentno NULL
            ' becomes 1, status 2 with int_documentno 17 stays 2, and status 3 becomes 6.
            If (Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 3) Then
                Serilog.Log.Information("Setting exporterror and status on supplierinvoice with id " & rs2("int_writebackid"))
                Dim transinvoicestring = "update supplierinvoice set str_exporterror = @error" &
                                         ", int_status = (case when int_status = 2 and isnull(int_documentno, 0) = 0 then 1" &
                                         " when int_status = 3 then 6 else int_status end) where id = @id"
                query = New SqlCommand(transinvoicestring, conn3)
                query.Parameters.AddWithValue("@error", ex.Message)
                query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                query.ExecuteNonQuery()
            End If
        End Try


    End Sub

End Module
