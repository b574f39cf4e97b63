' Exports one queued sync row to an external web service, choosing the export by the row's object
' type: customer, project, time report, invoice, supplier invoice or article order. Each branch
' wraps the row's str_data fragment in a root element, maps it through Export, serializes the
' result to XML with empty namespace prefixes, posts it when posting is enabled, parses the reply,
' and writes a timestamped copy to UPLOAD_FOLDER. Everything runs on shared module state:
' MelroroCommon.rs2 must already sit on the row, conn3 must be open, and the sync config must be
' loaded before the call. Request and response text collects in resultlog, which is stored on the
' external_sync row on both success and failure, together with a write-back to preinvoice or
' supplierinvoice.
Imports System.IO
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports ZalsaLio.Data
Imports ZalsaLio.Integration.Dynamics.Nav
Imports ZalsaLio.Integration.Dynamics.Nav.Actions
Imports ZalsaLio.Data.Models
Imports System.Runtime.CompilerServices

Partial Module NavIntegration
    ''' <summary>
    ''' Exports the sync row that MelroroCommon.rs2 is positioned on, choosing the export by
    ''' int_objecttype. It builds the XML, posts it when enabled, keeps a file copy, and writes the
    ''' outcome to external_sync and, for invoices, to the source record. It expects rs2 to be on a
    ''' row and conn3 to be open. Exceptions inside the Try are recorded in the database, not
    ''' rethrown.
    ''' </summary>
    Private Sub processEntryNav()
        ' Stays 0 unless a posted invoice, supplier invoice or article order response is parsed.
        ' For types 2 and 3 it is written as int_documentno, so with posting off the source record
        ' receives 0.
        Dim sourceorderno As Integer
        ' Collects each request XML, each response and the plus/minus markers in order. It is
        ' stored as str_debugdata whether the export completes or fails, so a failure still keeps
        ' the text built up to that point.
        Dim resultlog As String = ""
        ' Loaded in its own short-lived context before the Try, so a database error here reaches
        ' the caller without being recorded on external_sync. SingleOrDefault yields Nothing when
        ' no row matches the id and throws when several do. The time report branch passes it to
        ' HandleSynkException.
        Dim syncConfig As Object
        Using entities As MelroroContext = New MelroroContext(MelroroCommon.dsn)
            ' The config id is copied into a local first, so the query lambda compares against a
            ' plain captured value.
            Dim currentId = MelroroCommon.__global__externalSyncConfig.Id
            syncConfig = entities.external_sync_config.SingleOrDefault(Function(o) o.id = currentId)
        End Using
        Try
            ' Entry logging only happens when sync_debug is on.
            If MelroroCommon.sync_debug Then
                Serilog.Log.Information("Entering processEntryNav")
            End If

            Dim objecttype As Integer
            Dim syncdata As String
            ' str_data holds a sequence of elements without a root element, so every parse below
            ' first wraps it in a root element of its own.
            syncdata = MelroroCommon.rs2("str_data")
            ' The writeback id of the source record, passed to the supplier invoice mapping.
            Dim logid = MelroroCommon.rs2("int_writebackid")
            Dim syncDbXml As XDocument

            ' Parsed for every object type, so malformed str_data fails here before any branch
            ' runs and is recorded by the outer Catch. For example,
            ' "<int_status>1</int_status><str_project>P1</str_project>" becomes a document whose
            ' root is <syncdata> with those two children. The time report and article order
            ' branches read from this document.
            syncDbXml = XDocument.Parse(String.Format("<syncdata>{0}</syncdata>", syncdata))
            Dim navUrl As String
            ' The config's generic parameters carry the service URL, the credentials as one
            ' "domain/user" string plus a password, a posting switch and a company name.
            navUrl = MelroroCommon.__global__externalSyncConfig.Parameter1
            Dim navUsername = MelroroCommon.__global__externalSyncConfig.Parameter2
            Dim navPassword = MelroroCommon.__global__externalSyncConfig.Parameter3
            ' Posting happens only when Parameter4 is exactly "1". With any other value each
            ' branch still builds the XML and writes its file, but makes no request.
            Dim shouldPostToExternalSystem As Boolean = MelroroCommon.__global__externalSyncConfig.Parameter4 = "1"

            Dim companyName = MelroroCommon.__global__externalSyncConfig.Parameter5 'probably not used

            ' The config's company id. The project branch uses it to look up that company's trash
            ' customer number.
            Dim navCompanyId As Integer = MelroroCommon.__global__externalSyncConfig.Company

            Dim nexport As Export
            ' GetInt32 needs a non-null integer column. A type with no matching Case exports
            ' nothing, yet the code still reaches the completion update below and the row is
            ' marked completed.
            objecttype = MelroroCommon.rs2.GetInt32(MelroroCommon.rs2.GetOrdinal("int_objecttype"))
            Select Case objecttype
                Case 0 'Customer
                    Dim outPath As String = MelroroCommon.UPLOAD_FOLDER
                    ' The display name is used only as part of the label passed to StoreUpdateId
                    ' after a successful customer export.
                    Dim syncDisplayName As String = GetSyncDisplayName("externalSyncObjecttypeCustomer")
                    ' The serializer's root element must match the wrapper name used on the next
                    ' parse, or Deserialize throws.
                    Dim serializer As XmlSerializer = New XmlSerializer(GetType(ZalsaLio.Integration.Infrastructure.Syncdata.CustomerSyncdata))
                    Dim reader As XmlReader
                    Dim customerSyncData As ZalsaLio.Integration.Infrastructure.Syncdata.CustomerSyncdata
                    Try
                        ' Builds "<CustomerSyncdata>" + str_data + "</CustomerSyncdata>" and reads
                        ' it back through an XmlReader for the serializer.
                        reader = XDocument.Parse(String.Format("<{0}>{1}</{2}>", "CustomerSyncdata", syncdata, "CustomerSyncdata")).CreateReader
                        customerSyncData = serializer.Deserialize(reader)
                    Catch ex As Exception
                        ' Logged here and rethrown unchanged, so the outer Catch records the parse
                        ' message on external_sync.
                        Serilog.Log.Error(ex, String.Format("Error on parsing customer sync data to xml: {0}", ex.Message))
                        Throw
                    End Try

                    ' Stays Nothing when posting is off, and is then passed to StoreUpdateId as
                    ' Nothing.
                    Dim customerNo As String = Nothing
                    Try
                        ' Rejects corporate numbers shorter than 10 characters. For example,
                        ' "55667" throws "Invalid organisation number 55667". A Nothing value
                        ' throws on .Length, and the Catch below wraps both cases the same way.
                        If customerSyncData.str_corporateno.Length < 10 Then
                            Throw New Exception(String.Format("Invalid organisation number {0}", customerSyncData.str_corporateno))
                        End If

                        ' This branch passes the logger object to Export, while the other branches
                        ' pass Log.Information as a delegate.
                        nexport = New Export(Serilog.Log.Logger)
                        ' Parameter2 is split on "/". "CORP/svc" gives Domain "CORP" and UserName
                        ' "svc". A value without "/" makes index 1 throw IndexOutOfRangeException.
                        nexport.Domain = navUsername.Split("/")(0)
                        nexport.UserName = navUsername.Split("/")(1)
                        nexport.Password = navPassword
                        Dim customer As Integration.Dynamics.Nav.Models.xml.CustomerList
                        customer = nexport.CustomerMapping(customerSyncData)

                        ' Mapping the empty prefix to the empty namespace keeps XmlSerializer from
                        ' adding its default xsi and xsd namespace declarations to the root
                        ' element.
                        Dim ns = New XmlSerializerNamespaces()
                        ns.Add("", "")
                        Dim serializerCustomer As XmlSerializer = New XmlSerializer(GetType(Integration.Dynamics.Nav.Models.xml.CustomerList))
                        Dim xmlResult As String
                        Using stringWriter = New StringWriter()
                            Using writer = New Integration.Infrastructure.Utilities.XmlTextWriterFull(stringWriter)

                                ' Only this branch calls WriteStartDocument explicitly, which
                                ' starts the request with an XML declaration marked
                                ' standalone="no".
                                writer.WriteStartDocument(False)
                                serializerCustomer.Serialize(writer, customer, ns)
                                ' The XML text is read from the StringWriter right after
                                ' Serialize, inside the writer's Using block.
                                xmlResult = stringWriter.ToString()
                                resultlog &= xmlResult
                            End Using
                        End Using

                        If shouldPostToExternalSystem Then
                            Dim responsedata = String.Empty
                            Try
                                ' Sends the XML with the action name "PostCustomerXml". The
                                ' response text is appended to resultlog only when the call
                                ' returns.
                                responsedata = nexport.MakeRequest(navUrl, xmlResult, "PostCustomerXml")
                                resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                            Catch e As Exception
                                ' If MakeRequest itself throws, responsedata was never assigned,
                                ' so the "response:" part of this message is empty.
                                Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, e.Message, e.InnerException?.Message, e.StackTrace))
                            End Try

                            Try
                                ' The parsed result of the "PostCustomerResponse" reply becomes
                                ' customerNo, which is later handed to StoreUpdateId.
                                customerNo = ParseCustomerTransactionResult(XDocument.Parse(responsedata), "PostCustomerResponse")
                            Catch exc3 As Exception
                                Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}", exc3.Message, exc3.InnerException?.Message, exc3.StackTrace)
                                Serilog.Log.Error(exc3, errmsg)
                                Throw
                            End Try

                        End If

                        ' The file timestamp comes from GetDateTimeNow here, while the other
                        ' branches use DateTime.Now.
                        Dim dt2 As DateTime = GetDateTimeNow()
                        Dim filename = customerSyncData.str_no
                        Dim company As String = customerSyncData.int_company
                        ' Produces a name like "Customer-K100 (company-2)-" followed by the
                        ' timestamp and ".xml". The FFFF specifier drops trailing zero fraction
                        ' digits. The file is written only after the post and reply parse succeed,
                        ' so a failed post leaves no customer file.
                        Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1} (company-{2})-{3:yyyyMMddHHmmssFFFF}.xml", "Customer", filename, company, dt2)))
                            serializerCustomer.Serialize(sw, customer, ns)
                        End Using

                    Catch exc As Exception
                        Serilog.Log.Error(exc, $"Error exporting customer: {exc.Message}")
                        ' The original exception is kept as InnerException, and the outer Catch
                        ' stores only this wrapper's message.
                        Throw New Exception($"Error exporting customer: {exc.Message}", exc)
                    End Try

                    ' Runs only when the Try above completed without an exception.
                    StoreUpdateId($"Export {syncDisplayName}", customerNo)
                Case 1  'Project
                    Dim outPath As String = MelroroCommon.UPLOAD_FOLDER
                    Dim workorderSyncData As Integration.Infrastructure.Syncdata.ProjectSyncData
                    Try
                        ' The wrapper element must be ProjectSyncData to match the type given to
                        ' the serializer below.
                        Dim xDoc As XDocument = XDocument.Parse(String.Format("<ProjectSyncData>{0}</ProjectSyncData>", syncdata))
                        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Integration.Infrastructure.Syncdata.ProjectSyncData))
                        Dim reader = xDoc.CreateReader()
                        workorderSyncData = serializer.Deserialize(reader)
                    Catch ex As Exception
                        ' Logged with inner message and stack trace, then rethrown unchanged to
                        ' the outer Catch.
                        Serilog.Log.Error(ex, $"Error on parsing propject sync data to xml {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}")
                        Throw
                    End Try
                    Try
                        Dim trashCustomer As String = ""
                        Using ents = New MelroroContext(MelroroCommon.dsn)
                            ' If no company row has the config's company id, FirstOrDefault
                            ' returns Nothing and reading str_trashcustomerno throws. The Catch at
                            ' the end of this branch then wraps that error.
                            trashCustomer = ents.company.FirstOrDefault(Function(c) c.id = navCompanyId).str_trashcustomerno
                        End Using

                        nexport = New Export(AddressOf Serilog.Log.Information)
                        nexport.Domain = navUsername.Split("/")(0)
                        nexport.UserName = navUsername.Split("/")(1)
                        nexport.Password = navPassword
                        'Opposed to other exports, project mapping is very much dependent on which company the current order is created for.
                        Dim project As Integration.Dynamics.Nav.Models.xml.ProjectList = New Integration.Dynamics.Nav.Models.xml.ProjectList
                        ' The mapping receives the trash customer number along with the project
                        ' sync data, and its result becomes the single Project of the list.
                        project.Project = nexport.WorkorderMapping(workorderSyncData, trashCustomer)
                        ' The bill-to name is passed through toHTML after mapping and before
                        ' serialization.
                        project.Project.BillToName = MelroroCommon.toHTML(project.Project.BillToName)
                        Try
                            ' Overrides mapped fields by status. Statuses 1, 2 and 6 clear
                            ' FinalInvoice. Statuses 4 and 5 set Status to 2 and FinalInvoice to
                            ' True; status 5 forces TerminatedWithoutFinalInvoice to 1, while
                            ' status 4 takes it from the sync data. Any other status keeps the
                            ' mapping's values. For example, int_status 5 gives Status 2,
                            ' FinalInvoice True and TerminatedWithoutFinalInvoice 1.
                            Select Case workorderSyncData.int_status
                                Case 1, 2, 6
                                    project.Project.FinalInvoice = False
                                Case 4, 5
                                    Dim finalInvoice As Boolean = True
                                    If workorderSyncData.int_status = 4 Then
                                        ' toSQLint converts the sync data's terminated flag to the
                                        ' integer that the field takes.
                                        project.Project.TerminatedWithoutFinalInvoice = MelroroCommon.toSQLint(workorderSyncData.int_terminatedwithoutfinalinvoice)
                                    Else
                                        project.Project.TerminatedWithoutFinalInvoice = 1
                                    End If
                                    project.Project.Status = 2
                                    project.Project.FinalInvoice = finalInvoice
                            End Select
                        Catch exc As Exception
                            ' Wrapping here marks the failure as coming from the status overrides
                            ' rather than from the mapping or the post.
                            Throw New Exception("Error on custom mappings for project", exc)
                        End Try

                        ' Taken once before serialization, so the file name reflects when this
                        ' export started.
                        Dim dt As DateTime = DateTime.Now
                        Try
                            Dim t As Type = GetType(Integration.Dynamics.Nav.Models.xml.ProjectList)
                            Dim serializer As XmlSerializer = New XmlSerializer(t)
                            Dim ns = New XmlSerializerNamespaces()
                            ns.Add("", "")
                            Dim resultRequest = ""
                            ' If serializing throws, the error is logged and rethrown, so the
                            ' file and request steps below do not run.
                            Try
                                Dim writer = New StringWriter()
                                Using xmlWriter = New Integration.Infrastructure.Utilities.XmlTextWriterFull(writer)
                                    serializer.Serialize(xmlWriter, project, ns)
                                    ' The request text is captured once, and the same string is
                                    ' both posted and logged.
                                    resultRequest = writer.ToString()
                                    resultlog &= resultRequest
                                End Using
                            Catch ex6 As Exception
                                Serilog.Log.Error(ex6, "Error on serializing xmldata to string")
                                Throw
                            End Try
                            ' The file is created as soon as this writer opens. The project XML is
                            ' written to it only at the end of the block, after a successful post
                            ' or directly when posting is off.
                            Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2:yyyyMMddHHmmssFFFF}.xml", "Project", rs2("int_writebackid").Trim(), dt)))
                                If shouldPostToExternalSystem Then
                                    Dim responsedata As String = ""
                                    Try
                                        ' Posts with the action "PostProjectXml". Unlike the
                                        ' customer branch, the response is appended without a
                                        ' trailing line break.
                                        responsedata = nexport.MakeRequest(navUrl, resultRequest, "PostProjectXml")
                                        resultlog += String.Format("{0}Response:{1}{2}", vbCrLf, vbCrLf, responsedata)
                                    Catch e As Exception
                                        Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, e.Message, e.InnerException?.Message, e.StackTrace))
                                    End Try

                                    Try
                                        ' The reply must parse as "PostProjectResponse". Its
                                        ' return value is not kept, since a project produces no
                                        ' document number for write-back.
                                        ParseTransactionResult(XDocument.Parse(responsedata), "PostProjectResponse", 0)
                                    Catch exc3 As Exception
                                        Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}", exc3.Message, exc3.InnerException?.Message, exc3.StackTrace)
                                        Serilog.Log.Error(exc3, errmsg)
                                        Throw
                                    End Try

                                End If
                                ' The file copy is serialized from the object again rather than
                                ' copied from resultRequest, so it goes through the TextWriter
                                ' without XmlTextWriterFull.
                                serializer.Serialize(sw, project, ns)
                            End Using
                        Catch exp As Exception
                            Serilog.Log.Error(exp, $"Error createing files for project {exp.Message}")
                            ' Wrapped once here and again by the outer Catch. The stored message
                            ' therefore nests "Error exporting project" around this message and
                            ' the original one.
                            Throw New Exception($"Error creating files for project {exp.Message}", exp)
                        End Try
                    Catch exp As Exception
                        Serilog.Log.Error(exp, $"Error exporting project {exp.Message} - {exp.InnerException?.Message} - {exp.StackTrace}")
                        ' The outer message embeds the inner message and stack trace, and the full
                        ' text is what reaches str_error.
                        Throw New Exception($"Error exporting project {exp.Message} - {exp.InnerException?.Message} - {exp.StackTrace}", exp)
                    End Try
                Case 8 'Timereport
                    Dim outPath As String = MelroroCommon.UPLOAD_FOLDER
                    ' Time reports are mapped from syncDbXml, the <syncdata>-rooted document, not
                    ' from a typed deserialization.
                    nexport = New Export(AddressOf Serilog.Log.Information)
                    nexport.Domain = navUsername.Split("/")(0)
                    nexport.UserName = navUsername.Split("/")(1)
                    nexport.Password = navPassword

                    ' Both statuses must read exactly "1" after trimming. If either element is
                    ' missing, ?.Value gives Nothing, which never equals "1", so control falls to
                    ' the Else branch.
                    If syncDbXml.Root.Element("int_status")?.Value.Trim() = $"{1}" AndAlso syncDbXml.Root.Element("int_status_previous")?.Value.Trim() = $"{1}" Then
                        ' A project now present with no previous project produces only a plus post
                        ' to the new project.
                        If syncDbXml.Root.Element("str_project") IsNot Nothing AndAlso syncDbXml.Root.Element("str_project_previous") Is Nothing Then
                            'Time report on order moved to new project
                            Serilog.Log.Information($"Time report on order moved to project {syncDbXml.Root.Element("str_project")?.Value}")
                            ' Failures in this post go to HandleSynkException and are not
                            ' rethrown, so the row can still be marked completed below.
                            Try
                                resultlog += $"plus post{vbCrLf}"
                                ' The second argument selects the direction of the journal line
                                ' that the mapping builds: "plus" here and "minus" for reversals.
                                Dim timetransaction = nexport.TimereportMapping(syncDbXml, "plus")

                                Dim ns = New XmlSerializerNamespaces()
                                ns.Add("", "")
                                Dim serializer As XmlSerializer = New XmlSerializer(GetType(Integration.Dynamics.Nav.Models.xml.TimeTransaction))
                                Dim dtime As DateTime = DateTime.Now
                                Dim xmlResult As String = ""
                                Dim stringWriter = New StringWriter()
                                Using writer = New Integration.Infrastructure.Utilities.XmlTextWriterFull(stringWriter)
                                    serializer.Serialize(writer, timetransaction, ns)
                                    xmlResult = stringWriter.ToString()
                                    resultlog += xmlResult
                                End Using

                                ' Names the file "TimeReport-Plus-<writebackid>-<timestamp>.xml".
                                ' The file is created before the post, and the transaction is
                                ' written into it only if the post and reply parse succeed or
                                ' posting is off.
                                Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2}-{3:yyyyMMddHHmmssFFFF}.xml", "TimeReport", "Plus", rs2("int_writebackid").Trim(), dtime)))
                                    If shouldPostToExternalSystem Then
                                        Dim responsedata = ""
                                        Try
                                            responsedata = nexport.MakeRequest(navUrl, xmlResult, "PostProjectJournalLineXml")
                                            resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                                        Catch exc2 As Exception
                                            Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, exc2.Message, exc2.InnerException?.Message, exc2.StackTrace))
                                        End Try

                                        Try
                                            ' The reply must parse as "ProjectJournalLineAnswer".
                                            ' Its result is not stored.
                                            ParseTransactionResult(XDocument.Parse(responsedata), "ProjectJournalLineAnswer", 0)
                                        Catch exc3 As Exception
                                            Dim errmsg = String.Format("Error, {0}", exc3.Message)
                                            Serilog.Log.Error(exc3, errmsg)
                                            Throw
                                        End Try
                                    End If

                                    serializer.Serialize(sw, timetransaction, ns)
                                End Using
                            Catch exp As Exception
                                ' The message and the exception details are passed to
                                ' HandleSynkException along with the config loaded at the start.
                                Call HandleSynkException(syncConfig, $"Error creating plus post: ${exp.Message} ${exp.InnerException?.Message} ${exp.StackTrace}")
                            End Try
                        End If

                        ' Both the current and the previous project present means a move between
                        ' projects: a minus post is made first, then a plus post. This test and
                        ' the one above cannot both hold, and when str_project is missing neither
                        ' runs, so nothing is exported.
                        If syncDbXml.Root.Element("str_project") IsNot Nothing AndAlso syncDbXml.Root.Element("str_project_previous") IsNot Nothing Then
                            Serilog.Log.Information($"Time report moved from project: {syncDbXml.Root.Element("str_project_previous")?.Value} to project: {syncDbXml.Root.Element("str_project")?.Value}")
                            Try
                                Dim dtime As DateTime = DateTime.Now
                                Dim xmlResult = ""
                                Dim ns = New XmlSerializerNamespaces()
                                ns.Add("", "")
                                Dim serializer As XmlSerializer = New XmlSerializer(GetType(Integration.Dynamics.Nav.Models.xml.TimeTransaction))
                                Dim stringWriter = New StringWriter()
                                ' The minus marker is logged before mapping, so it appears in
                                ' resultlog even if the mapping throws.
                                resultlog += $"minus post{vbCrLf}"
                                Try
                                    Dim timetransaction = nexport.TimereportMapping(syncDbXml, "minus")
                                    Array.ForEach(timetransaction.JobJournalLine, Sub(t) t.Amount = t.Amount)
                                    Using writer = New Integration.Infrastructure.Utilities.XmlTextWriterFull(stringWriter)
                                        serializer.Serialize(writer, timetransaction, ns)
                                        xmlResult = stringWriter.ToString()
                                        resultlog += xmlResult
                                    End Using

                                    ' Names the file
                                    ' "TimeReport-Minus-<writebackid>-<timestamp>.xml".
                                    Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2}-{3:yyyyMMddHHmmssFFFF}.xml", "TimeReport", "Minus", rs2("int_writebackid").Trim(), dtime)))
                                        If shouldPostToExternalSystem Then
                                            Dim responsedata = ""
                                            Try
                                                responsedata = nexport.MakeRequest(navUrl, xmlResult, "PostProjectJournalLineXml")
                                                resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                                            Catch exc2 As Exception
                                                Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, exc2.Message, exc2.InnerException?.Message, exc2.StackTrace))
                                            End Try

                                            Try
                                                ParseTransactionResult(XDocument.Parse(responsedata), "ProjectJournalLineAnswer", 0)
                                            Catch exc3 As Exception
                                                Dim errmsg = String.Format("Error, {0}", exc3.Message)
                                                Serilog.Log.Error(exc3, errmsg)
                                                Throw
                                            End Try
                                        End If

                                        serializer.Serialize(sw, timetransaction, ns)
                                    End Using
                                Catch exp As Exception
                                    ' A failed minus post is only handed to HandleSynkException,
                                    ' and the plus post below is still attempted.
                                    Call HandleSynkException(syncConfig, $"Error creating minus post: ${exp.Message} ${exp.InnerException?.Message} ${exp.StackTrace}")
                                End Try

                                'Create the other post!
                                resultlog += $"plus post{vbCrLf}"
                                Try
                                    Dim timetransaction = nexport.TimereportMapping(syncDbXml, "plus")
                                    ' A new timestamp and a new StringWriter are needed here.
                                    ' Reusing the old writer would make xmlResult hold the minus
                                    ' document followed by the plus document.
                                    dtime = DateTime.Now
                                    stringWriter = New StringWriter()
                                    Using writer = New Integration.Infrastructure.Utilities.XmlTextWriterFull(stringWriter)
                                        serializer.Serialize(writer, timetransaction, ns)
                                        xmlResult = stringWriter.ToString()
                                        resultlog += xmlResult
                                    End Using

                                    Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2}-{3:yyyyMMddHHmmssFFFF}.xml", "TimeReport", "Plus", rs2("int_writebackid").Trim(), dtime)))
                                        If shouldPostToExternalSystem Then
                                            Dim responsedata = ""
                                            Try
                                                responsedata = nexport.MakeRequest(navUrl, xmlResult, "PostProjectJournalLineXml")
                                                resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                                            Catch exc2 As Exception
                                                Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, exc2.Message, exc2.InnerException?.Message, exc2.StackTrace))
                                            End Try

                                            Try
                                                ParseTransactionResult(XDocument.Parse(responsedata), "ProjectJournalLineAnswer", 0)
                                            Catch exc3 As Exception
                                                Dim errmsg = String.Format("Error, {0}", exc3.Message)
                                                Serilog.Log.Error(exc3, errmsg)
                                                Throw
                                            End Try
                                        End If

                                        serializer.Serialize(sw, timetransaction, ns)
                                    End Using
                                Catch exp As Exception
                                    ' Like the minus post, a failed plus post goes to
                                    ' HandleSynkException and does not stop the row from
                                    ' completing.
                                    Call HandleSynkException(syncConfig, $"Error creating plus post: ${exp.Message} ${exp.InnerException?.Message} ${exp.StackTrace}")
                                End Try
                            Catch exp As Exception
                                ' Catches only failures outside the two inner handlers, such as
                                ' creating the serializer, and rethrows them so the row is
                                ' recorded as failed.
                                Throw New Exception($"Error exporting time report {exp.Message} - {exp.InnerException?.Message}", exp)
                            End Try
                        End If
                    Else
                        Dim selfAttest1 = False
                        ' Checks the raw str_data text for the exact tag "<int_status_previous>".
                        ' An element written with attributes or in self-closing form would not
                        ' match.
                        If syncdata.Contains("<int_status_previous>") = False Then
                            selfAttest1 = True
                        End If
                        ' Holds the previous status. It stays 0 when the element is absent or its
                        ' value does not parse as an integer.
                        Dim selfAttest2 = 0

                        Try
                            If Not selfAttest1 Then
                                ' The VB .Value extension on the descendants sequence returns the
                                ' first match's value. Int32.Parse failures are logged and
                                ' ignored, so an unparsable previous status counts as 0.
                                selfAttest2 = Int32.Parse(syncDbXml.Descendants(XName.Get("int_status_previous", "")).Value)
                            End If
                        Catch ex As Exception
                            Dim errmsg = String.Format("Error on setting selfattest 2 {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                            Serilog.Log.Error(ex, errmsg)
                        End Try

                        ' If int_status is missing, Element returns Nothing and reading .Value
                        ' throws. The outer Catch then records the row as failed.
                        If Not IsNothing(syncDbXml.Root.Element("int_status").Value) Then
                            Try
                                ' The current status converted with CType. A non-numeric value
                                ' throws inside this Try and is wrapped below.
                                Dim selfAttest3 = CType(syncDbXml.Root.Descendants("int_status").Value, Integer)
                                ' Plus is chosen when the status becomes 1 from anything else;
                                ' minus is chosen when it leaves 1. For example, previous 0 and
                                ' current 1 gives plus, previous 1 and current 3 gives minus, and
                                ' no previous with current 2 gives neither, so nothing is sent.
                                Dim flaggToPlus = ((selfAttest3 = 1 AndAlso selfAttest2 <> 1) Or (selfAttest1 AndAlso selfAttest3 = 1))
                                Dim flaggToMinus = (selfAttest2 = 1 AndAlso selfAttest3 <> 1)

                                If flaggToPlus Then
                                    resultlog += $"plus post{vbCrLf}"
                                    ' Unlike the project-move path, an error here is not handed to
                                    ' HandleSynkException. It propagates to the Catch below and
                                    ' fails the row.
                                    Dim timetransaction = nexport.TimereportMapping(syncDbXml, "plus")

                                    Dim ns = New XmlSerializerNamespaces()
                                    ns.Add("", "")
                                    Dim serializer As XmlSerializer = New XmlSerializer(GetType(Integration.Dynamics.Nav.Models.xml.TimeTransaction))
                                    Dim dtime As DateTime = DateTime.Now
                                    Dim xmlResult = ""
                                    Dim stringWriter = New StringWriter()
                                    Using writer = New Integration.Infrastructure.Utilities.XmlTextWriterFull(stringWriter)
                                        serializer.Serialize(writer, timetransaction, ns)
                                        xmlResult = stringWriter.ToString()
                                        resultlog += xmlResult
                                    End Using

                                    ' In this path the file copy is written only when posting is
                                    ' off. A posted transaction leaves only the resultlog text.
                                    If shouldPostToExternalSystem Then
                                        Dim responsedata = ""
                                        Try
                                            responsedata = nexport.MakeRequest(navUrl, xmlResult, "PostProjectJournalLineXml")
                                            resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                                        Catch exc2 As Exception
                                            Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, exc2.Message, exc2.InnerException?.Message, exc2.StackTrace))
                                        End Try

                                        Try
                                            ParseTransactionResult(XDocument.Parse(responsedata), "ProjectJournalLineAnswer", 0)
                                        Catch exc3 As Exception
                                            Dim errmsg = String.Format("Error, {0}", exc3.Message)
                                            Serilog.Log.Error(exc3, errmsg)
                                            Throw
                                        End Try
                                    Else
                                        ' Names the file
                                        ' "TimeReport-Plus-<writebackid>-<timestamp>.xml", written
                                        ' only in the no-post case.
                                        Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2}-{3:yyyyMMddHHmmssFFFF}.xml", "TimeReport", "Plus", rs2("int_writebackid").Trim(), dtime)))
                                            serializer.Serialize(sw, timetransaction, ns)
                                        End Using
                                    End If
                                End If

                                If flaggToMinus Then
                                    resultlog += $"minus post{vbCrLf}"
                                    ' Same flow as the plus post with the "minus" direction. The
                                    ' two flags cannot both be true, since plus needs current 1
                                    ' and minus needs current other than 1.
                                    Dim timetransaction = nexport.TimereportMapping(syncDbXml, "minus")

                                    Dim ns = New XmlSerializerNamespaces()
                                    ns.Add("", "")
                                    Dim serializer As XmlSerializer = New XmlSerializer(GetType(Integration.Dynamics.Nav.Models.xml.TimeTransaction))
                                    Dim dtime As DateTime = DateTime.Now
                                    Dim xmlResult = ""
                                    Dim stringWriter = New StringWriter()
                                    Using writer = New Integration.Infrastructure.Utilities.XmlTextWriterFull(stringWriter)
                                        serializer.Serialize(writer, timetransaction, ns)
                                        xmlResult = stringWriter.ToString()
                                        resultlog += xmlResult
                                    End Using

                                    If shouldPostToExternalSystem Then
                                        Dim responsedata = ""
                                        Try
                                            responsedata = nexport.MakeRequest(navUrl, xmlResult, "PostProjectJournalLineXml")
                                            resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                                        Catch exc2 As Exception
                                            Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, exc2.Message, exc2.InnerException?.Message, exc2.StackTrace))
                                        End Try

                                        Try
                                            ParseTransactionResult(XDocument.Parse(responsedata), "ProjectJournalLineAnswer", 0)
                                        Catch exc3 As Exception
                                            Dim errmsg = String.Format("Error, {0}", exc3.Message)
                                            Serilog.Log.Error(exc3, errmsg)
                                            Throw
                                        End Try
                                    Else

                                        ' Names the file
                                        ' "TimeReport-Minus-<writebackid>-<timestamp>.xml",
                                        ' written only in the no-post case.
                                        Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2}-{3:yyyyMMddHHmmssFFFF}.xml", "TimeReport", "Minus", rs2("int_writebackid").Trim(), dtime)))
                                            serializer.Serialize(sw, timetransaction, ns)
                                        End Using
                                    End If
                                End If
                            Catch exp As Exception
                                ' Rethrowing here, unlike the HandleSynkException calls in the
                                ' project-move path, makes the whole row fail and sets str_error.
                                Throw New Exception($"Error exporting time report {exp.Message} - {exp.InnerException?.Message}", exp)
                            End Try
                        End If
                    End If
                Case 2 'Invoice
                    Dim outPath As String = MelroroCommon.UPLOAD_FOLDER
                    ' The wrapped document is handed to InvoiceMapping as-is, together with the
                    ' row's writeback id.
                    Dim inEl = XDocument.Parse(String.Format("<InvoiceSyncdata>{0}</InvoiceSyncdata>", syncdata))
                    Try
                        nexport = New Export(AddressOf Serilog.Log.Information)
                        nexport.Domain = navUsername.Split("/")(0)
                        nexport.UserName = navUsername.Split("/")(1)
                        nexport.Password = navPassword
                        Dim xml2 = nexport.InvoiceMapping(inEl, rs2("int_writebackid"))
                        ' The salesperson code is taken from the row's int_salesman column after
                        ' mapping, replacing whatever the mapping set.
                        xml2.SalesInvoiceHeader.SalespersonCode = rs2("int_salesman")
                        Dim dt As DateTime = DateTime.Now
                        Try
                            Dim t As Type = GetType(Integration.Dynamics.Nav.Models.xml.SalesInvoiceList)
                            Dim serializer As XmlSerializer = New XmlSerializer(t)
                            Dim ns = New XmlSerializerNamespaces()
                            ns.Add("", "")
                            Dim resultRequest = ""
                            Dim writer = New StringWriter()
                            Using xmlWriter = New Integration.Infrastructure.Utilities.XmlTextWriterFull(writer)
                                serializer.Serialize(xmlWriter, xml2, ns)
                                resultRequest = writer.ToString()
                                resultlog &= resultRequest
                            End Using
                            ' Names the file "Invoice-<writebackid>-<timestamp>.xml". As in the
                            ' project branch, it is created before the post and filled only after
                            ' success or when posting is off.
                            Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2:yyyyMMddHHmmssFFFF}.xml", "Invoice", rs2("int_writebackid").Trim(), dt)))
                                If shouldPostToExternalSystem Then
                                    Dim responsedata = ""
                                    Try
                                        responsedata = nexport.MakeRequest(navUrl, resultRequest, "PostSalesInvoiceXml")
                                        resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                                    Catch exc2 As Exception
                                        Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, exc2.Message, exc2.InnerException?.Message, exc2.StackTrace))
                                    End Try

                                    Try
                                        Dim salesInvoiceRequestResponse = New Integration.Dynamics.Nav.Models.xml.PostSalesInvoiceResponse()
                                        ' The parsed reply number becomes sourceorderno, which the
                                        ' write-back step stores as preinvoice.int_documentno.
                                        sourceorderno = ParseTransactionResult(XDocument.Parse(responsedata), "PostSalesInvoiceResponse", 0)

                                    Catch exc3 As Exception
                                        Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}", exc3.Message, exc3.InnerException?.Message, exc3.StackTrace)
                                        Serilog.Log.Error(exc3, errmsg)
                                        Throw
                                    End Try

                                End If
                                ' The file copy is serialized directly from the mapped object.
                                serializer.Serialize(sw, xml2, ns)
                            End Using
                        Catch exp As Exception
                            Throw New Exception($"Error createing files for invoice {exp.Message}", exp)
                        End Try

                    Catch exp As Exception
                        ' Nested wrappers give a stored message such as "Error exporting invoice "
                        ' followed by the inner messages.
                        Throw New Exception($"Error exporting invoice {exp.Message}", exp)
                    End Try
                Case 3 'Supplierinvoice
                    Dim outPath As String = MelroroCommon.UPLOAD_FOLDER
                    Dim supplierinvoice As ZalsaLio.Integration.Infrastructure.Syncdata.SupplierinvoiceSyncdata
                    ' The Utils helper builds the typed supplier invoice from the wrapped
                    ' document.
                    supplierinvoice = Integration.Dynamics.Nav.Utils.CreateSyncData(Of Integration.Infrastructure.Syncdata.SupplierinvoiceSyncdata)(XDocument.Parse(String.Format("<SupplierinvoiceSyncdata>{0}</SupplierinvoiceSyncdata>", syncdata)))
                    Try
                        ' Rows with int_status below 2 skip export entirely. The row is still
                        ' marked completed, and the write-back below still runs with sourceorderno
                        ' 0.
                        If supplierinvoice.int_status >= 2 Then ', invoice status is 1 = Tillattest Or första attestation klar
                            nexport = New Export(AddressOf Serilog.Log.Information)
                            nexport.Domain = navUsername.Split("/")(0)
                            nexport.UserName = navUsername.Split("/")(1)
                            nexport.Password = navPassword
                            ' The mapping receives the sync data, the writeback id and two fixed
                            ' integer arguments.
                            Dim xml2 = nexport.SupplierinvoiceMapping(supplierinvoice, logid, 3, 4)
                            Dim dt As DateTime = DateTime.Now
                            Try
                                Dim t As Type = GetType(Integration.Dynamics.Nav.Models.xml.PurchaseInvoice)
                                Dim serializer As XmlSerializer = New XmlSerializer(t)
                                Dim ns = New XmlSerializerNamespaces()
                                ns.Add("", "")
                                Dim resultRequest = ""
                                Dim writer = New StringWriter()
                                Using xmlWriter = New Integration.Infrastructure.Utilities.XmlTextWriterFull(writer)
                                    serializer.Serialize(xmlWriter, xml2, ns)
                                    resultRequest = writer.ToString()
                                    resultlog &= resultRequest
                                End Using
                                ' Names the file "Supplierinvoice-<writebackid>-<timestamp>.xml".
                                Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2:yyyyMMddHHmmssFFFF}.xml", "Supplierinvoice", rs2("int_writebackid").Trim(), dt)))
                                    If shouldPostToExternalSystem Then
                                        Dim responsedata = ""
                                        Try
                                            responsedata = nexport.MakeRequest(navUrl, resultRequest, "PostPurchaseInvoiceXml")
                                            resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                                        Catch exc2 As Exception
                                            Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, exc2.Message, exc2.InnerException?.Message, exc2.StackTrace))
                                        End Try

                                        Try
                                            Dim salesInvoiceRequestResponse = New Integration.Dynamics.Nav.Models.xml.PostPurchaseInvoiceResponse()
                                            ' Unlike the other reply parses, which pass 0, this
                                            ' one passes the row's str_updateid converted by
                                            ' toSQLint as the third argument. The result becomes
                                            ' the supplier invoice's int_documentno.
                                            sourceorderno = ParseTransactionResult(XDocument.Parse(responsedata), "PostPurchaseInvoiceResponse", MelroroCommon.toSQLint(rs2("str_updateid")))

                                        Catch exc3 As Exception
                                            Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}", exc3.Message, exc3.InnerException?.Message, exc3.StackTrace)
                                            Serilog.Log.Error(exc3, errmsg)
                                            Throw
                                        End Try

                                    End If
                                    serializer.Serialize(sw, xml2, ns)
                                End Using
                            Catch exc As Exception
                                Dim errmsg = String.Format("Error createing files for supplierinvoice {0}", exc.Message)
                                Serilog.Log.Error(exc, errmsg)
                                ' The error is logged here, then wrapped again by the Catch of
                                ' this branch before it reaches the outer handler.
                                Throw New Exception(errmsg, exc)
                            End Try
                        End If
                    Catch exp As Exception
                        Throw New Exception($"Error exporting supplierinvoice {exp.Message}", exp)
                    End Try
                Case 10 ' Articleorder
                    Dim outPath As String = MelroroCommon.UPLOAD_FOLDER
                    ' The mapping call below reads syncDbXml, the document parsed at the start.
                    Dim inXml = XDocument.Parse(String.Format("<ArticleorderSyncdata>{0}</ArticleorderSyncdata>", syncdata))
                    Try
                        nexport = New Export(AddressOf Serilog.Log.Information)
                        nexport.Domain = navUsername.Split("/")(0)
                        nexport.UserName = navUsername.Split("/")(1)
                        nexport.Password = navPassword
                        ' Article orders map to the same TimeTransaction type as time reports and
                        ' are posted as project journal lines.
                        Dim timereport As Integration.Dynamics.Nav.Models.xml.TimeTransaction = nexport.ArticleorderMapping(syncDbXml)
                        Dim dt As DateTime = DateTime.Now
                        Try
                            Dim t As Type = GetType(Integration.Dynamics.Nav.Models.xml.TimeTransaction)
                            Dim serializer As XmlSerializer = New XmlSerializer(t)
                            Dim ns = New XmlSerializerNamespaces()
                            ns.Add("", "")
                            Dim resultRequest = ""
                            Dim writer = New StringWriter()
                            Using xmlWriter = New Integration.Infrastructure.Utilities.XmlTextWriterFull(writer)
                                serializer.Serialize(xmlWriter, timereport, ns)
                                resultRequest = writer.ToString()
                                resultlog &= resultRequest
                            End Using
                            ' The file name uses the "Invoice" prefix with the writeback id and
                            ' the export time.
                            Using sw As TextWriter = New StreamWriter(Path.Combine(outPath, String.Format("{0}-{1}-{2:yyyyMMddHHmmssFFFF}.xml", "Invoice", rs2("int_writebackid").Trim(), dt)))
                                If shouldPostToExternalSystem Then
                                    Dim responsedata = ""
                                    Try
                                        responsedata = nexport.MakeRequest(navUrl, resultRequest, "PostProjectJournalLineXml")
                                        resultlog += String.Format("{0}Response:{1}{2}{3}", vbCrLf, vbCrLf, responsedata, vbCrLf)
                                    Catch exc2 As Exception
                                        Throw New Exception(String.Format("Error on web request. response: {0} message: {1} - inner message: {2} - Stack trace: {3}", responsedata, exc2.Message, exc2.InnerException?.Message, exc2.StackTrace))
                                    End Try

                                    Try
                                        Dim salesInvoiceRequestResponse = New Integration.Dynamics.Nav.Models.xml.PostSalesInvoiceResponse()
                                        ' The reply is parsed as "ProjectJournalLineAnswer".
                                        ' sourceorderno is set here but written back only for
                                        ' object types 2 and 3.
                                        sourceorderno = ParseTransactionResult(XDocument.Parse(responsedata), "ProjectJournalLineAnswer", 0)

                                    Catch exc3 As Exception
                                        Dim errmsg = String.Format("Error parsing response, {0} - {1} - {2}", exc3.Message, exc3.InnerException?.Message, exc3.StackTrace)
                                        Serilog.Log.Error(exc3, errmsg)
                                        Throw
                                    End Try
                                End If
                                serializer.Serialize(sw, timereport, ns)
                            End Using
                        Catch exp As Exception
                            ' Nested wrappers add the articleorder context in front of the inner
                            ' message.
                            Throw New Exception($"Error createing files for articleorder {exp.Message}", exp)
                        End Try
                    Catch exp As Exception
                        Throw New Exception($"Error exporting articleorder {exp.Message}", exp)
                    End Try

            End Select

            ' The write-back step runs only after every step of the chosen branch completed, and
            ' only for rows that reference a source record.
            If Not IsDBNull(MelroroCommon.rs2("int_writebackid")) Then
                Select Case MelroroCommon.rs2("int_objecttype")
                    Case 2
                        ' On success the preinvoice gets the document number, and any earlier
                        ' export error text is cleared.
                        MelroroCommon.query = New SqlClient.SqlCommand("update preinvoice set int_documentno = @documentno, str_exporterror = '' where id = @id", MelroroCommon.conn3)
                        MelroroCommon.query.Parameters.AddWithValue("@documentno", sourceorderno)
                        MelroroCommon.query.Parameters.AddWithValue("@id", MelroroCommon.rs2("int_writebackid"))
                        MelroroCommon.query.ExecuteNonQuery()
                    Case 3
                        Dim lSQL As String = ""
                        ' nodeContent reads int_status from the raw str_data. When it equals "3",
                        ' the supplier invoice's status is also set to 3, along with the document
                        ' number and the cleared error.
                        If MelroroCommon.nodeContent(MelroroCommon.rs2("str_data"), "int_status", vbNullChar) = CStr(3) Then
                            lSQL = "update supplierinvoice set int_status = " & 3 & ", int_documentno = @documentno, str_exporterror = '' where id = @id"
                        Else
                            lSQL = "update supplierinvoice set int_documentno = @documentno, str_exporterror = '' where id = @id"
                        End If
                        ' Both statements bind @documentno and @id as parameters. Only the status
                        ' value is concatenated into the SQL text.
                        MelroroCommon.query = New SqlClient.SqlCommand(lSQL, MelroroCommon.conn3)
                        MelroroCommon.query.Parameters.AddWithValue("@documentno", sourceorderno)
                        MelroroCommon.query.Parameters.AddWithValue("@id", MelroroCommon.rs2("int_writebackid"))
                        MelroroCommon.query.ExecuteNonQuery()

                End Select
            End If
            Dim sql3 As String
            ' Completion time comes from the database server's getdate(), not from the local
            ' clock.
            sql3 = "update external_sync set time_completed = getdate(), str_debugdata = @debugdata where id = @id"
            MelroroCommon.query = New SqlClient.SqlCommand(sql3, MelroroCommon.conn3)
            ' The full collected request and response text is stored for inspection.
            MelroroCommon.query.Parameters.AddWithValue("@debugdata", resultlog)
            ' MelroroCommon.id identifies the external_sync row, while int_writebackid identifies
            ' the source record.
            MelroroCommon.query.Parameters.AddWithValue("@id", MelroroCommon.id)
            ' This statement marks the row completed. It runs after the source-record write-back,
            ' so a failing write-back sends control to the Catch instead.
            MelroroCommon.query.ExecuteNonQuery()
        Catch ex As Exception

            ' The failure path sets str_error and str_debugdata but never sets time_completed.
            Dim sql As Object
            sql = "update external_sync set str_error = @error, str_debugdata = @debugdata where id = @id"
            MelroroCommon.query = New SqlClient.SqlCommand(sql, MelroroCommon.conn3)
            ' Only the outermost message is stored. Because the branches embed inner messages into
            ' their wrappers, it normally already contains the original cause.
            MelroroCommon.query.Parameters.AddWithValue("@error", ex.Message)
            MelroroCommon.query.Parameters.AddWithValue("@debugdata", resultlog)
            MelroroCommon.query.Parameters.AddWithValue("@id", MelroroCommon.id)
            MelroroCommon.query.ExecuteNonQuery()

            'Send error to preinvoice
            If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 2 Then
                ' Runs only for invoice rows that have a writeback id, after the external_sync row
                ' has been updated.
                Serilog.Log.Information($"Setting exporterror on preinvoice with id {rs2("int_writebackid")}")
                ' Copies the same error text to the preinvoice, which the success path clears
                ' again on a later successful export.
                Dim sql2 = "update preinvoice set str_exporterror = @error where id = @id"
                MelroroCommon.query = New SqlClient.SqlCommand(sql2, MelroroCommon.conn3)
                MelroroCommon.query.Parameters.AddWithValue("@error", ex.Message)
                MelroroCommon.query.Parameters.AddWithValue("@id", rs2("int_writebackid"))

                MelroroCommon.query.ExecuteNonQuery()
            End If

            'Send error to supplierinvoice and set it to 6 (Felaktig information in Saint)
            If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 3 Then
                Serilog.Log.Information($"Setting exporterror and status on supplierinvoice with id {rs2("int_writebackid")}")
                ' The CASE expression moves status 2 to 1 only when int_documentno is NULL or 0,
                ' and moves status 3 to 6. All other statuses are left unchanged. For example,
                ' status 2 with no document number becomes 1, status 2 with document number 5001
                ' stays 2, and status 3 becomes 6.
                MelroroCommon.query = New SqlClient.SqlCommand("update supplierinvoice set str_exporterror = @error, int_status = (case when int_status = " & CInt(2) & " and isnull(int_documentno, 0) = 0 then " & CInt(1) & " when int_status = " & CInt(3) & " then " & CInt(6) & " else int_status end) where id = @id", conn3)
                MelroroCommon.query.Parameters.AddWithValue("@error", ex.Message)
                MelroroCommon.query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
                ' Executed on conn3, the same connection used by the other updates in this method.
                MelroroCommon.query.ExecuteNonQuery()
            End If

        End Try

    End Sub


End Module
