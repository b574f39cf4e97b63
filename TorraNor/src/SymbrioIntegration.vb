' Provides helpers for the Symbrio sync: one reads a supplier identifier from an article file, and
' another queues a supplier invoice PDF in the supplierinvoice tables for the Document Parser. The
' invoice path skips a file whose name the company already has on a non-deleted invoice. Otherwise
' it stores the invoice header and the PDF bytes together in one transaction.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Web.Services.Description
Imports Newtonsoft.Json.Linq
Imports ZalsaLio.Core.Services
Imports ZalsaLio.ExternalSync.Upsales
Imports Serilog

Partial Public Module SymbrioIntegration
#Region " Custom Events "
    Public Event SymbrioArticleImport As EventHandler(Of SymbrioImportEventArgs)
    Public Event SymbrioInvoiceImport As EventHandler(Of SymbrioImportEventArgs)
    Public Event SymbrioMainProjectExport As EventHandler(Of SymbrioExportEventArgs)
    Public Event SymbrioProjectExport As EventHandler(Of SymbrioExportEventArgs)
    Public Event SymbrioWorkorderExport As EventHandler(Of SymbrioExportEventArgs)
#End Region

    ''' <summary>
    ''' These counters are module-level, so every caller of the module shares them.
    ''' </summary>
    Private _importSymbrioFilesErrorCount As Object = 0
    Private _downloadFileErrorCount As Object = 0

    Private Function GetSupplierIdentificationFromArticleFile(ByVal fileFullPath As String) As String
        Dim articleLine As String

        ' Only the first line is read. If the file is empty, ReadLine returns Nothing, and that
        ' value is passed straight to SymbrioArticle.
        Using reader = New StreamReader(fileFullPath, Encoding.Default)
            articleLine = reader.ReadLine()
        End Using

        Dim symbrioArticle = New SymbrioArticle(articleLine)

        ' The supplier comes from the first article line alone.
        Return symbrioArticle.Field("Supplier")
    End Function

    Private Sub InsertSupplierinvoiceForDocumentParser(ByVal filePdf As String, ByVal company As Integer?)
        ' The company is checked first because every row inserted below is keyed by it. The error
        ' names the Id of the sync configuration.
        If Not company.HasValue Then
            Throw New InvalidOperationException(String.Format("Symbrio sync {0} has no company", externalSyncConfig.Id))
        End If

        Dim filename = Path.GetFileName(filePdf)

        Using melroroConnection = New SqlConnection(dsn)
            melroroConnection.Open()

            'dont insert same file twice
            Using command = New SqlCommand("select count(*) from supplierinvoice where int_company = @company and str_filename = @filename and isnull(int_deleted, 0) <> 1", melroroConnection)
                command.Parameters.AddWithValue("@company", company.Value)
                command.Parameters.AddWithValue("@filename", filename)
                If CInt(command.ExecuteScalar()) > 0 Then
                    Log.Warning("Symbrio import: company {Company} already has a supplier invoice with the file {FileName}, no new supplier invoice", company.Value, filename)
                    Return
                End If
            End Using

            ' The file is read before the transaction opens, so a read failure leaves nothing
            ' inserted.
            Dim fileBytes = File.ReadAllBytes(filePdf)
            Using t = melroroConnection.BeginTransaction
                Dim supplierinvoiceId As Integer
                Using command = New SqlCommand("insert into supplierinvoice (int_company, int_status, time_status0, time_created, " & _
                                               "int_email, int_exported, int_exclude_for_training, str_type_of_invoice, str_filename, int_filesize, str_hash) " &
                                               "values (@company, 0, getdate(), getdate(), 0, 0, 0, '', @filename, @filesize, @hash); " &
                                               "select cast(scope_identity() as int);", melroroConnection, t)
                    command.Parameters.AddWithValue("@company", company.Value)
                    command.Parameters.AddWithValue("@filename", filename)
                    command.Parameters.AddWithValue("@filesize", fileBytes.Length)
                    ' The hash is a fresh GUID, not a digest of the bytes, so it differs on every
                    ' insert.
                    command.Parameters.AddWithValue("@hash", Guid.NewGuid.ToString)
                    supplierinvoiceId = CInt(command.ExecuteScalar())
                End Using

                Using command = New SqlCommand("insert into supplierinvoice_blob (bin_invoice, int_supplierinvoice, int_ai_parsed) values (@invoice, @supplierinvoice, 1)", melroroConnection, t)
                    ' A size of -1 maps to varbinary(max), so the whole PDF fits.
                    command.Parameters.Add("@invoice", SqlDbType.VarBinary, -1).Value = fileBytes
                    command.Parameters.AddWithValue("@supplierinvoice", supplierinvoiceId)
                    command.ExecuteNonQuery()
                End Using
                ' If either insert throws, the transaction is disposed without a commit and both
                ' rows roll back.
                t.Commit()

                Log.Information("Symbrio import: supplier invoice {SupplierinvoiceId} ({FileName}) is ready for the Document Parser", supplierinvoiceId, filename)
            End Using
        End Using
    End Sub

End Module
