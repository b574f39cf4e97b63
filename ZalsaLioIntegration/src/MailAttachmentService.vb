' Pulls file attachments out of a raw MIME mail and hands each to a callback, sorted by file name
' with a running index. Attachments come from ordinary MIME parts, from parts unpacked out of TNEF
' bodies, and from entries of any .zip attachment, all filtered by the caller's extensions, where
' no extensions means all. The nested ZIP reader applies the same extension test to archive
' entries. Any failure returns 0 instead of throwing.
Imports System.IO
Imports MimeKit
Public Class MailAttachmentService

    Private ReadOnly _zipExtrator As New ZipExtrator

    Public Delegate Sub ForEachAttachmentsAction(filename As String, bytes As Byte(), index As Integer)
    
    ''' <summary>
    ''' Returns how many attachments were passed to action. Example: extensions ".pdf", a mail with
    ''' a.pdf and b.zip holding c.pdf and d.txt gives a.pdf at index 0, c.pdf at index 1, and
    ''' returns 2. With no extensions the .zip itself is passed as well as its contents.
    ''' </summary>
    Public Function ForEachAttachments(mailBytes As Byte(), action As ForEachAttachmentsAction, ParamArray extensions() As String) As Integer
        Try
            Dim mime = MimeKit.MimeMessage.Load(New MemoryStream(mailBytes))
            Using mem = New MemoryStream
                mime.WriteTo(mem)
            End Using
            Dim attachments = New List(Of Attachment)
            ' OfType(Of MimePart) keeps only leaf parts, so attached messages and multiparts are
            ' left out.
            attachments.AddRange(mime.BodyParts.OfType(Of Tnef.TnefPart).SelectMany(Function(x) x.ExtractAttachments()).OfType(Of MimePart).Where(Function(x) IsAllowedExtension(x, extensions)).Select(Function(x) New Attachment(x.FileName, GetAttachmentBytes(x))))
            attachments.AddRange(mime.BodyParts.OfType(Of MimePart).Where(Function(x) IsAllowedExtension(x, extensions)).Select(Function(x) New Attachment(x.FileName, GetAttachmentBytes(x))))

            Dim zipParts = New List(Of MimeEntity)
            ' Archives are picked by ".zip" alone, whatever extensions the caller gave.
            zipParts.AddRange(mime.BodyParts.OfType(Of Tnef.TnefPart).SelectMany(Function(x) x.ExtractAttachments()).OfType(Of MimePart).Where(Function(x) IsAllowedExtension(x.FileName, ".zip") = True))
            zipParts.AddRange(mime.BodyParts.OfType(Of MimePart).Where(Function(x) IsAllowedExtension(x, ".zip") = True))

            For Each part In zipParts
                _zipExtrator.ForEachMatchingExtension(Sub(filename, bytes) attachments.Add(New Attachment(filename, bytes)), GetAttachmentBytes(part), extensions)
            Next

            Dim i = 0
            ' OrderBy sorts with the default culture-aware string comparison, and the index counts
            ' from 0 in that order.
            For Each attachment In attachments.OrderBy(Function(x) x.FileName)
                action.Invoke(attachment.FileName, attachment.Bytes, i)
                i = i + 1
            Next

            Return attachments.Count
        Catch ex As Exception
            ' Exceptions from the callback land here too, so action may already have run for some
            ' attachments before 0 is returned.
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Attached messages are serialized whole; other parts are decoded from their transfer
    ''' encoding. An entity of any other kind fails the cast.
    ''' </summary>
    Private Shared Function GetAttachmentBytes(attachment As MimeEntity) As Byte()
        Dim stream = New MemoryStream()
        If TypeOf attachment Is MessagePart Then
            DirectCast(attachment, MessagePart).Message.WriteTo(stream)
        Else
            DirectCast(attachment, MimePart).Content.DecodeTo(stream)
        End If

        Return stream.ToArray()
    End Function

    ''' <summary>
    ''' Case-insensitive suffix test, so ".PDF" matches "x.pdf"; a part without a file name never
    ''' matches, even when extensions is empty.
    ''' </summary>
    Private Shared Function IsAllowedExtension(mimePart As MimePart, ParamArray extensions As String()) As Boolean
        If String.IsNullOrEmpty(mimePart?.FileName) Then
            Return False
        End If

        Return Not extensions.Any() OrElse extensions.Any(Function(x) mimePart.FileName.EndsWith(x, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function IsAllowedExtension(filename As String, ParamArray extensions As String()) As Boolean
        If String.IsNullOrEmpty(filename) Then
            Return False
        End If

        Return Not extensions.Any() OrElse extensions.Any(Function(x) filename.EndsWith(x, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Class Attachment
        Public Property FileName As String
        Public Property Bytes As Byte()

        Public Sub New(fileName As string, bytes() as Byte)
            Me.FileName = fileName
            Me.Bytes = bytes
        End Sub
    End Class

    ''' <summary>
    ''' Reads a ZIP archive held in memory and reports each entry whose stored name ends with one of
    ''' the extensions.
    ''' </summary>
    Private Class ZipExtrator
        Public Delegate Sub ForEachMatchingExtensionAction(filename As string, bytes As Byte())
        public Sub ForEachMatchingExtension(action As ForEachMatchingExtensionAction, bytes As Byte(), ParamArray extensions() as String)
            ' The Where is lazy and is enumerated inside the Using, so the archive stays open
            ' while entries are read.
            Using zip = Ionic.Zip.ZipFile.Read(new MemoryStream(bytes))
            Dim entries = zip.Entries.Where(Function(x) IsAllowedExtension(x.FileName, extensions))
            
            For Each entry in entries                
                action(entry.FileName, GetBytes(entry))
            Next
            End Using
        End Sub

        ''' <summary>
        ''' Decompresses the whole entry into memory.
        ''' </summary>
        Private Shared Function GetBytes(zipEntry As Ionic.Zip.ZipEntry) As Byte()
            Dim stream = New MemoryStream()
            zipEntry.Extract(stream)
            Return stream.ToArray()
        End Function

        Private Shared Function IsAllowedExtension(filename As String, ParamArray extensions As String()) As Boolean
            If String.IsNullOrEmpty(filename) Then
                Return False
            End If

            Return Not extensions.Any() OrElse extensions.Any(Function(x) filename.EndsWith(x, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Class
