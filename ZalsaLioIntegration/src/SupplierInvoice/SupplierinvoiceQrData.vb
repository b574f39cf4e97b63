' Parses a JSON-like string of quoted keys and values into a fixed set of nineteen fields, then
' exposes them through raw and derived properties. Parse builds a new instance: it cuts out the
' brace-enclosed block, pairs keys with values by position and writes them into that instance's
' dictionary, leaving the instance it was called on untouched. The derived properties read through
' the raw ones. tp picks the invoice type, amounts of type K lose their minus signs, and dates of
' eight or more characters gain hyphens.
Imports System.Text.RegularExpressions

Namespace SupplierInvoice
Public Class SupplierinvoiceQrData : Inherits QrData
    ''' <summary>
    ''' Every key is seeded here, so the raw getters never throw on a fresh instance. Parse assigns
    ''' through the indexer, so an unlisted key is added rather than rejected and can be reached
    ''' only through this dictionary.
    ''' </summary>
    Private ReadOnly _qrFields As New Dictionary(Of String, String) From {
            {"uqr", ""},
            {"tp", ""},
            {"cc", ""},
            {"iref", ""},
            {"cr", ""},
            {"idt", ""},
            {"ddt", ""},
            {"due", ""},
            {"cur", ""},
            {"vat", ""},
            {"vh", ""},
            {"vm", ""},
            {"vl", ""},
            {"bc", ""},
            {"cid", ""},
            {"nme", ""},
            {"adr", ""},
            {"pt", ""},
            {"acc", ""}
        }

    ReadOnly Property str_payment_type As String
        Get
            Return Pt
        End Get
    End Property
    ReadOnly Property str_account As String
        Get
            Return Acc
        End Get
    End Property
    ReadOnly Property str_organisation_number As String
        Get
            Return Cid
        End Get
    End Property

    ''' <summary>
    ''' Maps tp "1" to "F" and "2" to "K". Any other value, including empty, gives "". The two
    ''' amount properties below branch on this result.
    ''' </summary>
    ReadOnly Property str_type_of_invoice As String
        Get
            If (tp = "1") Then
                Return "F"
            ElseIf (tp = "2") Then
                Return "K"
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' For type K every minus sign is removed, e.g. "-1250.00" becomes "1250.00". Otherwise due is
    ''' returned as stored, sign included. The result is a string, not a number.
    ''' </summary>
    ReadOnly Property dec_total As String
        Get
            If str_type_of_invoice = "K" Then
                Return Replace(Due, "-", "")
            Else
                Return Due
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same rule as dec_total, applied to vat.
    ''' </summary>
    ReadOnly Property dec_vat_amount As String
        Get
            If str_type_of_invoice = "K" Then
                Return Replace(Vat, "-", "")
            Else
                Return Vat
            End If
        End Get
    End Property
    ReadOnly Property str_currency_code As String
        Get
            Return Cur
        End Get
    End Property
    ReadOnly Property str_invoice_number As String
        Get
            Return Iref
        End Get
    End Property
    ReadOnly Property str_credit_number As String
        Get
            Return Cr
        End Get
    End Property
    ''' <summary>
    ''' A value of eight or more characters is split as four, two and two characters, e.g.
    ''' "12345678" gives "1234-56-78", and anything after the eighth character is dropped. Shorter
    ''' values, including empty, pass through unchanged.
    ''' </summary>
    ReadOnly Property str_due_date As String
        Get
            If Ddt.Length < 8 Then
                Return Ddt
            Else
                Return Mid(Ddt, 1, 4) + "-" + Mid(Ddt, 5, 2) + "-" + Mid(Ddt, 7, 2)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same rule as str_due_date, applied to idt.
    ''' </summary>
    ReadOnly Property str_invoice_date As String
        Get
            If Idt.Length < 8 Then
                Return Idt
            Else
                Return Mid(Idt, 1, 4) + "-" + Mid(Idt, 5, 2) + "-" + Mid(Idt, 7, 2)
            End If
        End Get
    End Property
    ReadOnly Property str_supplier_name As String
        Get
            Return Nme
        End Get
    End Property
    ''' <summary>
    ''' Each raw property reads and writes the dictionary entry with its lowercase key, so fields
    ''' can also be set one by one without Parse.
    ''' </summary>
    Property Uqr As String
        Get
            Return _qrFields("uqr")
        End Get
        Set(ByVal value As String)
            _qrFields("uqr") = value
        End Set
    End Property
    Property tp As String
        Get
            Return _qrFields("tp")
        End Get
        Set(ByVal value As String)
            _qrFields("tp") = value
        End Set
    End Property
    Property Cc As String
        Get
            Return _qrFields("cc")
        End Get
        Set(ByVal value As String)
            _qrFields("cc") = value
        End Set
    End Property
    Property Iref As String
        Get
            Return _qrFields("iref")
        End Get
        Set(ByVal value As String)
            _qrFields("iref") = value
        End Set
    End Property
    Property Cr As String
        Get
            Return _qrFields("cr")
        End Get
        Set(ByVal value As String)
            _qrFields("cr") = value
        End Set
    End Property
    Property Idt As String
        Get
            Return _qrFields("idt")
        End Get
        Set(ByVal value As String)
            _qrFields("idt") = value
        End Set
    End Property
    Property Ddt As String
        Get
            Return _qrFields("ddt")
        End Get
        Set(ByVal value As String)
            _qrFields("ddt") = value
        End Set
    End Property
    Property Due As String
        Get
            Return _qrFields("due")
        End Get
        Set(ByVal value As String)
            _qrFields("due") = value
        End Set
    End Property
    Property Cur As String
        Get
            Return _qrFields("cur")
        End Get
        Set(ByVal value As String)
            _qrFields("cur") = value
        End Set
    End Property
    Property Vat As String
        Get
            Return _qrFields("vat")
        End Get
        Set(ByVal value As String)
            _qrFields("vat") = value
        End Set
    End Property
    Property Vh As String
        Get
            Return _qrFields("vh")
        End Get
        Set(ByVal value As String)
            _qrFields("vh") = value
        End Set
    End Property
    Property Vm As String
        Get
            Return _qrFields("vm")
        End Get
        Set(ByVal value As String)
            _qrFields("vm") = value
        End Set
    End Property
    Property Vl As String
        Get
            Return _qrFields("vl")
        End Get
        Set(ByVal value As String)
            _qrFields("vl") = value
        End Set
    End Property
    Property Bc As String
        Get
            Return _qrFields("bc")
        End Get
        Set(ByVal value As String)
            _qrFields("bc") = value
        End Set
    End Property
    Property Cid As String
        Get
            Return _qrFields("cid")
        End Get
        Set(ByVal value As String)
            _qrFields("cid") = value
        End Set
    End Property
    Property Nme As String
        Get
            Return _qrFields("nme")
        End Get
        Set(ByVal value As String)
            _qrFields("nme") = value
        End Set
    End Property
    Property Adr As String
        Get
            Return _qrFields("adr")
        End Get
        Set(ByVal value As String)
            _qrFields("adr") = value
        End Set
    End Property
    Property Pt As String
        Get
            Return _qrFields("pt")
        End Get
        Set(ByVal value As String)
            _qrFields("pt") = value
        End Set
    End Property
    Property Acc As String
        Get
            Return _qrFields("acc")
        End Get
        Set(ByVal value As String)
            _qrFields("acc") = value
        End Set
    End Property

    ''' <summary>
    ''' The result is a new instance, so callers must use the return value. Me keeps its own fields.
    ''' </summary>
    Public Overrides Function Parse(qrString As String) As QrData
        Dim result As New SupplierinvoiceQrData
        ' Keeps only the first match, from an opening brace followed by a quoted key and colon up
        ' to the last closing brace the greedy pattern can reach on that line. With no match,
        ' Value is "", both arrays below come out empty and the result keeps its defaults.
        qrString = Regex.Match(qrString, "\{((""\w+"":""?.*""?)[,]?)+\}").Value
        ' Collects each quoted word followed directly by a colon, in order. Keys are compared
        ' case-sensitively, so "Tp" would add a new entry instead of filling tp.
        Dim keys = ( _
            From match As Match In Regex.Matches(qrString, """(\w+)"":") _
                Select match.Groups(1).Value _
            ).ToArray()
        ' Keys and values are paired by position. A value matches as a number with an optional
        ' minus sign, a quoted string or a bare colon, so anything else, such as true, yields an
        ' empty string.
        Dim values = ( _
            From match As Match In Regex.Matches(qrString, "(:-?\d+(\.\d+)?|:""[^""]*""|:)") _
                Select match.Groups(0).Value _
            ).ToArray()
        ' An unquoted value holding a colon, such as 12:30, yields two values for one key and ends
        ' here.
        If keys.Length <> values.Length Then
            Throw New ArgumentException($"Parameter string must contain equally many keys as values, {qrString}")
        End If
        For i = 0 To keys.Length - 1
            ' Strips leading and trailing colons, then quotes: ":""5""" becomes "5", ":-12.50"
            ' becomes "-12.50" and a bare ":" becomes "".
            Dim value As String = values(i).Trim(":").Trim("""")
            Dim key As String = keys(i)
            ' A repeated key is overwritten by its later value.
            result._qrFields(key) = value
        Next
        Return result
    End Function
End Class
End Namespace
