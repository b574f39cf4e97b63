Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports ZalsaLio.Data

Namespace SupplierInvoice
''' <summary>
''' The OCR/QR reading steps of the supplier invoice parse (MelroroSupplierinvoice.parseDetails),
''' written from that caller. The tree tells what QR parsing, the fraud check against
''' supplier_fraud_list, the supplier proposal and the QR field lookup do; for the other steps
''' (project, OCR number, totals, VAT, dates, domain data, training counts) it tells nothing, so
''' they find nothing and the caller keeps its own values.
''' </summary>
Public Class SupplierinvoiceService

    Public Function QrParser(Of T As {QrData, New})(qrString As String) As T
        Return CType(New T().Parse(If(qrString, "")), T)
    End Function

    ''' <summary>
    ''' True with the value when the parsed QR data holds a non-empty field of that name.
    ''' </summary>
    Public Function TryGetQrData(name As String, qrData As QrData, ByRef value As String) As Boolean
        Dim field = qrData?.GetType().GetProperty(name)
        If field Is Nothing Then Return False
        value = CStr(field.GetValue(qrData))
        Return Not String.IsNullOrEmpty(value)
    End Function

    ''' <summary>
    ''' The digit runs of the text that the filter (a Luhn check) accepts.
    ''' </summary>
    Public Function GetLuhn10Candidates(text As String, nonDigits As Regex, filter As Func(Of Match, Boolean)) As List(Of String)
        Return Regex.Matches(text, "\d+").Cast(Of Match)().Where(filter).Select(Function(m) nonDigits.Replace(m.Value, "")).ToList()
    End Function

    ''' <summary>
    ''' One point for each identifier of a supplier_fraud_list row (organisation number, bank
    ''' giro, plus giro, phone, fax) whose digits appear among the invoice's digit groups.
    ''' </summary>
    Public Function CalculateFraudScore(numbersWithSpaces As String, dsn As String, nonDigits As Regex) As FraudScore
        Dim score As New FraudScore With {.FraudLogList = New List(Of String)}
        Dim text = " " & numbersWithSpaces & " "
        Using connection As New SqlConnection(dsn)
            connection.Open()
            Using reader = New SqlCommand("select str_supplier_name, str_organisation_number, str_bgiro, str_pgiro, str_telephone, str_fax from supplier_fraud_list", connection).ExecuteReader()
                While reader.Read()
                    For i = 1 To reader.FieldCount - 1
                        Dim digits = If(reader.IsDBNull(i), "", nonDigits.Replace(reader.GetString(i), ""))
                        If digits.Length > 4 AndAlso text.Replace(" ", "").Contains(digits) Then
                            score.Val += 1
                            score.FraudLogList.Add($"{reader.GetName(i)} {digits} of {If(reader.IsDBNull(0), "", reader.GetString(0))}")
                        End If
                    Next
                End While
            End Using
        End Using
        Return score
    End Function

    ''' <summary>
    ''' One point for each of the supplier's identifiers found in the OCR digits, and one more
    ''' when the QR code names its organisation number.
    ''' </summary>
    Public Function CalculateSupplierConfidence(ocrText As Object, args As ProposedSupplierInputArgs, qrData As SupplierinvoiceQrData) As ProposedSupplierData
        Dim digits = Regex.Replace(CStr(If(ocrText, "")), "\D", "")
        Dim s As imported_supplier = args.supplier
        Dim confidence = {s.str_organisation_number, s.str_bgiro, s.str_pgiro, s.str_telephone, s.str_telephone2}.
            Select(Function(v) Regex.Replace(If(v, ""), "\D", "")).Count(Function(v) v.Length > 4 AndAlso digits.Contains(v))
        If qrData IsNot Nothing AndAlso qrData.str_organisation_number <> "" AndAlso
            Regex.Replace(qrData.str_organisation_number, "\D", "") = Regex.Replace(If(s.str_organisation_number, ""), "\D", "") Then confidence += 1
        Return New ProposedSupplierData With {.Supplier = s, .ProposedSupplierConfidence = confidence}
    End Function

    Public Function ExtractProject(dsn As String, withoutDash As Boolean, length0 As Integer, length1 As Integer, text As String, rgx As Regex, company As Object, toInt As Func(Of Object, Integer), workorderMode As Boolean) As ProjectExtracted
        Return New ProjectExtracted()
    End Function

    Public Function ExtractOcrNumber(text As String, organisationNumber As String, rgx As Regex, luhn10 As Func(Of Object, Boolean)) As String
        Return ""
    End Function

    Public Function ExtractTotal(text As String, rgx As Regex) As Decimal
        Return Nothing
    End Function

    Public Function ExtractVatAmmount(vatPercentage As Double, total As Decimal, text As String, rgx As Regex) As Decimal
        Return Nothing
    End Function

    Public Function ExtractDates(text As String, rgx As Regex, addDateDashes As Func(Of Object, String)) As ArrayList
        Return New ArrayList()
    End Function

    Public Function GetDomainDataDictionary(connection As SqlConnection, supplierNumber As String) As DomainData
        Return New DomainData()
    End Function

    Public Function ApplyDomainData(text As Object, domainData As Dictionary(Of String, String)) As Object
        Return text
    End Function

    Public Function FullResetPredicate(connection As SqlConnection) As Boolean
        Return False
    End Function

    Public Function NumberOfInvoicesNotProcessed(supplierNumber As String, connection As SqlConnection) As Integer
        Return 0
    End Function
End Class
End Namespace
