''' <summary>
''' Writes PDF bytes to a file in a fixed folder, naming it from the filter string, the prefix, the
''' local time down to milliseconds, a three-digit index and a new GUID, and returns the full path.
''' </summary>
Public Class AutoStoreService

    ReadOnly _folder As String
    ReadOnly _filterString As String
    ReadOnly _filePrefix As String

    Public Sub New(folder As String, filterString As String, filePrefix As String)
        _folder = folder
        _filterString = filterString
        _filePrefix = filePrefix
    End Sub

    Function Save(bytes As Byte(), index As Integer)
        Dim filename As String = $"{_filterString}{_filePrefix}{DateTime.Now.ToString("yyyyMMddHHmmssFFF")}-{index.ToString("000")}-{Guid.NewGuid().ToString()}.pdf"
        Dim fullPath As String = IO.Path.Combine(_folder, filename)
        IO.File.WriteAllBytes(fullPath, bytes)
        Return fullPath
    End Function

End Class
