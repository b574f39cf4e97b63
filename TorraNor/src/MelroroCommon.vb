Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Serilog
Imports ZalsaLio.Core.Types.DecryptedString
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.Core.Types.__SupplierInvoice

''' <summary>
''' The program's shared state and helpers. Callers name it MelroroCommon or RekylCommon; the
''' project imports RekylCommon as an alias of this module.
''' </summary>
Module MelroroCommon

    ' Database: the connection string from melroro.ini, the form's connection (conn) and the sync
    ' thread's (conn2 for readers, conn3 and conn4 for writes), with its current command and reader.
    Public dsn As String = ""
    Public dbname As String = ""
    Public conn, conn2, conn3, conn4 As SqlConnection
    Public query As SqlCommand
    Public rs2 As SqlDataReader
    Public connbl, connbl2, connBriljant, connBriljant2 As OleDbConnection

    ' The config the sync thread is running. externalSyncConfig is the same object.
    Public __global__externalSyncConfig As ExternalSyncConfig
    Public Property externalSyncConfig As ExternalSyncConfig
        Get
            Return __global__externalSyncConfig
        End Get
        Set(value As ExternalSyncConfig)
            __global__externalSyncConfig = value
        End Set
    End Property

    ' The external_sync row being handled; id is compared with Nothing after ExecuteScalar.
    Public id As Object
    Public int_attempts As Object
    Public syncStatus As Boolean
    Public sync_debug As Boolean
    Public open_visma_path As String = ""
    Public companyopencounter As Integer
    Public FileSerial As Integer
    Public TvingaFörfalloDatum As Integer

    ' System settings: the group from melroro.ini, the rest from meta_setting (ReadSystemConfiguration).
    Public zalsaLioVersion As String = "1.72"
    Public int_group As Integer
    Public systemid As String = ""
    Public system_name As String = ""
    Public system_hash As String = ""
    Public system_base_full_url As String = ""
    Public system_basepath_web As String = ""
    Public system_first_year As String = ""
    Public api_central As String = ""
    Public api_admin As String = ""
    Public default_article_category As Integer
    Public default_article_type As Integer
    Public customer_default_pricelist As String = ""
    Public filemanagerbasepath As String = ""
    Public adminEmailSystemManager As String = ""
    Public smtpserver As String = ""
    Public smtpserver_username As String = ""
    Public smtpserver_password As String = ""
    Public project_format_0_length As Integer
    Public project_format_1_length As Integer
    Public project_format_without_dash As Boolean
    Public report_max_workers As Integer = 1
    Public report_query_timeout As Integer = 300
    Public report_query_timeout_chat As Integer = 60
    Public report_result_path As String = ""
    ' The GPS server (ZalsaLio's rekylgpsserver): its port (0 leaves it off), its Zennoto export and its
    ' trip rules; the heading default rejects no trip.
    Public gps_port As Integer
    Public gps_exportcoords As Boolean
    Public gps_adjustmenttolerancemeters As Integer
    Public gps_addresscachecoordoffset As Decimal
    Public gps_maximumaverageheadingdeviation As Decimal = 180
    Public gps_minimumcoordinateradiusmeters As Decimal
    ' A field, since it is passed by reference to Interlocked and Volatile.
    Public activeWorkers As Integer

    Public Enum ReportJobStatus
        Requested = 0
        Active = 1
    End Enum

    ' Folders, each ending with "\".
    Public PROGRAM_FOLDER As String = AppDomain.CurrentDomain.BaseDirectory
    Public LOG_FOLDER As String = PROGRAM_FOLDER & "logs\"
    Public UPLOAD_FOLDER As String = PROGRAM_FOLDER & "upload\"
    Public DOWNLOAD_FOLDER As String = PROGRAM_FOLDER & "download\"
    Public TEMP_FOLDER As String = PROGRAM_FOLDER & "temp\"

    ''' <summary>
    ''' Reads melroro.ini as ZalsaLioContainer's EncryptedIniFileProvider does: the whole file is decrypted, line 1
    ''' is the connection string and line 2 the group.
    ''' </summary>
    Public Sub ReadMelroroIniFile()
        Dim lines = Regex.Split(New IniFileString(File.ReadAllText(PROGRAM_FOLDER & "melroro.ini", Encoding.Default)).DecryptedValue, Environment.NewLine)
        dsn = lines(0).Trim()
        int_group = CInt(lines(1).Trim())
    End Sub

    ''' <summary>
    ''' Opens conn on dsn unless it is open; a failure is logged and the closed connection returned.
    ''' </summary>
    Public Function EnsureDbConnection() As SqlConnection
        If conn Is Nothing Then conn = New SqlConnection(dsn)
        If conn.State <> ConnectionState.Open Then
            Try
                conn.Open()
            Catch ex As Exception
                Log.Error(ex, "Could not open the database: " & ex.Message)
            End Try
        End If
        Return conn
    End Function

    ''' <summary>
    ''' Fills the system settings from meta_setting (property names as the fields), and system_hash
    ''' from the "system" user as ZalsaLioInfrastructure's SystemConfigurationRepository does.
    ''' </summary>
    Public Sub ReadSystemConfiguration(ByVal connection As SqlConnection)
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New SqlCommand("select str_property, str_value from meta_setting", connection), reader = cmd.ExecuteReader()
            While reader.Read()
                If Not reader.IsDBNull(0) Then settings(reader.GetString(0)) = If(reader.IsDBNull(1), "", reader.GetString(1))
            End While
        End Using
        Dim setting = Function(name As String, fallback As String) If(settings.ContainsKey(name), settings(name), fallback)
        systemid = setting("systemid", "")
        system_name = setting("system_name", "")
        system_base_full_url = setting("system_base_full_url", "")
        system_basepath_web = setting("system_basepath_web", "")
        system_first_year = setting("system_first_year", "")
        ' The same fallbacks as ZalsaLioContainer's SystemConfigurationProvider.
        api_central = setting("api_central", "https://central.example/")
        api_admin = setting("api_admin", "https://admin2.example/")
        default_article_category = Val(setting("default_article_category", "0"))
        default_article_type = Val(setting("default_article_type", "0"))
        customer_default_pricelist = setting("customer_default_pricelist", "")
        filemanagerbasepath = setting("filemanagerbasepath", "")
        adminEmailSystemManager = setting("adminEmailSystemManager", "")
        smtpserver = setting("smtpserver", "")
        smtpserver_username = setting("smtpserver_username", "")
        smtpserver_password = setting("smtpserver_password", "")
        project_format_0_length = Val(setting("project_format_0_length", "0"))
        project_format_1_length = Val(setting("project_format_1_length", "0"))
        project_format_without_dash = LCase(setting("project_format_without_dash", "")) = "true" OrElse setting("project_format_without_dash", "") = "1"
        report_max_workers = Val(setting("report_max_workers", report_max_workers))
        report_query_timeout = Val(setting("report_query_timeout", report_query_timeout))
        report_query_timeout_chat = Val(setting("report_query_timeout_chat", report_query_timeout_chat))
        report_result_path = setting("report_result_path", report_result_path)
        sync_debug = setting("sync_debug", "0") = "1"
        gps_port = Val(setting("gps_port", "0"))
        gps_exportcoords = setting("gps_exportcoords", "0") = "1"
        gps_adjustmenttolerancemeters = Val(setting("gps_adjustmenttolerancemeters", "0"))
        gps_addresscachecoordoffset = Val(setting("gps_addresscachecoordoffset", "0"))
        gps_maximumaverageheadingdeviation = Val(setting("gps_maximumaverageheadingdeviation", "180"))
        gps_minimumcoordinateradiusmeters = Val(setting("gps_minimumcoordinateradiusmeters", "0"))
        Using cmd As New SqlCommand("select top 1 str_quicklogin_hash from salesman where str_username = @name", connection)
            cmd.Parameters.AddWithValue("@name", "system")
            system_hash = If(TryCast(cmd.ExecuteScalar(), String), "")
        End Using
    End Sub

    ''' <summary>
    ''' Starts ZalsaLio's GPS server with the gps_* settings: its accept loop and its trip summariser, each
    ''' on a thread of its own in the given culture. The caller stops it with StopServer.
    ''' </summary>
    Public Function StartGpsServer(ByVal culture As CultureInfo) As ZalsaLio.rekylgpsserver
        Dim server As New ZalsaLio.rekylgpsserver(dsn, systemid, gps_port, adminEmailSystemManager, smtpserver, smtpserver_username, smtpserver_password, gps_exportcoords, gps_adjustmenttolerancemeters, gps_addresscachecoordoffset, gps_maximumaverageheadingdeviation, gps_minimumcoordinateradiusmeters)
        For Each loopBody In New ThreadStart() {AddressOf server.GPSServer, AddressOf server.AddressLookup}
            Dim gpsThread As New Thread(loopBody) With {
                .CurrentCulture = culture,
                .CurrentUICulture = culture,
                .IsBackground = True
            }
            gpsThread.Start()
        Next
        Log.Information("Started GPS server")
        Return server
    End Function

    ''' <summary>
    ''' Sets the group's configs that were left working (int_activity 1) by a stopped run back to idle.
    ''' </summary>
    Public Sub ResetSyncStatusesInGroup(ByVal connection As SqlConnection, ByVal group As Integer)
        Using cmd As New SqlCommand("update external_sync_config set int_activity = 0 where int_group = @group and int_activity = 1", connection)
            cmd.Parameters.AddWithValue("@group", group)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Logs to LOG_FOLDER\startup.log until the host's logger replaces it.
    ''' </summary>
    Public Function CreateStartupLogger() As ILogger
        Return New LoggerConfiguration().WriteTo.File(LOG_FOLDER & "startup.log").CreateLogger()
    End Function

    Public Sub AddCentralSecret(ByVal headers As WebHeaderCollection)
        ZalsaLio.Container.CentralSecret.AddTo(headers)
    End Sub

    ''' <summary>
    ''' Logs the error and stores it on the config's external_sync_config row (as ZalsaLioInfrastructure's SetError).
    ''' The config is a sync config or an external_sync_config entity: both have an Id.
    ''' </summary>
    Public Sub HandleSynkException(ByVal config As Object, ByVal message As String)
        Log.Error("Sync error on external_sync_config {id}: {message}", config?.Id, message)
        If config Is Nothing Then Return
        Using connection As New SqlConnection(dsn), cmd As New SqlCommand("update external_sync_config set str_syncerror = @error where id = @id", connection)
            cmd.Parameters.AddWithValue("@error", Left(message & "", 400))
            cmd.Parameters.AddWithValue("@id", config.Id)
            connection.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' SQL that counts one more attempt on an external_sync row and stamps time_executed, from
    ''' which the retry schedule counts.
    ''' </summary>
    Public Function IncrementSyncAttemptsSql(ByVal syncId As Object) As String
        Return "update external_sync set int_attempts = isnull(int_attempts, 0) + 1, time_executed = getdate() where id = " & toSQLint(syncId)
    End Function

    ''' <summary>The SQL-literal helpers are ZalsaLio's (the GPS server uses them too).</summary>
    Public Function toSQLstr(ByVal value As Object) As String
        Return Global.ZalsaLio.MelroroCommon.toSQLstr(value)
    End Function

    Public Function toSQLint(ByVal value As Object) As String
        Return Global.ZalsaLio.MelroroCommon.toSQLint(value)
    End Function

    Public Function toSQLdec(ByVal value As Object) As String
        Return Global.ZalsaLio.MelroroCommon.toSQLdec(value)
    End Function

    ''' <summary>
    ''' ZalsaLio's rekylgpsserver holds these helpers (the GPS server uses them too); the modules call them
    ''' unqualified through this module. insertvalues takes "%%field%%" by default.
    ''' </summary>
    Public Function nodeContent(ByVal content, ByVal nodepath, Optional ByVal returnvalueontagnotfound = Chr(0))
        Return Global.ZalsaLio.rekylgpsserver.nodeContent(content, nodepath, returnvalueontagnotfound)
    End Function

    Public Function HttpRequest(url As String, timeOut As Integer) As HttpWebResponse
        Return Global.ZalsaLio.rekylgpsserver.HttpRequest(url, timeOut)
    End Function

    Public Function insertvalues(indata, indatars, Optional token = "%%")
        Return Global.ZalsaLio.rekylgpsserver.insertvalues(indata, indatars, token)
    End Function

    ''' <summary>
    ''' Segment 0, 1 or 2 of a project number, read by the project_format settings as ZalsaLioCoreSharedKernel's
    ''' ProjectSegmentsParser does (a segment of length 0 is not in the text and gives 0).
    ''' </summary>
    Public Function getProjectSegments(ByVal project As Object, ByVal segment As Integer) As Integer
        Dim text As String = If(IsDBNull(project), "", CStr(project & ""))
        Dim lengths = {project_format_0_length, project_format_1_length}
        Dim parts As New List(Of String)
        If project_format_without_dash Then
            If text.Length < lengths(0) + lengths(1) + 1 Then Return 0
            parts.AddRange({text.Substring(0, lengths(0)), text.Substring(lengths(0), lengths(1)), text.Substring(lengths(0) + lengths(1))})
        Else
            Dim split = text.Split("-"c)
            Dim index As Integer = 0
            For i = 0 To 2
                If i < 2 AndAlso lengths(i) = 0 Then
                    parts.Add("")
                Else
                    parts.Add(If(index < split.Length, split(index), ""))
                    index += 1
                End If
            Next
        End If
        Return CInt(toSQLint(parts(segment)))
    End Function

    ''' <summary>
    ''' A project number from its segments, as ZalsaLioEntityFramework's ProjectString.Generate: "" when segment 0 is
    ''' 0, else dashed, or without dashes with segments 0 and 1 padded to their lengths.
    ''' </summary>
    Public Function getProjectString(ByVal project0 As Object, ByVal project1 As Object, ByVal project2 As Object) As String
        Dim segments = {toSQLint(project0), toSQLint(project1), toSQLint(project2)}
        If segments(0) = "0" Then Return ""
        If Not project_format_without_dash Then Return String.Join("-", segments)
        Dim p0 = segments(0).PadLeft(project_format_0_length, "0"c), p1 = segments(1).PadLeft(project_format_1_length, "0"c)
        Return p0.Substring(p0.Length - project_format_0_length) & p1.Substring(p1.Length - project_format_1_length) & segments(2)
    End Function

    ''' <summary>Reads the local-currency settings; on failure logs it and conversion is off.</summary>
    Public Function getSupplierinvoiceLocalCurrencySettings(ByVal connectionString As String, ByVal purpose As String) As SupplierInvoiceLocalCurrencySettings
        Try
            Using connection As New SqlConnection(connectionString), cmd As New SqlCommand(ImportedSupplierInvoiceLocalCurrency.SettingsSql, connection)
                connection.Open()
                Using reader = cmd.ExecuteReader()
                    If reader.Read() Then Return New SupplierInvoiceLocalCurrencySettings(CInt(reader("Enabled")) = 1, CStr(reader("LocalCurrency")))
                End Using
            End Using
        Catch ex As Exception
            Log.Error(ex, "{purpose}: could not read the local currency settings", purpose)
        End Try
        Return SupplierInvoiceLocalCurrencySettings.Off
    End Function

    ''' <summary>Converts a supplier invoice to local currency with the rate (as ZalsaLioInfrastructure's SetLocalSum).</summary>
    Public Sub setSupplierinvoiceLocalSum(ByVal connection As SqlConnection, ByVal supplierinvoiceId As Integer, ByVal rate As Decimal)
        Using cmd As New SqlCommand("exec dbo.setSupplierinvoiceLocalSum @int_supplierinvoice, @dec_rate", connection)
            cmd.Parameters.Add("@int_supplierinvoice", SqlDbType.Int).Value = supplierinvoiceId
            cmd.Parameters.Add(New SqlParameter("@dec_rate", SqlDbType.Decimal) With {.Precision = 19, .Scale = 10, .Value = rate})
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Like SQL's isnull: the value, or the default when it is Nothing or DBNull.</summary>
    Public Function isnull(ByVal value As Object, ByVal defaultValue As Object) As Object
        Return If(value Is Nothing OrElse IsDBNull(value), defaultValue, value)
    End Function

    ''' <summary>IIf under the name the BL export uses.</summary>
    Public Function inlineIf(ByVal condition As Boolean, ByVal truePart As Object, ByVal falsePart As Object) As Object
        Return If(condition, truePart, falsePart)
    End Function

    ''' <summary>How many times text holds part.</summary>
    Public Function occurrences(ByVal text As Object, ByVal part As String) As Integer
        Dim s As String = If(IsDBNull(text), "", CStr(text & ""))
        Return If(s = "", 0, (s.Length - s.Replace(part, "").Length) \ part.Length)
    End Function

    ''' <summary>The value for key, or the default when the dictionary has none.</summary>
    Public Function valueIfContainsKey(ByVal values As Dictionary(Of String, String), ByVal key As String, ByVal defaultValue As String) As String
        Return If(values.ContainsKey(key), values(key), defaultValue)
    End Function

    ''' <summary>The value of key in a query string such as "a=1&amp;deduvalue=5", else "".</summary>
    Public Function querystringValue(ByVal querystring As Object, ByVal key As String) As String
        Return If(Web.HttpUtility.ParseQueryString(If(IsDBNull(querystring), "", CStr(querystring & "")))(key), "")
    End Function

    ''' <summary>Only the digits of a text.</summary>
    Public Function numbers(ByVal text As Object) As String
        Return Regex.Replace(If(IsDBNull(text), "", CStr(text & "")), "[^\d]", "")
    End Function

    ''' <summary>"20240131" or "240131" as "2024-01-31"; other text unchanged.</summary>
    Public Function addDateDashes(ByVal text As Object) As String
        Dim s As String = numbers(text)
        If s.Length = 6 Then s = "20" & s
        If s.Length <> 8 Then Return CStr(text & "")
        Return s.Substring(0, 4) & "-" & s.Substring(4, 2) & "-" & s.Substring(6, 2)
    End Function

    ''' <summary>
    ''' Whether text is a date; the date goes to result as yyyy-MM-dd ("" when it is none).
    ''' </summary>
    Public Function validDate(ByVal text As Object, Optional ByRef result As String = "") As Boolean
        Dim d As Date
        result = ""
        If Not Date.TryParse(addDateDashes(text), d) Then Return False
        result = d.ToString("yyyy-MM-dd")
        Return True
    End Function

    ''' <summary>An amount such as "1 234,50" or "1,234.50 kr" as a decimal; 0 when there is none.</summary>
    Public Function moneyToDecimal(ByVal text As Object) As Decimal
        Dim s As String = Regex.Replace(If(IsDBNull(text), "", CStr(text & "")), "[^\d,.\-]", "")
        Dim mark = Math.Max(s.LastIndexOf(","c), s.LastIndexOf("."c))
        ' The last "," or "." followed by one or two digits is the decimal mark; others group digits.
        If mark >= 0 AndAlso s.Length - mark - 1 <= 2 Then s = s.Substring(0, mark).Replace(",", "").Replace(".", "") & "." & s.Substring(mark + 1) Else s = s.Replace(",", "").Replace(".", "")
        Dim value As Decimal
        Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, value)
        Return value
    End Function

    ''' <summary>Whether the text passes the Luhn (mod 10) check.</summary>
    Public Function luhn10(ByVal text As Object) As Boolean
        Dim s As String = numbers(text)
        If s = "" Then Return False
        Dim sum As Integer = 0
        For i = 0 To s.Length - 1
            Dim digit = AscW(s(s.Length - 1 - i)) - 48
            If i Mod 2 = 1 Then digit = If(digit * 2 > 9, digit * 2 - 9, digit * 2)
            sum += digit
        Next
        Return sum Mod 10 = 0
    End Function

    ''' <summary>Keeps a regex match as a candidate when its digits pass the Luhn check.</summary>
    Public Function luhn10filter(ByVal candidate As Match) As Boolean
        Return luhn10(candidate.Value)
    End Function

    ''' <summary>Whether text is a workorder number: digits only.</summary>
    Public Function isWorkorder(ByVal text As String) As Boolean
        Return text <> "" AndAlso Regex.IsMatch(text, "^\d+$")
    End Function

    ''' <summary>Whether text is a project number that gives a segment 0.</summary>
    Public Function isProject(ByVal text As String) As Boolean
        Return text <> "" AndAlso Regex.IsMatch(text, "^[\d-]+$") AndAlso getProjectSegments(text, 0) <> 0
    End Function

    ''' <summary>Text without its HTML tags.</summary>
    Public Function StripTags(ByVal html As Object) As String
        Return Regex.Replace(If(IsDBNull(html), "", CStr(html & "")), "<[^>]*>", "")
    End Function

    Public Function toHTML(ByVal text As String) As String
        Return Web.HttpUtility.HtmlEncode(text)
    End Function

    Public Function fromHTML(ByVal text As Object) As String
        Return Web.HttpUtility.HtmlDecode(If(IsDBNull(text), "", CStr(text & "")))
    End Function

    ''' <summary>
    ''' XML elements with the text between their tags escaped (&amp; that starts no entity, &lt;, &gt;); the tags
    ''' stay, nested ones too. A tag is one whose element is opened and closed in the text, so "&lt;x&gt;" alone is text.
    ''' </summary>
    Public Function EscapeXmlContent(ByVal text As String) As String
        text &= ""
        Dim parts = Regex.Split(text, "(</?[A-Za-z_][\w.:-]*(?:\s[^<>]*)?/?>)")
        Dim isTag = Function(part As String) part.EndsWith("/>") OrElse text.Contains("</" & Regex.Match(part, "[\w.:-]+").Value & ">")
        Return String.Concat(parts.Select(Function(part, i) If(i Mod 2 = 1 AndAlso isTag(part), part, Regex.Replace(part, "&(?!#?\w+;)", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;"))))
    End Function

    ''' <summary>A report field: tabs and line breaks as spaces, so each row stays on one line.</summary>
    Public Function encode(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Regex.Replace(CStr(value), "[\t\r\n]", " ")
    End Function

    ''' <summary>An SQL condition: field is a salesman with the named access.</summary>
    Public Function salesmanAccessSQL(ByVal field As String, ByVal access As String) As String
        Return field & " in (select int_salesman from view_salesman_access where str_access_name = '" & toSQLstr(access) & "')"
    End Function

    ''' <summary>
    ''' A random password of the given numbers of lower case letters, upper case letters, digits and
    ''' signs, in random order.
    ''' </summary>
    Public Function generatePassword(ByVal lower As Integer, ByVal upper As Integer, ByVal digits As Integer, ByVal signs As Integer) As String
        Dim sets = {"abcdefghijklmnopqrstuvwxyz", "ABCDEFGHIJKLMNOPQRSTUVWXYZ", "0123456789", "-_.!*"}
        Dim counts = {lower, upper, digits, signs}
        Dim chars As New List(Of Char)
        Using rng = System.Security.Cryptography.RandomNumberGenerator.Create()
            Dim buffer(3) As Byte
            Dim rnd = Function(n As Integer)
                          rng.GetBytes(buffer)
                          Return CInt(BitConverter.ToUInt32(buffer, 0) Mod CUInt(n))
                      End Function
            For i = 0 To 3
                For j = 1 To counts(i)
                    chars.Insert(rnd(chars.Count + 1), sets(i)(rnd(sets(i).Length)))
                Next
            Next
        End Using
        Return New String(chars.ToArray())
    End Function

    ''' <summary>Left-aligns text in a fixed-width field, cut to the width.</summary>
    Public Function pad(ByVal text As Object, ByVal width As Integer) As String
        Return Left(If(IsDBNull(text), "", CStr(text & "")), width).PadRight(width)
    End Function

    ''' <summary>An amount in öre (two implied decimals), right-aligned and zero-filled to width.</summary>
    Public Function padcurrency(ByVal amount As Object, ByVal width As Integer) As String
        Dim ore = CLng(Math.Round(CDec(toSQLdec(amount)) * 100))
        Return If(ore < 0, "-" & Math.Abs(ore).ToString().PadLeft(width - 1, "0"c), ore.ToString().PadLeft(width, "0"c))
    End Function

    Public Sub logWebRequest(ByVal response As String, ByVal configId As Object)
        Log.Information("Web request for external_sync_config {id}: {response}", configId, response)
    End Sub

    Public Sub logNoNewline(ByVal text As String)
        Console.Write(text)
    End Sub

    ''' <summary>Uploads bytes, or the file at the path given; returns the server's status description.</summary>
    Public Function FTPUpload(ByVal content As Object, ByVal url As String, ByVal credential As NetworkCredential) As String
        Dim request = CType(WebRequest.Create(url), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.UploadFile
        request.Credentials = credential
        Dim bytes As Byte() = If(TypeOf content Is Byte(), content, IO.File.ReadAllBytes(CStr(content)))
        Using stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
        End Using
        Using response = CType(request.GetResponse(), FtpWebResponse)
            Return response.StatusDescription
        End Using
    End Function

    ''' <summary>Renames (moves) the file at url to the path newName; returns the status description.</summary>
    Public Function FTPRename(ByVal newName As String, ByVal url As String, ByVal credential As NetworkCredential) As String
        Dim request = CType(WebRequest.Create(url), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.Rename
        request.RenameTo = newName
        request.Credentials = credential
        Using response = CType(request.GetResponse(), FtpWebResponse)
            Return response.StatusDescription
        End Using
    End Function

    Public Function FTPFileExists(ByVal url As String, ByVal credential As NetworkCredential) As Boolean
        Dim request = CType(WebRequest.Create(url), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.GetFileSize
        request.Credentials = credential
        Try
            request.GetResponse().Close()
            Return True
        Catch ex As WebException When TryCast(ex.Response, FtpWebResponse)?.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable
            Return False
        End Try
    End Function

    Public Sub FTPDelete(ByVal url As String, ByVal credential As NetworkCredential)
        Dim request = CType(WebRequest.Create(url), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.DeleteFile
        request.Credentials = credential
        request.GetResponse().Close()
    End Sub

End Module
