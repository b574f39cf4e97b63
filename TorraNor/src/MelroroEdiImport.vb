' Reads supplier EDI files and writes them to the edinote and edinote_line tables. EdiHeader and
' EdiRow are abstract: subclasses supply the format-specific parsing, file preprocessing and
' supplier/customer tests. ValidateEdiFile scans the lines before the first LIN segment, or every
' line in XML mode, checks supplier and customer, and fills the header. Header Insert resolves
' workorder and project from OurMarking, then stores the new edinote id in Id. Rows write Head as
' int_edinote, so Head is expected to hold that Id. Supplier numbers are looked up in or added to
' object_value, and UpdatePrices asks a web page to recalculate prices.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports Serilog
Imports ZalsaLio.Core.Types
Imports System.Xml
Imports ZalsaLio.Data.Models
Imports ZalsaLio.Core.Types.__ExternalSync

Public Module MelroroEdiImport

    ''' <summary>
    ''' Segment tags with values 0 to 21. Only LIN is used here, by name, as the end of the header
    ''' in ValidateEdiFile, so renaming it changes where the header scan stops.
    ''' </summary>
    Public Enum EDI
        UNA = 0
        UNB = 1
        UNH = 2
        MSG = 3
        IFT = 4
        ODI = 5
        TVL = 6
        PDI = 7
        APD = 8
        DTM = 9
        BGM = 10
        RFF = 11
        NAD = 12
        CTA = 13
        LIN = 14
        PIA = 15
        IMD = 16
        QTY = 17
        MOA = 18
        PRI = 19
        ALC = 20
        PCD = 21
    End Enum

    ''' <summary>
    ''' One edinote header. Its fields map one to one to the columns written by Insert.
    ''' </summary>
    Public MustInherit Class EdiHeader

        ''' <summary>
        ''' Zero until Insert stores the identity of the new edinote row.
        ''' </summary>
        Public Id As Integer
        Public Company As String = ""
        Public Suppliername As String = ""
        Public ArticleSupplierNumber As Integer
        Public [Date] As DateTime
        Public OurRef As String = ""
        ''' <summary>
        ''' SetProjectSegments searches this text for a workorder id or a project number.
        ''' </summary>
        Public OurMarking As String = ""
        Public OrderNumber As String = ""
        Public Created As DateTime
        Public CustomerNumber As String = ""
        Public Status As Integer = 0
        Public WorkorderId As Integer = 0
        Public Project0 As Integer = 0
        Public Project1 As Integer = 0
        Public Project2 As Integer = 0
        Public Preinvoice As Integer = 0
        ''' <summary>
        ''' Insert may overwrite this with int_edinote_exclude from the matching projectview row.
        ''' </summary>
        Public Exclude As Integer = 0

        Public Sub New()
            ' Read from configuration on every construction and later sent as int_company.
            Company = CStr(externalSyncConfig.Company.Value)
            Created = Now()
        End Sub

        ''' <summary>
        ''' Parser runs inside the base constructor. In VB that happens before a subclass's own
        ''' field initializers and constructor body, so these can overwrite values Parser set.
        ''' </summary>
        Public Sub New(headerLines As List(Of String()))
            Company = CStr(externalSyncConfig.Company.Value)
            Created = Now()
            Parser(headerLines)
        End Sub

        ''' <summary>
        ''' Public entry to the overridable Parser. ValidateEdiFile uses it after building the
        ''' header lines.
        ''' </summary>
        Public Sub Parse(headerLines As List(Of String()))
            Parser(headerLines)
        End Sub

        ''' <summary>
        ''' Each element is one line. In EDI mode it is the segment split on "+"; in XML mode it is
        ''' a one-element array holding the whole line.
        ''' </summary>
        Public MustOverride Sub Parser(headerLines As List(Of String()))

        ''' <summary>
        ''' The lines returned here, not the raw file lines, are what ValidateEdiFile scans.
        ''' </summary>
        Public MustOverride Function PreProcessEdiFile(fileLines As String()) As String()

        ''' <summary>
        ''' Kombinationen Leverantör och kundnummer skall kontrollera mot ny parameter 4 i ediheader. Denna skall innehålla parsningsinstruktion för UNB radens gach-nummer.
        ''' </summary>
        ''' <param name="filename">The edi file</param>
        Public Shared Function ValidateEdiFile(
                                    filename As String,
                                    customerNumber As String,
                                    supplierName As String,
                                    ByRef headerObject As EdiHeader,
                                    Optional xmlFormat As Boolean = False,
                                    Optional encoding As Encoding = Nothing) As Boolean
            Dim headerDataList As New List(Of String())

            Dim supplierFilter As Boolean = False
            Dim customerFilter As Boolean = False

            ' Without an explicit encoding, files are read with Encoding.Default.
            Dim fileContent As String = System.IO.File.ReadAllText(filename, If(encoding Is Nothing, System.Text.Encoding.Default, encoding))
            Dim fileLines As String() = System.IO.File.ReadAllLines(filename, If(encoding Is Nothing, System.Text.Encoding.Default, encoding))
            ' headerObject must already be an instance, because its own PreProcessEdiFile and
            ' predicates drive the scan.
            Dim tmpLines = headerObject.PreProcessEdiFile(System.IO.File.ReadAllLines(filename, If(encoding Is Nothing, System.Text.Encoding.Default, encoding)))

            For Each rowLine As String In tmpLines

                ' Strips the apostrophe terminator from both ends, so "BGM+380+123'" gives a last
                ' field of "123", not "123'".
                rowLine = rowLine.Trim("'"c)

                ' The LIN line itself is not added, so the header holds only the segments before
                ' the first line item.
                If Not xmlFormat And Left(rowLine, 3) = [Enum].GetName(GetType(EDI), EDI.LIN) Then Exit For

                ' OrElse stops calling a predicate once it has matched. A single matching line
                ' anywhere in the header is enough.
                supplierFilter = supplierFilter OrElse headerObject.SupplierNamePredicate(rowLine, supplierName)
                customerFilter = customerFilter OrElse headerObject.CustomerNumberPredicate(rowLine, customerNumber)

                If Not xmlFormat Then
                    ' For example, "BGM+380+12345" becomes {"BGM", "380", "12345"}.
                    headerDataList.Add(rowLine.Split("+"c))
                Else
                    headerDataList.Add({rowLine})
                End If

            Next

            ' Set before Parse so Parser can read it or replace it.
            headerObject.Suppliername = supplierName
            headerObject.Parse(headerDataList)
            ' The header is parsed even when this returns False. The result is True only if both
            ' the supplier and the customer matched on some scanned line.
            Return supplierFilter And customerFilter
        End Function

        Public MustOverride Function CustomerNumberPredicate(line As String, customerNumberTest As String) As Boolean

        Public MustOverride Function SupplierNamePredicate(line As String, supplierNameTest As String) As Boolean

        ''' <summary>
        ''' Given a supplier key/value, return the ArticleSupplierId
        ''' </summary>
        Public Shared Function ResolveArticleSupplierNumber(parameterKey As String, parameterValue As String) As Integer
            ' Matches a whole "&"-separated entry: "UNB3" and "4522" search for "UNB3=4522", the form
            ' AddArticleSupplier stores.
            Dim s = String.Format("{0}={1}", parameterKey, parameterValue)
            ' Wrapping in "&" stops partial hits: "&UNB3=45221&" does not match "%&UNB3=4522&%",
            ' but "&X=1&UNB3=4522&" does. With several matching rows, top 1 without an order
            ' returns any one of them.
            Dim q = "select top 1 int_no from object_value where '&' + str_parameter + '&' like '%&' + @parameter + '&%' and int_property = (select id from object_property where str_name = 'article_supplier')"
            Dim ret As Integer

            Using connection As New SqlConnection(dsn)
                If connection.State <> ConnectionState.Open Then connection.Open()

                Dim command As New SqlCommand(q, connection)
                command.Parameters.AddWithValue("@parameter", s)
                ' When no row matches, ExecuteScalar yields Nothing, which converts to 0. So 0
                ' means the supplier is unknown.
                ret = command.ExecuteScalar()

                connection.Close()
            End Using

            Return ret
        End Function

        ''' <summary>
        ''' Moves "a.edi" to "history\a&lt;guid&gt;.edi" beside it. IO errors propagate as
        ''' exceptions, so any value that is returned is True.
        ''' </summary>
        Public Shared Function MoveFileToHistoryFolder(filename As String) As Boolean
            Dim result As Boolean = False

            Dim fileFullPath As String = IO.Path.GetFullPath(filename)
            Dim historyFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(filename), "history")
            Dim targetFile As String = IO.Path.Combine(historyFolder, IO.Path.GetFileNameWithoutExtension(filename) & Guid.NewGuid().ToString & IO.Path.GetExtension(filename))

            ' The history folder is created on first use.
            If Not IO.Directory.Exists(historyFolder) Then IO.Directory.CreateDirectory(historyFolder)

            If IO.File.Exists(targetFile) Then IO.File.Delete(targetFile)
            IO.File.Move(fileFullPath, targetFile)
            result = True

            Return result
        End Function

        ''' <summary>
        ''' Unknown supplier, add a new one
        ''' </summary>
        Public Shared Function AddArticleSupplier(supplierName As String, Optional parameterArray As String() = Nothing) As Integer
            'add new unknown supplier
            'str_parameter: UNB3=4522
            Dim s = IIf(parameterArray Is Nothing, "", Join(parameterArray, "&"))

            ' Entries are stored joined by "&", so {"UNB3=4522", "X=1"} becomes "UNB3=4522&X=1",
            ' and a missing array becomes "". This is the form ResolveArticleSupplierNumber
            ' searches.
            Dim q = "select id from object_property where str_name = 'article_supplier'"
            Dim articleSupplierId As Integer

            Using connection As New SqlConnection(dsn)
                connection.Open()

                Using command As New SqlCommand(q, connection)
                    articleSupplierId = command.ExecuteScalar()
                End Using

                ' int_no is the highest int_no under this property plus one: existing 1, 2 and 5
                ' give 6, and an empty set gives 1 through isnull.
                q = "insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon, str_xmldata) values (@int_property, (select isnull(max(int_no), 0) + 1 as int_no from object_value where int_property = @int_property), @str_name, @str_cssclass, @int_sort, @str_parameter, @str_access, @time_created, @str_icon, @str_xmldata); SELECT @@IDENTITY FROM object_value"

                Dim q2 As New SqlCommand(q, connection)
                With q2
                    .Parameters.AddWithValue("@int_property", articleSupplierId)
                    .Parameters.AddWithValue("@str_name", supplierName)
                    .Parameters.AddWithValue("@str_cssclass", "")
                    .Parameters.AddWithValue("@int_sort", 0)
                    .Parameters.AddWithValue("@str_parameter", s)
                    .Parameters.AddWithValue("@str_access", "")
                    .Parameters.AddWithValue("@time_created", Now())
                    .Parameters.AddWithValue("@str_icon", "")
                    .Parameters.AddWithValue("@str_xmldata", "")

                    ' This is the object_value row id, not the supplier number.
                    Dim id = .ExecuteScalar()

                    ' Returns the new int_no, the same kind of number ResolveArticleSupplierNumber
                    ' returns, so callers can treat both results alike.
                    Return New SqlCommand("select int_no from object_value where id = " & id, connection).ExecuteScalar
                End With
            End Using
        End Function

        ''' <summary>
        ''' Needs an open connection from the caller. It fills the project segments first, then
        ''' reads Exclude from the project, then inserts using the resulting fields.
        ''' </summary>
        Public Sub Insert(ByRef sqlConnection As SqlConnection)
            Dim q As String
            Dim c As SqlCommand

            SetProjectSegments()

            Using context As New MelroroContext(dsn)

                ' Matches on all three segments. If no project matches, Exclude keeps its current
                ' value.
                Dim projectViewRow = context.projectview _
                    .Where(Function(p) p.int_project0 = Project0 And p.int_project1 = Project1 And p.int_project2 = Project2) _
                    .FirstOrDefault()

                ' Only overwrites Exclude when both the row and its value exist.
                If Not IsNothing(projectViewRow?.int_edinote_exclude) Then Exclude = projectViewRow.int_edinote_exclude

            End Using

            q = "insert into edinote (int_company, str_suppliername, int_supplier, time_date, str_reference, str_ordermarking, str_ordernumber, time_created, int_status, int_workorder, int_project0, int_project1, int_project2, str_project, int_preinvoice, time_modified) values (@int_company, @str_suppliername, @int_supplier, @time_date, @str_reference, @str_ordermarking, @str_ordernumber, @time_created, @int_status, @int_workorder, @int_project0, @int_project1, @int_project2, @str_project, @int_preinvoice, @time_modified); select SCOPE_IDENTITY()"

            c = New SqlCommand(q, sqlConnection)
            c.Parameters.AddWithValue("@int_company", Company)
            c.Parameters.AddWithValue("@str_suppliername", Suppliername)
            c.Parameters.AddWithValue("@int_supplier", ArticleSupplierNumber)
            c.Parameters.AddWithValue("@time_date", [Date])
            c.Parameters.AddWithValue("@str_reference", OurRef)
            c.Parameters.AddWithValue("@str_ordermarking", OurMarking)
            c.Parameters.AddWithValue("@str_ordernumber", OrderNumber)
            ' The insert time is stamped here; the Created field is not used.
            c.Parameters.AddWithValue("@time_created", Now)
            c.Parameters.AddWithValue("@int_status", Status)
            c.Parameters.AddWithValue("@int_workorder", WorkorderId)
            c.Parameters.AddWithValue("@int_project0", Project0)
            c.Parameters.AddWithValue("@int_project1", Project1)
            c.Parameters.AddWithValue("@int_project2", Project2)
            ' str_project is derived from the same three segments that are stored separately.
            c.Parameters.AddWithValue("@str_project", getProjectString(Project0, Project1, Project2))
            c.Parameters.AddWithValue("@int_preinvoice", Preinvoice)
            c.Parameters.AddWithValue("@time_modified", Now)

            ' SCOPE_IDENTITY returns a decimal, which is converted to Integer here.
            Id = c.ExecuteScalar
        End Sub

        ''' <summary>
        ''' Two-stage search in OurMarking. First a workorder id among the digit runs, then a
        ''' project number among runs of digits and hyphens.
        ''' </summary>
        Private Sub SetProjectSegments()
            Try

                ' Splitting "AO 1234/56" on non-digits gives "", "", "", "1234" and "56". The
                ' first part isWorkorder accepts is used.
                Dim s = System.Text.RegularExpressions.Regex.Split(OurMarking, "[^\d]").FirstOrDefault(Function(part) isWorkorder(part))

                If Not IsNothing(s) Then

                    Dim validWorkorderStatus As New List(Of Integer)
                    validWorkorderStatus.Add(Enums.WorkorderStatus.New)
                    validWorkorderStatus.Add(Enums.WorkorderStatus.OnHold)
                    validWorkorderStatus.Add(Enums.WorkorderStatus.Ongoing)
                    validWorkorderStatus.Add(Enums.WorkorderStatus.Completed)

                    Using context As New MelroroContext(dsn)

                        ' Only workorders of the configured company are considered.
                        Dim workorder = context.workorderview _
                            .Where(Function(w) w.int_company = externalSyncConfig.Company And w.id = s) _
                            .FirstOrDefault()

                        If Not IsNothing(workorder) Then
                            ' WorkorderId is set only for the four listed statuses. Project
                            ' segments are copied in any case, and Exit Sub skips the project
                            ' search even when the status is not accepted.
                            If validWorkorderStatus.Contains(workorder.int_status.Value) Then WorkorderId = workorder.id
                            Project0 = workorder.int_project0
                            Project1 = workorder.int_project1
                            Project2 = workorder.int_project2
                            Exit Sub
                        End If
                    End Using
                End If

                'no valid workorder found, lookup projectId instead
                Dim s2 = System.Text.RegularExpressions.Regex.Split(OurMarking, "[^\d-]").FirstOrDefault(Function(part) isProject(part))

                ' Reached when no workorder matched. Hyphens are kept, so "Proj 12-3-4" yields the
                ' candidate "12-3-4", whose three segments are then extracted.
                If Not IsNothing(s2) Then
                    Project0 = getProjectSegments(s2, 0)
                    Project1 = getProjectSegments(s2, 1)
                    Project2 = getProjectSegments(s2, 2)
                Else
                    ' The project fields stay 0, and Insert still writes the header.
                    Log.Information(String.Format("Unable to find workorder/project for {0}", OurMarking))
                End If
            Catch e As Exception
                ' Errors are logged and swallowed, so Insert continues with whatever segments were
                ' set before the failure.
                Log.Error(e, String.Format("Error searching for workorder/project {0} - {1} - {2}", e.Message, e.InnerException?.Message, e.StackTrace))
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' One edinote line. Subclasses parse it either from split segment arrays or from an XML node.
    ''' </summary>
    Public MustInherit Class EdiRow
        Public Id As Integer
        ''' <summary>
        ''' Written as int_edinote, so it must hold the Id of an inserted header.
        ''' </summary>
        Public Head As Integer
        Public ArtNo As String = ""
        Public Description As String = ""
        Public Qty As Double = 0
        Public Unit As String = ""
        Public Pricebuy As Double = 0
        Public Exclude As Integer = 0
        ''' <summary>
        ''' Defaults to 1, unlike the other flags, which default to 0.
        ''' </summary>
        Public Nocost As Integer = 1
        Public Discount As Double = 0
        Public Summaryextra As Integer = 0
        Public Price As Double = 0
        Public Invoicequantity As Double = 0
        ''' <summary>
        ''' Both are stamped when the object is created, and Insert writes them as they are.
        ''' </summary>
        Public Created As DateTime = Now()
        Public Modified As DateTime = Now()

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Same as the header: Parser runs before the subclass's own field initializers.
        ''' </summary>
        Public Sub New(rowLines As List(Of String()))
            Parser(rowLines)
        End Sub

        Public Sub Parse(rowLines As List(Of String()))
            Parser(rowLines)
        End Sub

        Public Sub Parse(row As XmlNode)
            Parser(row)
        End Sub

        Public MustOverride Sub Parser(rowLines As List(Of String()))
        Public MustOverride Sub Parser(rowLines As XmlNode)

        Public Sub Insert(ByRef sqlConnection As SqlConnection)
            Dim q As String

            ' Overwritten with Qty on every insert, so any value set earlier is lost.
            Invoicequantity = Qty

            q = "insert into edinote_line (int_edinote, str_article_no, str_name, dec_quantity, dec_pricebuy, str_unit, int_exclude, int_nocost, dec_discount, int_summaryextra, dec_price, dec_invoicequantity, time_created, time_modified) values (@int_edinote, @str_article_no, @str_name, @dec_quantity, @dec_pricebuy, @str_unit, @int_exclude, @int_nocost, @dec_discount, @int_summaryextra, @dec_price, @dec_invoicequantity, @time_created, @time_modified); select scope_identity();"

            Dim c As New SqlCommand(q, sqlConnection)
            c.Parameters.AddWithValue("@int_edinote", Head)
            c.Parameters.AddWithValue("@str_article_no", ArtNo)
            c.Parameters.AddWithValue("@str_name", Description)
            c.Parameters.AddWithValue("@dec_quantity", Qty)
            c.Parameters.AddWithValue("@dec_pricebuy", Pricebuy)
            c.Parameters.AddWithValue("@str_unit", Unit)
            c.Parameters.AddWithValue("@int_exclude", Exclude)
            c.Parameters.AddWithValue("@int_nocost", Nocost)
            c.Parameters.AddWithValue("@dec_discount", Discount)
            c.Parameters.AddWithValue("@int_summaryextra", Summaryextra)
            c.Parameters.AddWithValue("@dec_price", Price)
            c.Parameters.AddWithValue("@dec_invoicequantity", Invoicequantity)
            c.Parameters.AddWithValue("@time_created", Created)
            c.Parameters.AddWithValue("@time_modified", Modified)

            ' Identity of the new edinote_line row.
            Id = c.ExecuteScalar
        End Sub
    End Class

    ''' <summary>
    ''' Requests a price update for the lines of an edi note
    ''' </summary>
    ''' <param name="int_edinote">Id of the edi note</param>
    ''' <param name="skipArticleUnitMatch">Passed on to the price update page, default 0</param>
    Public Sub UpdatePrices(int_edinote As Integer, Optional skipArticleUnitMatch As Integer = 0)
        ' For edinote 42 the request ends with "edinote_priceupdate.asp?int_edinote=42&hash=" plus
        ' system_hash and "&skipArticleUnitMatch=0".
        Try
            Dim url As String = system_base_full_url & String.Format("edinote_priceupdate.asp?int_edinote={0}&hash=", int_edinote) & system_hash & "&skipArticleUnitMatch=" & skipArticleUnitMatch
            Dim timeoutSeconds As Integer = 300
            ' Passes 300000, the 300 seconds in milliseconds.
            Dim resp As System.Net.HttpWebResponse = HttpRequest(url, timeoutSeconds * 1000)
            Dim receiveStream As IO.Stream = resp.GetResponseStream()
            Dim readStream As New IO.StreamReader(receiveStream, System.Text.Encoding.UTF8)
            ' The response body is never read, so only the request itself has an effect.
            resp.Close()
            readStream.Close()

        Catch e As Exception
            ' Failures are only logged, and the caller is not told the update failed.
            Log.Error(e, String.Format("Error on price update int_edinote = {0}, {1} - {2}", int_edinote, e.Message, e.InnerException?.Message))
        End Try
    End Sub


End Module
