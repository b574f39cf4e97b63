' Helpers for syncing articles and supplier invoice attachments through the ADK wrapper. Article
' accounting is written into an ArticleAccounting from lookup dictionaries the caller builds.
' GetAccounts copies the account set for an account code. SetHouseWorkType maps the article's tax
' reduction type to a target housework type through ConvertHouseWorkType. Attachments are read
' from SQL Server as bytes plus a file name by getSupplierInvoiceAttachment or
' getManualAttachment, and createAttachment then cleans the name, writes the bytes to a unique
' file and registers that file in an ADK record.
Imports System.IO
Imports AdkNetWrapper
Imports ZalsaLio.Core.Types
Imports System.Data.SqlClient
Imports Serilog


Partial Module MelroroVisma

    ''' <summary>
    ''' Reads the article's tax reduction type id with getAdkValue, strips apostrophes and, when the
    ''' id is not empty, looks it up in taxreductiontypes; an id missing from the dictionary throws
    ''' KeyNotFoundException. Only subtypes other than M and O mark the article as housework. In
    ''' that case Id is parsed as an integer, which throws FormatException if it is not numeric, and
    ''' converted to the target type.
    ''' </summary>
    Private Sub SetHouseWorkType(ByRef accountModel As ArticleAccounting, ByVal taxreductiontypes As Dictionary(Of String, TaxReductionType))
        Dim housework_type_id = getAdkValue(pData, Articles.str_taxreductiontype_id, False, True).Replace("'", "")

        If Not String.IsNullOrEmpty(housework_type_id) Then


            Dim taxreductiontype As TaxReductionType = taxreductiontypes(housework_type_id)
            If Not taxreductiontype.SubType = "M" AndAlso Not taxreductiontype.SubType = "O" Then

                ' Inside this branch SubType is neither M nor O, so ishousework is always 1 and
                ' the If below always runs.
                Dim ishousework = IIf(taxreductiontype.SubType = "M" OrElse taxreductiontype.SubType = "O", 0, 1)
                accountModel.IsHousework = ishousework
                If accountModel.IsHousework = 1 Then
                    accountModel.HouseworkTypeId = ConvertHouseWorkType(Integer.Parse(taxreductiontype.Id))

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks the VAT code up in the caller's dictionary and logs the pair; an unknown code throws
    ''' KeyNotFoundException instead of returning a default.
    ''' </summary>
    Private Function GetVatCodeValue(vatCode As String, vatCodeDictionary As Dictionary(Of String, String)) As String
        Dim vatCodeValue As String = vatCodeDictionary(vatCode)

        Log.Debug($"Vatpercent from accountVatCode : {vatCode} vatPercent {vatCodeValue}")

        Return vatCodeValue
    End Function
    ''' <summary>
    ''' Maps a tax reduction type id to a target housework type number. Ids up to 41 mostly share a
    ''' number in pairs, e.g. 13 or 14 gives 16, while 42 to 46 map one-to-one to 19 to 23. Ids with
    ''' no case, such as 19, 20, 29 to 31 or anything above 46, are logged and give 0.
    ''' </summary>
    Private Function ConvertHouseWorkType(selectedHouseworkType As Integer) As Integer
        Dim selectedVismaHouseworkType = 0
        Select Case selectedHouseworkType
            Case 1, 2
                selectedVismaHouseworkType = 2
            Case 3, 4
                selectedVismaHouseworkType = 3

            Case 5, 6
                selectedVismaHouseworkType = 5

            Case 7, 8
                selectedVismaHouseworkType = 8

            Case 9, 10
                selectedVismaHouseworkType = 9

            Case 11, 12
                selectedVismaHouseworkType = 10

            Case 13, 14
                selectedVismaHouseworkType = 16

            Case 15, 16
                selectedVismaHouseworkType = 14

            Case 17, 18
                selectedVismaHouseworkType = 7

            Case 21, 22
                selectedVismaHouseworkType = 13

            Case 23, 24
                selectedVismaHouseworkType = 15

            Case 25, 26
                selectedVismaHouseworkType = 1

            Case 27, 28
                selectedVismaHouseworkType = 11

            Case 32, 33
                selectedVismaHouseworkType = 4

            Case 34, 35
                selectedVismaHouseworkType = 6

            Case 36, 37
                selectedVismaHouseworkType = 12

            Case 38, 39
                selectedVismaHouseworkType = 18

            Case 40, 41
                selectedVismaHouseworkType = 17

            Case 42
                selectedVismaHouseworkType = 19
            Case 43
                selectedVismaHouseworkType = 20
            Case 44
                selectedVismaHouseworkType = 21
            Case 45
                selectedVismaHouseworkType = 22
            Case 46
                selectedVismaHouseworkType = 23

            Case Else
                Log.Information("Visma selectedHouseworkType is not existing in Rekyl" & selectedHouseworkType)
                selectedVismaHouseworkType = 0
        End Select
        Return selectedVismaHouseworkType
    End Function


    ''' <summary>
    ''' Copies the account set for accountCode from the caller's dictionary into accountModel; an
    ''' unknown code throws KeyNotFoundException. The BUILDSERVICE company setting is read on every
    ''' call, and the construction account is copied only when that setting is true; otherwise the
    ''' field keeps its previous value, which is empty for a new ArticleAccounting.
    ''' </summary>
    Private Sub GetAccounts(accountCode As String, ByRef accountModel As ArticleAccounting, accountCodeKindDictionary As Dictionary(Of String, ArticleAccountingKind))

        Dim companyIsConstruction As Boolean = False
        Dim setting_BUILDSERVICE As String = "BUILDSERVICE"
        adkError = Api.AdkGetCompanySetting(setting_BUILDSERVICE, companyIsConstruction)
        ' A non-zero lRc marks a failed ADK call and is handed to handleAdkError together with the
        ' returned error.
        If (adkError.lRc <> 0) Then
            handleAdkError(adkError, Api.ADK_ERROR_TEXT_TYPE.elRc, "")
        End If

        Dim accountings = accountCodeKindDictionary(accountCode)
        accountModel.Salesaccount = accountings.Salesaccount
        If companyIsConstruction Then
            accountModel.ConstructionAccount = accountings.ConstructionAccount
        End If
        accountModel.EuAccount = accountings.EuAccount
        accountModel.EuvatAccount = accountings.EuvatAccount
        accountModel.ExportAccount = accountings.ExportAccount
        accountModel.PurchaseAccount = accountings.PurchaseAccount
        accountModel.StockAccount = accountings.StockAccount
        accountModel.VatCode = accountings.VatCode

    End Sub
    ''' <summary>
    ''' Returns the stored bytes for one supplier invoice id and sets fileName through ByRef. The
    ''' left join still yields a row when no blob exists, so fileName can be set while the result is
    ''' Nothing; with no matching invoice, both are Nothing. An empty stored name becomes
    ''' supplierinvoice_&lt;id&gt;.pdf, e.g. id 512 gives supplierinvoice_512.pdf. The connection
    ''' must already be open for ExecuteReader.
    ''' </summary>
    Private Function getSupplierInvoiceAttachment(sqlConnection As SqlConnection, ByVal supplierInvoiceId As Integer, ByRef fileName As String) As Byte()
        'get supplierInvoice Attachments info from from rekyl
        Dim sqlCmd As New SqlCommand("
select      case when isnull(I.str_filename, '') = '' then concat('supplierinvoice_', I.id, '.pdf') else I.str_filename end str_filename,
            B.bin_invoice
from        supplierinvoice         I
left join   supplierinvoice_blob    B   on B.int_supplierinvoice = I.Id
where       I.id = @id", sqlConnection)
        sqlCmd.Parameters.AddWithValue("@id", supplierInvoiceId)
        Using mdr As SqlDataReader = sqlCmd.ExecuteReader
            If mdr.Read Then
                fileName = If(IsDBNull(mdr.Item("str_filename")), Nothing, mdr.Item("str_filename"))
                Return If(IsDBNull(mdr.Item("bin_invoice")), Nothing, CType(mdr.Item("bin_invoice"), Byte()))
            End If
        End Using
        fileName = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Same contract as getSupplierInvoiceAttachment, but for a row of the attachment table; the
    ''' fallback name attachment_&lt;id&gt; carries no extension, so such a file is written without
    ''' one.
    ''' </summary>
    Private Function getManualAttachment(sqlConnection As SqlConnection, ByVal attachmentId As Integer, ByRef fileName As String) As Byte()
        'get manual supplierInvoice Attachments info from from rekyl 
        Dim sqlCmd As New SqlCommand(
            "select case when isnull(str_filename, '') = '' then concat('attachment_', id) else str_filename end str_filename, bin_attachment from attachment where id = @id", sqlConnection)
        sqlCmd.Parameters.AddWithValue("@id", attachmentId)
        Using mdr As SqlDataReader = sqlCmd.ExecuteReader
            If mdr.Read Then
                fileName = If(IsDBNull(mdr.Item("str_filename")), Nothing, mdr.Item("str_filename"))
                Return If(IsDBNull(mdr.Item("bin_attachment")), Nothing, CType(mdr.Item("bin_attachment"), Byte()))
            End If
        End Using
        fileName = Nothing
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes one attachment to disk and registers it with the ADK against vismaDocumentNumber,
    ''' appending the field assignments to debugdata through ByRef. Missing or empty bytes throw
    ''' InvalidDataException before any file or ADK data is created. The name is sanitized and falls
    ''' back to Faktura_&lt;number&gt; when nothing is left, e.g. document 1034 gives Faktura_1034.
    ''' </summary>
    Private Sub createAttachment(vismaDocumentNumber As Integer, attachmentsFolder As String,
                             fileName As String, bytes As Byte(), ByRef debugdata As String)

        Dim attachmentData As Integer
        If sync_debug Then Log.Information("Create attachment")
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            ' man-attachment saknar filinnehåll i databasen
            Throw New InvalidDataException("filinnehåll saknas")
        End If
        attachmentData = Api.AdkCreateData(88)
        debugdata = debugdata + vbCrLf
        fileName = SanitizeFileName(fileName)
        If fileName = "" Then
            fileName = String.Format("Faktura_{0}", vismaDocumentNumber)
        End If
        Dim file As String = EnsureInexistantFileName(attachmentsFolder, fileName)
        ' The file is written before the record is added, so the path stored in field 3 already
        ' exists when AdkAdd runs; nothing here removes the file if AdkAdd then fails.
        System.IO.File.WriteAllBytes(file, bytes)

        debugdata = debugdata & setAdkField(attachmentData, 88, 0, vismaDocumentNumber)
        debugdata = debugdata & setAdkField(attachmentData, 88, 1, "F")
        debugdata = debugdata & setAdkField(attachmentData, 88, 3, file)
        If sync_debug Then Log.Information("Running AdkAdd on attachment")
        adkError = Api.AdkAdd(attachmentData)
        If (adkError.lRc <> 0) Then
            handleAdkError(adkError, Api.ADK_ERROR_TEXT_TYPE.elRc, "")

        End If
        debugdata = debugdata + vbCrLf
    End Sub
    ''' <summary>
    ''' Replaces every character the platform forbids in file names with an underscore, then trims
    ''' surrounding whitespace and trailing dots, so "  a/b.pdf.. " becomes "a_b.pdf". Null or blank
    ''' input gives "", which makes createAttachment use its default name.
    ''' </summary>
    Private Function SanitizeFileName(fileName As String) As String

        If String.IsNullOrWhiteSpace(fileName) Then
            Return ""
        Else
            Dim invalidChars As Char() = System.IO.Path.GetInvalidFileNameChars()

            Dim result = New String(fileName.Select(Function(ch) If(invalidChars.Contains(ch), "_"c, ch)).ToArray())

            Return result.Trim().TrimEnd("."c)

        End If
    End Function

    ''' <summary>
    ''' Returns the folder joined with fileName if no such file exists. Otherwise it returns the
    ''' first free variant with a counter before the extension: Faktura_7.pdf becomes Faktura_7
    ''' (1).pdf, then (2), and so on up to (255). When all 256 candidates exist, it throws
    ''' InvalidOperationException.
    ''' </summary>
    Private Function EnsureInexistantFileName(attachmentsFolder As String, fileName As String) As String

        Dim fullPath As String = System.IO.Path.Combine(attachmentsFolder, fileName)

        If Not System.IO.File.Exists(fullPath) Then
            Return fullPath
        Else
            Dim extension = System.IO.Path.GetExtension(fullPath)
            Dim fileNameWithoutExtension = System.IO.Path.GetFileNameWithoutExtension(fullPath)

            For i As Integer = 1 To 255
                fullPath = System.IO.Path.Combine(attachmentsFolder,
                                                  $"{ fileNameWithoutExtension} ({i}){extension}")
                If Not System.IO.File.Exists(fullPath) Then Return fullPath

            Next

            Throw New InvalidOperationException($"Exceeded count to generate an unused filename, path = '{System.IO.Path.Combine(attachmentsFolder, fileName)}'")

        End If

    End Function
End Module

''' <summary>
''' Account set per account code, as held in the dictionary passed to GetAccounts; unlike
''' ArticleAccounting, its fields start as Nothing.
''' </summary>
Public Class ArticleAccountingKind
    Public Salesaccount As String
    Public ConstructionAccount As String
    Public EuAccount As String
    Public EuvatAccount As String
    Public ExportAccount As String
    Public PurchaseAccount As String
    Public StockAccount As String
    Public VatCode As String
    Public AccountService As String
End Class

' ADK field ids of the article record (ADK_DB_ARTICLE) that SetHouseWorkType reads.
Public Enum Articles
    str_taxreductiontype_id = 77 ' ADK_ARTICLE_TAX_REDUCTION_TYPES_ID
End Enum

''' <summary>
''' One tax reduction type as looked up by SetHouseWorkType. Id is kept as text and must parse as an
''' integer when used, and a SubType of M or O keeps an article from being treated as housework.
''' </summary>
Public Class TaxReductionType
    Public Id As String
    Public Name As String
    Public [Type] As String
    Public SubType As String
    Public Active As Boolean
    Public TaxName As String
End Class

''' <summary>
''' Accounting values filled for one article by GetAccounts and SetHouseWorkType. Strings start as
''' "" and the housework fields as 0, so anything not set stays empty or zero; IsHousework is 1 for
''' housework articles.
''' </summary>
Public Class ArticleAccounting
    Public Salesaccount As String = ""
    Public ConstructionAccount As String = ""
    Public EuAccount As String = ""
    Public EuvatAccount As String = ""
    Public ExportAccount As String = ""
    Public PurchaseAccount As String = ""
    Public StockAccount As String = ""
    Public HouseworkTypeId As Integer = 0
    Public IsHousework As Integer = 0
    Public VatCode As String = ""
End Class
