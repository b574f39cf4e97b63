' Moves project data between this system and a remote FTP server as XML files. Outbound records
' are serialized into TEMP_FOLDER by the ToXmlFile methods, using serializers cached by
' CreateSerializer. GetFilesToExport picks those files up and ExportSymbrioFile uploads each one,
' then renames it to ".done" so RemoveOldExportFiles can purge it an hour later. Inbound, the FTP
' import functions list a remote directory and have DownloadFile copy each entry into TEMP_FOLDER,
' recording failures on the passed sync configuration row.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Serialization
Imports ZalsaLio.Data
Imports ZalsaLio.Data.Models
Imports Serilog

Partial Public Module SymbrioIntegration
#Region "Members"
#End Region

#Region "Events"
  ''' <summary>
  ''' Event payload identifying which company and resource type an import concerns.
  ''' </summary>
  Public Class SymbrioImportEventArgs : Inherits EventArgs
    Public Property Company() As Integer
    Public Property ResourceType() As Integer
  End Class

  ''' <summary>
  ''' Event payload identifying which company and resource type an export concerns.
  ''' </summary>
  Public Class SymbrioExportEventArgs : Inherits EventArgs
    Public Property Company() As Integer
    Public Property ResourceType() As Integer
  End Class
#End Region

#Region "Subs/Functions"

  ''' <summary>
  ''' Deletes uploaded files by age, judged from their creation time. For example, a ".done" file
  ''' created 90 minutes ago is removed, while one created 30 minutes ago is kept until a later
  ''' call.
  ''' </summary>
  Private Sub RemoveOldExportFiles()
    For Each l_file In Directory.GetFiles(TEMP_FOLDER, "*.done")
      Dim l_info As FileInfo = New FileInfo(l_file)
      If l_info.CreationTime < DateTime.Now.AddHours(-1) Then
        File.Delete(l_file)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Reads time_sync for the configured company and resource type 164. If several rows match, the
  ''' last non-null value read wins. With no row, or only nulls, the function returns the default
  ''' DateTime (01/01/0001).
  ''' </summary>
  Private Function GetMainProjectTimeSync() As DateTime
    Using l_conn As New SqlClient.SqlConnection(dsn)
      l_conn.Open()
      Dim l_command As New SqlClient.SqlCommand("select time_sync from external_sync_config where int_company = " & toSQLint(__global__externalSyncConfig.Company) & " and int_resourcetype = " & 164, l_conn)
      Dim l_reader As SqlClient.SqlDataReader = l_command.ExecuteReader
      While l_reader.Read()
        If Not IsDBNull(l_reader("time_sync")) Then GetMainProjectTimeSync = CDate(l_reader("time_sync"))
      End While
    End Using
  End Function

  ''' <summary>
  ''' Accepts only a bare file name. Empty, ".", "..", names with invalid characters and names with
  ''' any directory part all fail. This keeps a remote listing entry such as "../x.xml" from
  ''' resolving outside TEMP_FOLDER when it is appended to that path.
  ''' </summary>
  Private Function IsPlainFileName(name As String) As Boolean
    If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." Then Return False
    If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
    Return Path.GetFileName(name) = name
  End Function

  ''' <summary>
  ''' The pattern "*abc*.xml" for uniqueString "abc" matches "order_abc_1.xml". Files already
  ''' renamed to ".xml.done" no longer end in ".xml", so they are not selected again.
  ''' </summary>
  Private Function GetFilesToExport(uniqueString As String) As String()
    Return Directory.GetFiles(TEMP_FOLDER, "*" & uniqueString & "*.xml")
  End Function

  Public Sub ExportSymbrioFile(fileNameFullPath As String, uri As String, username As String, password As String, Optional targetFolder As String = "")
    Log.Information("Exporting file " & fileNameFullPath & " to " & uri & "/" & targetFolder & "/" & Path.GetFileName(fileNameFullPath))
    Dim l_ftp As FtpWebRequest = FtpWebRequest.Create(uri & "/" & targetFolder & "/" & Path.GetFileName(fileNameFullPath))
    l_ftp.Method = WebRequestMethods.Ftp.UploadFile
    l_ftp.Credentials = New NetworkCredential(username, password)
    Dim l_fileContents As Byte()

    ' The file is read as text and re-encoded as UTF-8, so the uploaded bytes are UTF-8 whatever
    ' encoding the reader detected.
    Using l_sourceStream As New StreamReader(fileNameFullPath)
      l_fileContents = Encoding.UTF8.GetBytes(l_sourceStream.ReadToEnd())
    End Using

    ' ContentLength is the byte count of the encoded content, not the character count of the text.
    l_ftp.ContentLength = l_fileContents.Length
    Using l_requestStream As Stream = l_ftp.GetRequestStream
      l_requestStream.Write(l_fileContents, 0, l_fileContents.Length)
    End Using

    Dim l_response As FtpWebResponse = l_ftp.GetResponse
    l_response.Close()
    System.Threading.Thread.Sleep(100)
    ' The ".done" suffix takes the file out of GetFilesToExport and makes it a candidate for
    ' RemoveOldExportFiles.
    File.Move(fileNameFullPath, fileNameFullPath & ".done")
  End Sub

  ''' <summary>
  ''' Local variant that returns the full paths of every file in folder\type; nothing is downloaded.
  ''' </summary>
  Public Function ImportSymbrioFiles(type As String, folder As String) As List(Of String)
    Return Directory.GetFiles(Path.Combine(folder, type)).ToList
  End Function

  ''' <summary>
  ''' Lists uri/Outgoing/type/, downloads each accepted entry into TEMP_FOLDER and returns the local
  ''' paths. The returned list holds only files that downloaded completely.
  ''' </summary>
  Public Function ImportSymbrioFiles(type As String, uri As String, username As String, password As String, syncConfig As external_sync_config) As List(Of String)
    Dim request As FtpWebRequest = WebRequest.Create(uri & "/Outgoing/" & type & "/")
    request.Method = WebRequestMethods.Ftp.ListDirectory
    request.Credentials = New NetworkCredential(username, password)
    ' A value of 7200000 ms allows up to two hours for a stream read or write.
    request.ReadWriteTimeout = 7200000
    request.UsePassive = True
    request.KeepAlive = False
    Dim filesToDownload As New List(Of String)
    Dim response As FtpWebResponse = Nothing
    Dim responseStream As Stream = Nothing
    Dim reader As StreamReader = Nothing
    Try
      response = request.GetResponse()
      responseStream = response.GetResponseStream()
      reader = New StreamReader(responseStream)
      ' ListDirectory returns one name per line; ReadLine returns Nothing after the last one,
      ' which ends the loop.
      Dim name As String = reader.ReadLine()

      While name IsNot Nothing
        If Not IsPlainFileName(name) Then
          Log.Warning($"Skipping listed entry with unexpected name: {name}")
          name = reader.ReadLine()
          Continue While
        End If

        ' TEMP_FOLDER is concatenated directly with the name, so it must end with a path
        ' separator. Any earlier copy is removed before the download.
        If File.Exists(TEMP_FOLDER & name) Then
          File.Delete(TEMP_FOLDER & name)
        End If

        DownloadFile(uri & "/Outgoing/" & type & "/" & name, TEMP_FOLDER & name, username, password)
        filesToDownload.Add(TEMP_FOLDER & name)
        name = reader.ReadLine()
      End While
    Catch ex As WebException
      _importSymbrioFilesErrorCount += 1
      Dim message As String = String.Format("Error getting response: {0} {1} {2} {3} {4}", ex.Response, ex.Status, ex.Message, ex.InnerException?.Message, ex.StackTrace)
      Log.Error(ex, message)
      Log.Information($"ImportSymbrioFiles Error Count: {_importSymbrioFilesErrorCount}")

      Using l_context As New Models.RekylContext(dsn)
        ' The entity passed in is attached to a fresh context, so the change to str_syncerror is
        ' saved as an update to that existing row.
        syncConfig = l_context.external_sync_config.Attach(syncConfig)
        syncConfig.str_syncerror = message
        l_context.SaveChanges()
      End Using

      Throw
    Catch ex As Exception
      _importSymbrioFilesErrorCount += 1
      Dim message As String = $"Error on ImportSymbrioFiles with type = {type}, uri = {uri}: {ex.Message} {ex.InnerException?.Message} {ex.StackTrace}"
      Log.Error(ex, message)
      Log.Information($"ImportSymbrioFiles Error Count: {_importSymbrioFilesErrorCount}")

      Using l_context As New Models.RekylContext(dsn)
        syncConfig = l_context.external_sync_config.Attach(syncConfig)
        syncConfig.str_syncerror = message
        l_context.SaveChanges()
      End Using
    Finally

      ' Runs on success and on both failure paths. The reader and response may still be Nothing if
      ' GetResponse itself failed.
      If reader IsNot Nothing Then
        reader.Close()
      End If

      If response IsNot Nothing Then
        response.Close()
      End If
    End Try

    Return filesToDownload
  End Function

  ''' <summary>
  ''' Same flow as the FTP overload, but folder is appended directly after uri with no separator, so
  ''' it must carry its own leading "/".
  ''' </summary>
  Public Function ImportSymbrioFilesFromFolder(uri As String, folder As String, username As String, password As String, syncConfig As external_sync_config) As List(Of String)
    Dim request As FtpWebRequest = WebRequest.Create(uri & folder & "/")
    request.Method = WebRequestMethods.Ftp.ListDirectory
    request.Credentials = New NetworkCredential(username, password)
    request.ReadWriteTimeout = 7200000
    request.UsePassive = True
    Dim filesToDownload As New List(Of String)
    Dim response As FtpWebResponse = Nothing
    Dim responseStream As Stream = Nothing
    Dim reader As StreamReader = Nothing
    Try
      response = request.GetResponse()
      responseStream = response.GetResponseStream()
      reader = New StreamReader(responseStream)
      Dim name As String = reader.ReadLine()

      While name IsNot Nothing
        If Not IsPlainFileName(name) Then
          Log.Warning($"Skipping listed entry with unexpected name: {name}")
          name = reader.ReadLine()
          Continue While
        End If

        If File.Exists(TEMP_FOLDER & name) Then
          File.Delete(TEMP_FOLDER & name)
        End If

        DownloadFile(uri & folder & "/" & name, TEMP_FOLDER & name, username, password)
        filesToDownload.Add(TEMP_FOLDER & name)
        name = reader.ReadLine()
      End While

      reader.Close()
      response.Close()
    Catch ex As WebException
      _importSymbrioFilesErrorCount += 1
      Dim message As String = $"Error getting response: {ex.Response} {ex.Status} {ex.Message} {ex.InnerException?.Message} {ex.StackTrace}"
      Log.Error(ex, message)
      Log.Information($"ImportSymbrioFiles Error Count: {_importSymbrioFilesErrorCount}")

      Using l_context As New Models.RekylContext(dsn)
        syncConfig = l_context.external_sync_config.Attach(syncConfig)
        syncConfig.str_syncerror = message
        l_context.SaveChanges()
      End Using
      Throw
    Catch ex As Exception
      _importSymbrioFilesErrorCount += 1
      Dim message As String = $"Error on ImportSymbrioFiles, uri = {uri}{folder}: {ex.Message} {ex.InnerException?.Message} {ex.StackTrace}"
      Log.Error(ex, message)
      Log.Information($"ImportSymbrioFiles Error Count: {_importSymbrioFilesErrorCount}")

      Using l_context As New Models.RekylContext(dsn)
        syncConfig = l_context.external_sync_config.Attach(syncConfig)
        syncConfig.str_syncerror = message
        l_context.SaveChanges()
      End Using
    Finally

      If reader IsNot Nothing Then
        reader.Close()
      End If

      If response IsNot Nothing Then
        response.Close()
      End If
    End Try

    Return filesToDownload
  End Function

  ''' <summary>
  ''' Streams one remote file to savePath; File.Create truncates any existing file there. Failures
  ''' are counted, logged and rethrown wrapped in a new Exception whose inner exception is the
  ''' original.
  ''' </summary>
  Private Function DownloadFile(uri As String, savePath As String, username As String, password As String)
    Dim request As FtpWebRequest = WebRequest.Create(uri)
    request.Method = WebRequestMethods.Ftp.DownloadFile
    request.Credentials = New NetworkCredential(username, password)
    request.ReadWriteTimeout = 7200000
    request.UsePassive = True
    request.KeepAlive = False
    Dim response As FtpWebResponse = Nothing
    Dim responseStream As Stream = Nothing
    Log.Information($"Downloading file: {uri}")

    Try
      response = request.GetResponse()
      responseStream = response.GetResponseStream()

      Using fileStream As FileStream = File.Create(savePath)
        responseStream.CopyTo(fileStream)
      End Using
    Catch ex As Exception
      _downloadFileErrorCount += 1
      Log.Error(ex, $"DownloadFile Error: {ex.Message}")
      Log.Information($"DownloadFile Error Count: {_downloadFileErrorCount}")
      Throw New Exception(ex.Message, ex)
    Finally

      If response IsNot Nothing Then
        response.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Deletes a single remote file at uri/Outgoing/folder/file. It returns the server's status
  ''' description text rather than a success flag.
  ''' </summary>
  Public Function RemoveSymbrioFiles(folder As String, file As String, uri As String, username As String, password As String)
    Dim request As FtpWebRequest = WebRequest.Create(uri & "/" & "Outgoing/" & folder & "/" & file)
    request.Method = WebRequestMethods.Ftp.DeleteFile
    request.Credentials = New NetworkCredential(username, password)
    Dim response As FtpWebResponse = request.GetResponse()
    Dim returnCode As String = response.StatusDescription
    response.Close()
    Return returnCode
  End Function

#End Region


  ''' <summary>
  ''' Returns a serializer whose root element name and namespace are overridden for the given type.
  ''' The key joins all three inputs: ns "urn:a", type X and root "R" give
  ''' "urn:a|&lt;assembly-qualified name of X&gt;|R". Caching matters because a serializer built
  ''' with XmlAttributeOverrides generates a new assembly on every construction, and the framework
  ''' does not cache these.
  ''' </summary>
  Public Function CreateSerializer(ns As String, type As Type, rootElementName As String) As XmlSerializer
    Dim key As String = ns & "|" & type.AssemblyQualifiedName & "|" & rootElementName
    ' The lookup and the insert share one lock, so concurrent callers cannot build two serializers
    ' for the same key.
    SyncLock _serializerCache
      Dim cached As XmlSerializer = Nothing
      If _serializerCache.TryGetValue(key, cached) Then Return cached
      Dim attributes As XmlAttributes = New XmlAttributes()
      Dim root As XmlRootAttribute = New XmlRootAttribute()
      root.ElementName = rootElementName
      root.Namespace = ns
      attributes.XmlRoot = root
      Dim [overrides] As XmlAttributeOverrides = New XmlAttributeOverrides()
      [overrides].Add(type, attributes)
      Dim serializer As XmlSerializer = New XmlSerializer(type, [overrides])
      _serializerCache(key) = serializer
      Return serializer
    End SyncLock
  End Function

  ''' <summary>
  ''' Shared by every caller of CreateSerializer and guarded by its SyncLock; entries are never
  ''' removed.
  ''' </summary>
  Private ReadOnly _serializerCache As New Dictionary(Of String, XmlSerializer)

  ''' <summary>
  ''' Outbound main-project message consisting of routing information plus one main project.
  ''' </summary>
  Public Class SymbrioMainProjectIn
    Public Property Routing As SymbrioRouting
    Public Property MainProject As SymbrioMainProject

    ''' <summary>
    ''' Writes TEMP_FOLDER\&lt;fileName&gt;.xml, overwriting any existing file, with the "ns0"
    ''' prefix bound to the message namespace. The returned path is later found by GetFilesToExport
    ''' when fileName contains the unique string it searches for.
    ''' </summary>
    Public Function ToXmlFile(fileName As String) As String
      Dim ns As XmlSerializerNamespaces = New XmlSerializerNamespaces()
      ns.Add("ns0", "http://www.symbrio.com/schemas/symbriomainprojectin20133")
      Dim serializer As XmlSerializer = CreateSerializer("http://www.symbrio.com/schemas/symbriomainprojectin20133", GetType(SymbrioMainProjectIn), "SymbrioXMLMainProjectIn")
      Dim fileFullPath As String = Path.Combine(TEMP_FOLDER, fileName & ".xml")

      Using writer As TextWriter = New StreamWriter(fileFullPath)
        serializer.Serialize(writer, Me, ns)
      End Using

      Return fileFullPath
    End Function
  End Class

  ''' <summary>
  ''' Outbound project message consisting of routing information plus one project.
  ''' </summary>
  Public Class SymbrioProjectIn
    Public Property Routing As SymbrioRouting
    Public Property Project As SymbrioProject

    ''' <summary>
    ''' Serializes like the main-project message, but under the project namespace and the
    ''' SymbrioXMLProjectIn root.
    ''' </summary>
    Public Function ToXmlFile(fileName As String) As String
      Dim ns As XmlSerializerNamespaces = New XmlSerializerNamespaces()
      ns.Add("ns0", "http://www.symbrio.com/schemas/symbrioprojectin20133")
      Dim serializer As XmlSerializer = CreateSerializer("http://www.symbrio.com/schemas/symbrioprojectin20133", GetType(SymbrioProjectIn), "SymbrioXMLProjectIn")
      Dim fileFullPath As String = Path.Combine(TEMP_FOLDER, fileName & ".xml")
      Dim writer As TextWriter = New StreamWriter(fileFullPath)
      serializer.Serialize(writer, Me, ns)
      writer.Close()
      Return fileFullPath
    End Function
  End Class

  ''' <summary>
  ''' All four values are written as attributes on the Routing element rather than as child
  ''' elements.
  ''' </summary>
  Public Class SymbrioRouting
    <XmlAttribute>
    Public Property SourceValue As String
    <XmlAttribute>
    Public Property SourceType As String
    <XmlAttribute>
    Public Property DestinationValue As String
    <XmlAttribute>
    Public Property DestinationType As String
  End Class

  ''' <summary>
  ''' Each property becomes a child element named after it, except PlCode, which is written as
  ''' "PLCode". Dates are carried as preformatted strings.
  ''' </summary>
  Public Class SymbrioMainProject
    Public Property CompanyCode As String
    Public Property DivisionCode As String
    Public Property MainProjectNo As String
    Public Property MainProjectName As String
    <XmlElement("PLCode")>
    Public Property PlCode As String
    Public Property EmploymentNo As String
    Public Property Active As Integer
    Public Property ActiveStart As String
    Public Property ActiveEnd As String
  End Class

  ''' <summary>
  ''' Extends the main-project fields with a project number, delivery address data and four account
  ''' references. It uses the same PLCode naming and string-typed dates.
  ''' </summary>
  Public Class SymbrioProject
    Public Property CompanyCode As String
    Public Property DivisionCode As String
    Public Property MainProjectNo As String
    Public Property ProjectNo As String
    Public Property ProjectName As String
    <XmlElement("PLCode")>
    Public Property PlCode As String
    Public Property EmploymentNo As String
    Public Property Active As Integer
    Public Property ActiveStart As String
    Public Property ActiveEnd As String
    Public Property DeliveryAddress As String
    Public Property DeliveryPostalCode As String
    Public Property DeliveryCity As String
    Public Property DeliveryAddressNoteText As String
    Public Property AccountRef1 As String
    Public Property AccountRef2 As String
    Public Property AccountRef3 As String
    Public Property AccountRef4 As String
    Public Property RegisteredDate As String
  End Class
End Module
