' Exports projects and file-manager documents to an external receiver by staging files in a
' per-configuration upload folder and sending them by FTP. syncHandlerOcabskador is the entry
' point, and the configured resource type decides what it exports. For projects, it renders each
' qualifying project row through a configured XML template and field mapping (ocabskadorXMLTree
' with ocabskadorfieldvalue). For files, it turns file-manager history rows, or a full folder walk
' (ocabskadortraversefiles), into document copies plus descriptor XML (ocabskadorexportfile). Each
' generated XML file is finished under TEMP_FOLDER and then moved into the "ocabskador-" folder
' for the configuration id, and FTPOcabskadorUpload sends and clears that folder before sync
' progress in external_sync_config is written for projects.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Serilog
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Module MelroroOcabskador

    ''' <summary>
    ''' Turns one file-manager path into upload-folder output. With int_deleted 0 it writes a Status
    ''' A descriptor and a copy of the document; with any other value it writes a Status B
    ''' descriptor only. Paths whose extension is not .pdf, .jpg or .jpeg produce nothing.
    ''' Exceptions are logged and swallowed, so callers carry on with their next row.
    ''' </summary>
    Public Sub ocabskadorexportfile(syncid, filepath, str_project, int_deleted, sync_ocabskador_sysid)
        Try
            Dim fileext = ""
            ' fileext keeps the dot and comes from the last "." anywhere in the path, so
            ' "project\P100\Report.pdf" gives ".pdf" and a path with no dot gives "".
            If InStrRev(filepath, ".") > 0 Then fileext = Mid(filepath, InStrRev(filepath, "."))
            Dim filename = ""
            ' For the example above, filename becomes "Report.pdf" and then "Report" after the
            ' extension is cut. It stays empty when the path has no folder.
            If InStrRev(filepath, "\") + InStrRev(filepath, "/") > 0 Then filename = IO.Path.GetFileName(filepath)
            filename = Left(filename, Len(filename) - Len(fileext))
            Log.Information("filepath: " & filepath)
            ' Only paths under "workorder" replace this. Other paths keep the project passed in,
            ' which then goes into the exported file name.
            Dim str_from_project = str_project
            ' Both separators are folded to "\" so that "workorder/42/a.pdf" and
            ' "workorder\42\a.pdf" both split into ("workorder", "42", "a.pdf").
            Dim patharr() = Split(Replace(filepath, "/", "\"), "\")
            ' For a work-order folder, the second segment is the work order id and the name part
            ' becomes project and id. For example, project "P100" with id 42 gives "P100_42". If
            ' no row is found, the passed project is kept.
            If patharr(0) = "workorder" Then
                Dim rs2 = New SqlCommand("select str_project, id from workorderview with(nolock) where id = " & toSQLint(patharr(1)), conn4).ExecuteReader
                If rs2.Read() Then
                    str_from_project = rs2("str_project") & "_" & rs2("id")
                End If
                rs2.Close()
            End If
            If LCase(fileext) = ".pdf" Or LCase(fileext) = ".jpg" Or LCase(fileext) = ".jpeg" Then
                ' Publish and retract build this name from the same inputs, the path hashed with
                ' backslashes only, so a retraction names the file that was published for the same
                ' path and project, also where a full walk gave the path with slashes.
                Dim exportfile = "dormelor_dok_" & sync_ocabskador_sysid & "_" & str_from_project & "_" & Math.Abs(Replace(filepath, "/", "\").GetHashCode())
                ' Rnd() adds a number from 0 to 999999 to the descriptor name, so repeated exports
                ' of the same document can queue side by side. The document copy has no such
                ' suffix, so a newer copy replaces the older one.
                Dim exporttmpfile As String = exportfile & "_" & Int(1000000 * Rnd()) & ".xml"
                Log.Information("exportfile: " & exportfile)

                If int_deleted = 0 Then

                    ' filepath is relative to filemanagerbasepath. A document that is gone by the
                    ' time its history row is handled is only logged, and no descriptor is written
                    ' for it.
                    If System.IO.File.Exists(filemanagerbasepath & filepath) Then

                        ' The file's creation time feeds both FileCreated and Datum, so
                        ' re-exporting the same file repeats the same dates.
                        Dim createddate As DateTime = IO.File.GetCreationTime(filemanagerbasepath & filepath)


                        If System.IO.File.Exists(TEMP_FOLDER & exporttmpfile) Then
                            System.IO.File.Delete(TEMP_FOLDER & exporttmpfile)
                        End If

                        ' The markup is assembled as plain text lines. Only the Rubrik value has
                        ' "&" escaped; the other values are written as they are.
                        Dim logw As StreamWriter = New StreamWriter(TEMP_FOLDER & exporttmpfile, False, Encoding.Default)
                        logw.WriteLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
                        logw.WriteLine("<weborderakt>")
                        logw.WriteLine("<FileCreated>" & createddate & "</FileCreated>")
                        logw.WriteLine("<SysId>" & sync_ocabskador_sysid & "</SysId>")
                        logw.WriteLine("<AoNr>" & str_project & "</AoNr>")
                        logw.WriteLine("<Status>A</Status> <!--A=Publicera, B=Radera-->")
                        logw.WriteLine("<Filnamn>" & exportfile & fileext & "</Filnamn>")
                        logw.WriteLine("<Rubrik>" & Replace(filename, "&", "&amp;") & "</Rubrik>")
                        logw.WriteLine("<Text></Text>")
                        ' Datum takes characters 3-4, 6-7 and 9-10 of the date as converted to
                        ' text with the current culture. A year-month-day format therefore yields
                        ' two-digit year, month and day; other culture formats yield other
                        ' characters.
                        logw.WriteLine("<Datum>" & Mid(createddate, 3, 2) & Mid(createddate, 6, 2) & Mid(createddate, 9, 2) & "</Datum>")
                        logw.WriteLine("</weborderakt>")
                        logw.Close()

                        ' The descriptor is closed in TEMP_FOLDER before it is moved in one step
                        ' into the folder that FTPOcabskadorUpload scans.
                        IO.File.Move(TEMP_FOLDER & exporttmpfile, UPLOAD_FOLDER & "ocabskador-" & syncid & "\" & exporttmpfile)

                        ' File.Copy without its overwrite flag throws when the target exists, so
                        ' an earlier copy under the same hashed name is removed first.
                        If System.IO.File.Exists(UPLOAD_FOLDER & "ocabskador-" & syncid & "\" & exportfile & fileext) Then
                            System.IO.File.Delete(UPLOAD_FOLDER & "ocabskador-" & syncid & "\" & exportfile & fileext)
                        End If
                        IO.File.Copy(filemanagerbasepath & filepath, UPLOAD_FOLDER & "ocabskador-" & syncid & "\" & exportfile & fileext)
                    Else
                        Log.Information("file missing, skipped: " & filepath)
                    End If
                Else
                    ' A retraction needs neither the source file nor its dates, so it still works
                    ' after the document has been deleted, and it carries no FileCreated or Datum.
                    If System.IO.File.Exists(TEMP_FOLDER & exporttmpfile) Then
                        System.IO.File.Delete(TEMP_FOLDER & exporttmpfile)
                    End If

                    Dim logw As StreamWriter = New StreamWriter(TEMP_FOLDER & exporttmpfile, False, Encoding.Default)
                    logw.WriteLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
                    logw.WriteLine("<weborderakt>")
                    logw.WriteLine("<SysId>" & sync_ocabskador_sysid & "</SysId>")
                    logw.WriteLine("<AoNr>" & str_project & "</AoNr>")
                    logw.WriteLine("<Status>B</Status> <!--A=Publicera, B=Radera-->")
                    logw.WriteLine("<Filnamn>" & exportfile & fileext & "</Filnamn>")
                    logw.WriteLine("<Rubrik>" & Replace(filename, "&", "&amp;") & "</Rubrik>")
                    logw.WriteLine("<Text></Text>")
                    logw.WriteLine("</weborderakt>")
                    logw.Close()

                    IO.File.Move(TEMP_FOLDER & exporttmpfile, UPLOAD_FOLDER & "ocabskador-" & syncid & "\" & exporttmpfile)

                End If
            End If
        Catch ex As Exception
            ' Nothing is rethrown. In the history loop of syncHandlerOcabskador, str_synckey still
            ' advances past a row whose export failed here.
            Log.Error(ex, "ocabskadorexportfile: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Recursively walks a folder under filemanagerbasepath and publishes each file found with
    ''' int_deleted 0, so a walk never retracts. Files are exported only from folders whose second
    ''' path segment names a project or work order of int_company. A folder that fails that check is
    ''' not descended into.
    ''' </summary>
    Public Sub ocabskadortraversefiles(syncid, path, sync_ocabskador_sysid, int_company)
        Dim patharr() As String
        ' The base path is stripped by length, so path must start with filemanagerbasepath. For
        ' example, filemanagerbasepath & "project\P100\sub" becomes ("project", "P100", "sub").
        patharr = Split(Replace(Mid(path, Len(filemanagerbasepath) + 1), "/", "\"), "\")
        Dim pathok = True
        ' The root folder itself ("project" or "workorder", with one segment) skips the check and
        ' exports nothing, but pathok stays True so its subfolders are still walked.
        If UBound(patharr) >= 1 Then
            Dim pathstr As String = ""
            ' Every folder below a project repeats this lookup, because patharr(1) is the same
            ' project for the whole subtree.
            If patharr(0) = "project" Then
                Dim rs2 = New SqlCommand("select id from projectview with(nolock) where int_company = " & int_company & " and str_project = '" & Replace(patharr(1), "'", "''") & "'", conn3).ExecuteReader()
                pathok = rs2.Read()
                rs2.Close()
                pathstr = patharr(1)
            ElseIf patharr(0) = "workorder" Then
                ' Files in a work-order folder are filed under that work order's project.
                ' ocabskadorexportfile then turns the name into project plus id.
                Dim rs2 = New SqlCommand("select str_project from workorderview with(nolock) where int_company = " & int_company & " and id = " & toSQLint(patharr(1)), conn3).ExecuteReader()
                If rs2.Read() Then
                    pathstr = rs2("str_project")
                Else
                    pathok = False
                End If
                rs2.Close()
            End If

            If pathok Then
                ' GetFiles is not recursive. Subfolders are handled by the recursion below, each
                ' with its own check.
                For Each Str As String In IO.Directory.GetFiles(path)
                    Dim refStr As String
                    refStr = Mid(Str, Len(filemanagerbasepath) + 1)
                    Dim str_from_project = pathstr
                    ocabskadorexportfile(syncid, refStr, str_from_project, 0, sync_ocabskador_sysid)
                Next

            End If
        End If
        ' A rejected folder stops the walk, so nothing beneath an unknown project, or a project of
        ' another company, is exported.
        If pathok Then
            For Each Str As String In IO.Directory.GetDirectories(path)
                ocabskadortraversefiles(syncid, Str, sync_ocabskador_sysid, int_company)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Renders template nodes into tab-indented text markup. Each element's output tag is taken
    ''' from its "name" attribute, and the template's own tag names are ignored. An element without
    ''' that attribute adds nothing itself but renders its children at the same indent and path.
    ''' Named elements with children either repeat over a reader chosen by name or just wrap their
    ''' children. Named elements without children become field values. Indentation is capped at
    ''' three tabs: indent 5 still yields three tabs.
    ''' </summary>
    Public Function ocabskadorXMLTree(ByRef nodelist As XmlNodeList, ByVal indent As Integer, ByVal path As String, ByRef rs As SqlDataReader, ByVal sync_ocabskador_fieldmapping As String, ByVal sync_ocabskador_projectsperfile As Integer)
        ocabskadorXMLTree = ""
        For Each node In nodelist
            ' Text, comment and declaration nodes are skipped. A leaf field must therefore be an
            ' empty element such as <f name="Nr"/>. An element holding text counts as having
            ' children and renders as an empty tag pair.
            If node.nodetype = Xml.XmlNodeType.Element Then
                Dim nodename As String = ""
                For Each attr In node.attributes
                    If attr.name = "name" Then
                        nodename = attr.value
                    End If
                Next

                If node.hasChildnodes Then
                    Dim nodepath = path
                    Dim nodeindent = indent
                    ' Paths are built from names only. Because syncHandlerOcabskador starts at
                    ' "/", a top-level "order" element gets the path "//order", and its leaf "Nr"
                    ' is looked up as "//order/Nr".
                    If nodename <> "" Then
                        nodepath = nodepath & "/" & nodename
                        nodeindent = nodeindent + 1
                    End If
                    Select Case (nodename)
                        Case ("order")
                            Dim sync_ocabskador_projectindex = 1
                            ' Each pass renders the current row of rs and then, while the file has
                            ' room for more, advances it. The
                            ' first order uses the row the caller in syncHandlerOcabskador already
                            ' read, and every row consumed here is skipped by that caller's loop.
                            While sync_ocabskador_projectindex <= sync_ocabskador_projectsperfile
                                ' The current row of rs is passed down, so leaves inside an order
                                ' read columns of the project row from syncHandlerOcabskador's
                                ' query.
                                ocabskadorXMLTree = ocabskadorXMLTree &
                                    Left(vbTab & vbTab & vbTab, indent) & "<" & nodename & ">" & vbCrLf &
                                    ocabskadorXMLTree(node.childnodes, nodeindent, nodepath, rs, sync_ocabskador_fieldmapping, sync_ocabskador_projectsperfile) &
                                    Left(vbTab & vbTab & vbTab, indent) & "</" & nodename & ">" & vbCrLf
                                sync_ocabskador_projectindex = sync_ocabskador_projectindex + 1
                                ' For example, with projectsperfile 3 this renders the current
                                ' row, reads a second row and renders it, then reads a third row
                                ' and renders it, and stops without reading further. If a read
                                ' fails, the loop ends early and the caller's next Read also
                                ' returns False.
                                If sync_ocabskador_projectindex <= sync_ocabskador_projectsperfile AndAlso rs.read = False Then
                                    sync_ocabskador_projectindex = sync_ocabskador_projectsperfile + 1
                                End If
                            End While

                        Case ("Pers")
                            Dim rs2 As SqlDataReader
                            ' Salesmen selected: the manager of the project's lowest-id work order
                            ' with a status other than 5, or anyone with a status 1 time report on
                            ' such a work order. The conditions sit in the WHERE clause rather
                            ' than a join, so each salesman row appears at most once.
                            rs2 = New SqlCommand("select * from salesman with(nolock) where id = (select top 1 int_manager from workorderview with(nolock) where int_status <> " & 5 & " and int_project0 = " & rs("int_project0") & " " &
                                            "and int_project1 = " & rs("int_project1") & " " &
                                            "and int_project2 = " & rs("int_project2") & " " &
                                            "order by id) or exists (" &
                                            "select top 1 id " &
                                            "from timereportview with(nolock) " &
                                            "where int_status = " & 1 & " " &
                                            "and int_salesman = salesman.id " &
                                            "and exists (" &
                                            "select top 1 id " &
                                            "from workorderview with(nolock) " &
                                            "where int_status <> " & 5 & " " &
                                            "and int_project0 = " & rs("int_project0") & " " &
                                            "and int_project1 = " & rs("int_project1") & " " &
                                            "and int_project2 = " & rs("int_project2") & " " &
                                            "and id = int_workorder " &
                                            ")" &
                                            ")", conn3).ExecuteReader
                            ' Children of Pers receive rs2, so their leaves are mapped against
                            ' salesman columns, and project columns cannot be read inside this
                            ' element.
                            While rs2.Read
                                ocabskadorXMLTree = ocabskadorXMLTree &
                                    Left(vbTab & vbTab & vbTab, indent) & "<" & nodename & ">" & vbCrLf &
                                    ocabskadorXMLTree(node.childnodes, nodeindent, nodepath, rs2, sync_ocabskador_fieldmapping, sync_ocabskador_projectsperfile) &
                                    Left(vbTab & vbTab & vbTab, indent) & "</" & nodename & ">" & vbCrLf
                            End While
                            rs2.Close()
                        Case ("AoDet")
                            Dim rs2 As SqlDataReader
                            ' Time-report lines and article-order lines of the project's work
                            ' orders, shaped to the same columns so one field mapping serves both.
                            ' Columns a branch lacks are filled with '', null or 0. UNION ALL keeps
                            ' rows that are identical in every column.
                            Dim cmd As New SqlCommand("select @str_project as str_project, " &
                                "(" &
                                "select top 1 str_parameter " &
                                "from object_value with(nolock) " &
                                "where int_property = (select id from object_property with(nolock) where str_name = 'article_category') " &
                                "and int_no = (select top 1 int_category from article with(nolock) where str_no = str_article_no) " &
                                ") as str_detailcode, " &
                                "str_article_no, " &
                                "str_name, " &
                                "dec_price, " &
                                "str_unit, " &
                                "dec_quantity, " &
                                "int_salesman, " &
                                "str_description, " &
                                "left(convert(varchar, time_date, 120), 10) as time_date, " &
                                "'' as time_out, " &
                                "'' as time_in, " &
                                "0 as dec_consumption, " &
                                "(select top 1 str_serialno from article with(nolock) where str_no = str_article_no) as str_serialno " &
                                "from timereportview with(nolock), timereport_line with(nolock) " &
                                "where timereportview.id = timereport_line.int_timereport " &
                                "and timereportview.int_status = " & 1 & " " &
                                "and exists (" &
                                "select top 1 id " &
                                "from workorderview with(nolock) " &
                                "where int_status <> " & 5 & " " &
                                "and int_project0 = " & rs("int_project0") & " " &
                                "and int_project1 = " & rs("int_project1") & " " &
                                "and int_project2 = " & rs("int_project2") & " " &
                                "and id = int_workorder " &
                                ") " &
                                "union all " &
                                "select @str_project as str_project, " &
                                "(" &
                                "select top 1 str_parameter " &
                                "from object_value with(nolock) " &
                                "where int_property = (select id from object_property with(nolock) where str_name = 'article_category') " &
                                "and int_no = (select top 1 int_category from article with(nolock) where str_no = str_article_no) " &
                                ") as str_detailcode, " &
                                "str_article_no, " &
                                "str_name, " &
                                "dec_price, " &
                                "str_unit, " &
                                "dec_quantity, " &
                                "null as int_salesman, " &
                                "'' as str_description, " &
                                "'' as time_date, " &
                                "time_out, " &
                                "time_in, " &
                                "(select top 1 dec_consumption from article with(nolock) where str_no = str_article_no) as dec_consumption, " &
                                "(select top 1 str_serialno from article with(nolock) where str_no = str_article_no) as str_serialno " &
                                "from articleorderview with(nolock), articleorder_line with(nolock) " &
                                "where articleorderview.id = articleorder_line.int_articleorder " &
                                "and exists (" &
                                "select top 1 id " &
                                "from workorderview with(nolock) " &
                                "where int_status <> " & 5 & " " &
                                "and int_project0 = " & rs("int_project0") & " " &
                                "and int_project1 = " & rs("int_project1") & " " &
                                "and int_project2 = " & rs("int_project2") & " " &
                                "and id = int_workorder " &
                                ") ", conn3)
                            ' The project's str_project goes in as a parameter, so every detail
                            ' row carries it in the str_project column. ToString turns a null
                            ' value into an empty string.
                            cmd.Parameters.AddWithValue("@str_project", rs("str_project").ToString())
                            ' As with the other sub-readers, these rows run on conn3, while the
                            ' project reader passed in as rs stays open.
                            rs2 = cmd.ExecuteReader
                            While rs2.Read
                                ocabskadorXMLTree = ocabskadorXMLTree &
                                    Left(vbTab & vbTab & vbTab, indent) & "<" & nodename & ">" & vbCrLf &
                                    ocabskadorXMLTree(node.childnodes, nodeindent, nodepath, rs2, sync_ocabskador_fieldmapping, sync_ocabskador_projectsperfile) &
                                    Left(vbTab & vbTab & vbTab, indent) & "</" & nodename & ">" & vbCrLf
                            End While
                            rs2.Close()
                        Case ("AoFakt")
                            Dim rs2 As SqlDataReader
                            ' Invoices are matched on the three project keys alone, with no status
                            ' condition, unlike AoUE below.
                            rs2 = New SqlCommand("select * from invoiceview with(nolock) where int_project0 = " & rs("int_project0") & " " &
                                "and int_project1 = " & rs("int_project1") & " " &
                                "and int_project2 = " & rs("int_project2"), conn3).ExecuteReader
                            While rs2.Read
                                ocabskadorXMLTree = ocabskadorXMLTree &
                                    Left(vbTab & vbTab & vbTab, indent) & "<" & nodename & ">" & vbCrLf &
                                    ocabskadorXMLTree(node.childnodes, nodeindent, nodepath, rs2, sync_ocabskador_fieldmapping, sync_ocabskador_projectsperfile) &
                                    Left(vbTab & vbTab & vbTab, indent) & "</" & nodename & ">" & vbCrLf
                            End While
                            rs2.Close()
                        Case ("AoUE")
                            Dim rs2 As SqlDataReader
                            ' Only supplier invoices with int_status 3 on the same three project
                            ' keys are included.
                            rs2 = New SqlCommand("select * from supplierinvoiceviewall with(nolock) where int_status = " & 3 & " and int_project0 = " & rs("int_project0") & " " &
                                "and int_project1 = " & rs("int_project1") & " " &
                                "and int_project2 = " & rs("int_project2"), conn3).ExecuteReader
                            While rs2.Read
                                ocabskadorXMLTree = ocabskadorXMLTree &
                                    Left(vbTab & vbTab & vbTab, indent) & "<" & nodename & ">" & vbCrLf &
                                    ocabskadorXMLTree(node.childnodes, nodeindent, nodepath, rs2, sync_ocabskador_fieldmapping, sync_ocabskador_projectsperfile) &
                                    Left(vbTab & vbTab & vbTab, indent) & "</" & nodename & ">" & vbCrLf
                            End While
                            rs2.Close()
                        Case ("Kontakt")
                            'not written to the result
                        Case Else
                            ' A named element here just wraps its children and keeps the same
                            ' reader. An unnamed element contributes only its children's output.
                            If nodename <> "" Then ocabskadorXMLTree = ocabskadorXMLTree & Left(vbTab & vbTab & vbTab, indent) & "<" & nodename & ">" & vbCrLf
                            ocabskadorXMLTree = ocabskadorXMLTree &
                                    ocabskadorXMLTree(node.childnodes, nodeindent, nodepath, rs, sync_ocabskador_fieldmapping, sync_ocabskador_projectsperfile)
                            If nodename <> "" Then ocabskadorXMLTree = ocabskadorXMLTree & Left(vbTab & vbTab & vbTab, indent) & "</" & nodename & ">" & vbCrLf
                    End Select
                Else
                    ' An unnamed empty element produces nothing. A named one becomes an opening
                    ' tag, the value and a closing tag on one line.
                    If nodename <> "" Then
                        ocabskadorXMLTree = ocabskadorXMLTree &
                            Left(vbTab & vbTab & vbTab, indent) & "<" & nodename & ">" &
                            ocabskadorfieldvalue(path & "/" & nodename, rs, sync_ocabskador_fieldmapping) &
                            "</" & nodename & ">" & vbCrLf
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Looks up path in the field mapping, which is text with one "path=column" entry per
    ''' CRLF-separated line. The first entry whose path matches, ignoring case, names the reader
    ''' column, and its value is returned with &amp;, &lt; and &gt; escaped. For example,
    ''' "//order/Nr=str_project" fills that leaf from str_project. No match gives "". Any exception
    ''' leaves the result as it was before the failure, which is "" when the failing step is reading
    ''' or escaping the column value.
    ''' </summary>
    Public Function ocabskadorfieldvalue(ByVal path, ByRef rs, ByVal sync_ocabskador_fieldmapping)
        ocabskadorfieldvalue = ""
        Try
            For Each rowstr In Split(sync_ocabskador_fieldmapping, vbCrLf)
                If LCase(path) = LCase(Split(rowstr, "=")(0)) Then
                    ' Only the text between the first and second "=" is used as the column name.
                    ocabskadorfieldvalue = Replace(Replace(Replace(rs(Split(rowstr, "=")(1)), "&", "&amp;"), "<", "&lt;"), ">", "&gt;")
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Sends every file directly inside the configuration's upload folder; the processed subfolder
    ''' is not scanned. Each file is retried until the reply starts with "226", the FTP code for a
    ''' completed transfer. There is no attempt limit, so the call returns only after each file has
    ''' been accepted.
    ''' </summary>
    Public Sub FTPOcabskadorUpload(ByVal syncid As Integer, ByVal sync_ocabskador_ftp_hostname As String, ByVal sync_ocabskador_ftp_username As String, ByVal sync_ocabskador_ftp_password As String)
        For Each Str As String In IO.Directory.GetFiles(UPLOAD_FOLDER & "ocabskador-" & syncid & "\")
            Dim filename = IO.Path.GetFileName(Str)
            Dim uploadresponse = ""
            While Left(uploadresponse, 3) <> "226"
                Try
                    uploadresponse = FTPUpload(Str, "ftp://" & sync_ocabskador_ftp_hostname & "/" & filename, New System.Net.NetworkCredential(sync_ocabskador_ftp_username, sync_ocabskador_ftp_password))
                Catch ex As Exception
                    uploadresponse = ex.ToString
                End Try
                Log.Information("FTP upload " & Str & ": " & uploadresponse)
                If Left(uploadresponse, 3) <> "226" Then
                    ' 300000 ms is five minutes between attempts for the same file. Exceptions are
                    ' logged as the response text and count as failures.
                    System.Threading.Thread.Sleep(300000)
                End If
            End While
            ' Descriptor and project XML files are kept in processed, replacing any file of the
            ' same name. Document copies are deleted once sent. The check is case-sensitive, so
            ' only a lowercase ".xml" is kept.
            If Right(filename, 4) = ".xml" Then
                If System.IO.File.Exists(UPLOAD_FOLDER & "ocabskador-" & syncid & "\processed\" & filename) Then
                    System.IO.File.Delete(UPLOAD_FOLDER & "ocabskador-" & syncid & "\processed\" & filename)
                End If
                IO.File.Move(UPLOAD_FOLDER & "ocabskador-" & syncid & "\" & filename, UPLOAD_FOLDER & "ocabskador-" & syncid & "\processed\" & filename)
            Else
                System.IO.File.Delete(UPLOAD_FOLDER & "ocabskador-" & syncid & "\" & filename)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds a comma-separated list as plain integers for use in an SQL IN list, dropping items
    ''' that do not parse. For example, "3, x,12" gives "3,12". When no item parses it returns
    ''' "null", and "in (null)" matches no row, so the filter then excludes every project.
    ''' </summary>
    Private Function ocabskadorIntList(ByVal list As String) As String
        Dim values As New System.Collections.Generic.List(Of String)
        For Each item As String In Split(list, ",")
            Dim n As Long
            If Long.TryParse(Trim(item), n) Then values.Add(n.ToString())
        Next
        If values.Count = 0 Then Return "null"
        Return String.Join(",", values)
    End Function

    ''' <summary>
    ''' Runs one sync for the current external sync configuration. The project export selects
    ''' projects, writes one XML file per group of up to Parameter4 projects, uploads, and then
    ''' stores the sync time. The file export either follows file-manager history from str_synckey
    ''' or walks all project and work-order folders, then uploads.
    ''' </summary>
    Public Sub syncHandlerOcabskador()

        ' Parameter1 is passed to FTPOcabskadorUpload as the FTP host name, and Parameter2 and
        ' Parameter3 as the credentials.
        Dim syncparams = __global__externalSyncConfig.Parameter1
        Dim ftploginname = __global__externalSyncConfig.Parameter2
        Dim ftppassword = __global__externalSyncConfig.Parameter3
        Dim sync_ocabskador_projectsperfile = __global__externalSyncConfig.Parameter4
        Dim sync_ocabskador_sysid = __global__externalSyncConfig.Parameter5
        Dim sync_ocabskador_customer_filtercategory = __global__externalSyncConfig.Parameter6
        Dim sync_ocabskador_fieldmapping = __global__externalSyncConfig.Parameter7
        Dim sync_ocabskador_xmlstructure = __global__externalSyncConfig.Parameter8
        Dim sync_ocabskador_projects = __global__externalSyncConfig.Parameter9

        If __global__externalSyncConfig.ResourceType = ExternalSyncType.ExportOcabskadorProjects Then
            ' Both the upload folder and its processed subfolder must exist before files are moved
            ' in or FTPOcabskadorUpload archives them.
            If Not System.IO.Directory.Exists(UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\") Then
                System.IO.Directory.CreateDirectory(UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\")
            End If
            If Not System.IO.Directory.Exists(UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\processed\") Then
                System.IO.Directory.CreateDirectory(UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\processed\")
            End If

            Dim project_filter As String = ""

            ' latest_sync holds the server time returned with the rows. It stays "" when no
            ' project qualifies, and then the stored sync time is left unchanged.
            Dim latest_sync As String
            ' Unless MelroroSyncHandler.int_status is 2, only projects created or modified since
            ' the stored sync time are taken. A project also qualifies through its work orders,
            ' their time reports or their article orders. The comparison is ">=", so a row stamped
            ' exactly at the stored time is exported again.
            If MelroroSyncHandler.int_status <> 2 Then project_filter = project_filter &
                    "and (" &
                    "time_created >= '" & __global__externalSyncConfig.Sync & "' " &
                    "or time_modified >= '" & __global__externalSyncConfig.Sync & "' " &
                    "or exists (" &
                        "select top 1 id " &
                        "from workorderview with(nolock) " &
                        "where (" &
                            "time_created >= '" & __global__externalSyncConfig.Sync & "' " &
                            "or time_modified >= '" & __global__externalSyncConfig.Sync & "' " &
                        ") " &
                        "and int_project0 = projectview.int_project0 " &
                        "and int_project1 = projectview.int_project1 " &
                        "and int_project2 = projectview.int_project2 " &
                    ") " &
                    "or exists (" &
                        "select top 1 id " &
                        "from timereportview with(nolock) " &
                        "where (" &
                            "time_created >= '" & __global__externalSyncConfig.Sync & "' " &
                            "or time_modified >= '" & __global__externalSyncConfig.Sync & "' " &
                        ") " &
                        "and exists (" &
                            "select top 1 id " &
                            "from workorderview with(nolock) " &
                            "where int_project0 = projectview.int_project0 " &
                            "and int_project1 = projectview.int_project1 " &
                            "and int_project2 = projectview.int_project2 " &
                            "and id = int_workorder " &
                        ")" &
                    ") " &
                    "or exists (" &
                        "select top 1 id " &
                        "from articleorderview with(nolock) " &
                        "where (" &
                        "time_created >= '" & __global__externalSyncConfig.Sync & "' " &
                        "or time_modified >= '" & __global__externalSyncConfig.Sync & "' " &
                    ") " &
                    "and exists (" &
                        "select top 1 id " &
                        "from workorderview with(nolock) " &
                        "where int_project0 = projectview.int_project0 " &
                        "and int_project1 = projectview.int_project1 " &
                        "and int_project2 = projectview.int_project2 " &
                        "and id = int_workorder " &
                    ")))"

            ' Both optional filters pass through ocabskadorIntList, so only integers reach the IN
            ' lists. A list with no valid integer selects nothing.
            If sync_ocabskador_customer_filtercategory <> "" Then project_filter = project_filter & "and projectview.int_custom1 in (" & ocabskadorIntList(sync_ocabskador_customer_filtercategory) & ")"
            If sync_ocabskador_projects <> "" Then project_filter = project_filter & "and projectview.int_project1 in (" & ocabskadorIntList(sync_ocabskador_projects) & ")"

            ' Besides projectview's columns, the query supplies computed columns for the template.
            ' str_projectstatus is 'S' for int_status 4 and 'A' otherwise. Contact fields come
            ' from the lowest-id work order whose status is not 5. str_customer falls back to
            ' str_project when str_no is blank or equals the company's str_trashcustomerno.
            query = New SqlCommand("select *, getdate() as time_sync, getdate() as str_filecreated, @sysid as str_sysid, 'F' as str_workordertype, " &
                                "'N' as str_aodetaljer, (select top 1 id from salesman with(nolock) where int_project1 = projectview.int_project1) as int_supervisor, " &
                                "case when int_status = " & 4 & " then 'S' else 'A' end as str_projectstatus, (select str_name from salesman with(nolock) where id = projectview.int_manager) as str_responsible, " &
                                "(select str_name from object_value with(nolock) where int_property = (select id from object_property with(nolock) where str_name = 'project_custom1') and int_no = projectview.int_custom1) as str_projectjobtype, " &
                                "(select top 1 str_customtext2 from workorderview with(nolock) where int_status <> " & 5 & " and int_project0 = projectview.int_project0 and int_project1 = projectview.int_project1 and int_project2 = projectview.int_project2 order by id) as str_keyinfo, " &
                                "(select top 1 str_contactperson from workorderview with(nolock) where int_status <> " & 5 & " and int_project0 = projectview.int_project0 and int_project1 = projectview.int_project1 and int_project2 = projectview.int_project2 order by id) as str_contactperson, " &
                                "(select top 1 str_contactphone from workorderview with(nolock) where int_status <> " & 5 & " and int_project0 = projectview.int_project0 and int_project1 = projectview.int_project1 and int_project2 = projectview.int_project2 order by id) as str_contactphone, " &
                                "(select top 1 str_description from workorderview with(nolock) where int_status <> " & 5 & " and int_project0 = projectview.int_project0 and int_project1 = projectview.int_project1 and int_project2 = projectview.int_project2 order by id) as str_description, " &
                                "str_invoice_postcode + ' ' + str_invoice_city as str_invoice_postaladdress, " &
                                "(case when ltrim(rtrim(str_no)) = '' or str_no = (select top 1 str_trashcustomerno from company with(nolock) where id = projectview.int_company) then str_project else str_no end) as str_customer " &
                                "from projectview with(nolock) where int_company = " & __global__externalSyncConfig.Company & " and int_status <> " & 5 & " " & project_filter, conn2)
            ' If() supplies "" when Parameter5 is Nothing, so the parameter always has a value.
            query.Parameters.AddWithValue("@sysid", If(sync_ocabskador_sysid, ""))
            query.CommandTimeout = 120
            rs2 = query.ExecuteReader()
            latest_sync = ""
            While rs2.Read()
                latest_sync = rs2("time_sync")
                ' UtcNow.Ticks keeps file names from successive passes apart within one run.
                Dim logfilename = "dormelor_" & sync_ocabskador_sysid & "_" & DateTime.UtcNow.Ticks & ".xml"
                Dim logw As StreamWriter = New StreamWriter(TEMP_FOLDER & logfilename, False, Encoding.Default)
                logw.WriteLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
                Dim xmlDoc As XmlDocument = New XmlDocument()
                ' The template is parsed afresh for every file. An invalid template throws here,
                ' and that exception is not caught in this method.
                xmlDoc.LoadXml(sync_ocabskador_xmlstructure)
                Dim nodeList As XmlNodeList = xmlDoc.ChildNodes
                logw.Write(ocabskadorXMLTree(nodeList, 0, "/", rs2, sync_ocabskador_fieldmapping, sync_ocabskador_projectsperfile))
                logw.Close()
                IO.File.Move(TEMP_FOLDER & logfilename, UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\" & logfilename)
            End While
            rs2.Close()

            ' Upload runs even when no project qualified, which also sends files left in the
            ' folder by earlier runs.
            FTPOcabskadorUpload(__global__externalSyncConfig.Id, syncparams, ftploginname, ftppassword)

            ' The sync time is stored only after FTPOcabskadorUpload has returned, so a run that
            ' stops earlier selects the same projects again next time.
            If latest_sync <> "" Then
                query = New SqlCommand("update external_sync_config set time_sync = '" & latest_sync & "' where id = " & __global__externalSyncConfig.Id, conn3)
                query.ExecuteNonQuery()
            End If

        ElseIf __global__externalSyncConfig.ResourceType = ExternalSyncType.ExportOcabskadorFiles Then
            Dim project_filter As String = ""

            ' These filters apply only to the history query below. The full folder walk checks
            ' company membership only.
            If sync_ocabskador_customer_filtercategory <> "" Then project_filter = project_filter & "and projectview.int_custom1 in (" & ocabskadorIntList(sync_ocabskador_customer_filtercategory) & ")"
            If sync_ocabskador_projects <> "" Then project_filter = project_filter & "and projectview.int_project1 in (" & ocabskadorIntList(sync_ocabskador_projects) & ")"

            If Not System.IO.Directory.Exists(UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\") Then
                System.IO.Directory.CreateDirectory(UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\")
            End If
            If Not System.IO.Directory.Exists(UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\processed\") Then
                System.IO.Directory.CreateDirectory(UPLOAD_FOLDER & "ocabskador-" & __global__externalSyncConfig.Id & "\processed\")
            End If

            ' Incremental mode takes history rows with an id above the stored str_synckey, in id
            ' order, for projects of this company.
            If MelroroSyncHandler.int_status <> 2 Then
                rs2 = New SqlCommand("select filemanager_history.id, str_filepath, filemanager_history.str_project, filemanager_history.int_deleted, getdate() as time_sync " &
                                 "from filemanager_history with(nolock), projectview with(nolock) " &
                                 "where filemanager_history.id > " & toSQLint(__global__externalSyncConfig.SyncKey) & " " &
                                 "and projectview.str_project = filemanager_history.str_project " &
                                 "and int_company = " & __global__externalSyncConfig.Company & " " &
                                 project_filter & " " &
                                 "order by filemanager_history.id", conn2).ExecuteReader()
                While rs2.Read()
                    ocabskadorexportfile(__global__externalSyncConfig.Id, rs2("str_filepath"), rs2("str_project"), rs2("int_deleted"), sync_ocabskador_sysid)
                    ' The key is stored after each row, so a stopped run resumes after the last
                    ' row handled. A row whose export failed is still passed over.
                    query = New SqlCommand("update external_sync_config set time_sync = '" & rs2("time_sync") & "', str_synckey = " & rs2("id") & " where id = " & __global__externalSyncConfig.Id, conn3)
                    query.ExecuteNonQuery()
                End While
                rs2.Close()
            Else
                ' The highest history id and the time are read before the walk, so history rows
                ' added during the walk have larger ids and are picked up by the next incremental
                ' run.
                rs2 = New SqlCommand("select max(id) as id, getdate() as time_sync from filemanager_history with(nolock)", conn2).ExecuteReader()
                Try
                    ' The walk publishes every current file under both roots. It writes no
                    ' retractions, and it adds no descriptors for files that are gone.
                    ocabskadortraversefiles(__global__externalSyncConfig.Id, filemanagerbasepath & "project", sync_ocabskador_sysid, __global__externalSyncConfig.Company)
                    ocabskadortraversefiles(__global__externalSyncConfig.Id, filemanagerbasepath & "workorder", sync_ocabskador_sysid, __global__externalSyncConfig.Company)
                    If rs2.Read() Then
                        query = New SqlCommand("update external_sync_config set time_sync = '" & rs2("time_sync") & "', str_synckey = " & rs2("id") & " where id = " & __global__externalSyncConfig.Id, conn3)
                        query.ExecuteNonQuery()
                    End If
                Finally
                    ' Finally closes the reader even if the walk or the update throws, and the
                    ' exception still propagates.
                    rs2.Close()
                End Try
            End If
            ' Both file modes end with the upload, which clears the upload folder and archives the
            ' descriptors.
            FTPOcabskadorUpload(__global__externalSyncConfig.Id, syncparams, ftploginname, ftppassword)

        End If

    End Sub
End Module
