' Maps housework category names to the integer codes 1 to 23 and defines two data types used
' around invoice export. ConvertHousworkType logs any name it does not know and returns 0 for it.
' FortnoxToken gives the shape of a standard OAuth 2.0 token response so it can be deserialized
' with Newtonsoft.Json. CustomFortnoxExportInvoiceException carries the error texts and document
' number of an export failure to whoever catches it.
Imports Serilog

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Matching is exact string comparison against the listed names. Codes follow list order, so
    ''' "CLEANING", the 14th case, gives 14. Since 0 is never a valid code, callers can treat 0 as
    ''' "unknown type".
    ''' </summary>
    Private Function ConvertHousworkType(ByVal selectedhouseworktype As String) As Integer

        Select Case selectedhouseworktype

            Case "BABYSITTING"
                Return 1
            Case "CONSTRUCTION"
                Return 2
            Case "ELECTRICITY"
                Return 3
            Case "MOVINGSERVICES"
                Return 4
            Case "GLASSMETALWORK"
                Return 5
            Case "ITSERVICES"
                Return 6
            Case "TEXTILECLOTHING"
                Return 7
            Case "GROUNDDRAINAGEWORK"
                Return 8
            Case "MASONRY"
                Return 9
            Case "PAINTINGWALLPAPERING"
                Return 10
            Case "OTHERCARE"
                Return 11
            Case "MAJORAPPLIANCEREPAIR"
                Return 12
            Case "SNOWPLOWING"
                Return 13
            Case "CLEANING"
                Return 14
            Case "GARDENING"
                Return 15
            Case "HVAC"
                Return 16
            Case "HOMEMAINTENANCE"
                Return 17
            Case "FURNISHING"
                Return 18
            Case "TRANSPORTATIONSERVICES"
                Return 19
            Case "WASHINGANDCAREOFCLOTHING"
                Return 20
            Case "SOLARCELLS"
                Return 21
            Case "STORAGESELFPRODUCEDELECTRICITY"
                Return 22
            Case "CHARGINGSTATIONELECTRICVEHICLE"
                Return 23

            Case Else
                ' The input is appended straight after the text with no separator, so an unknown
                ' "ROOFING" is logged ending in "rekylROOFING".
                Log.Information("Fortnox houseworktype is not existing in rekyl" & selectedhouseworktype)
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Each attribute binds a PascalCase property to its snake_case JSON key, so the token response
    ''' can be deserialized directly.
    ''' </summary>
    Public Class FortnoxToken
        <Newtonsoft.Json.JsonProperty("access_token")>
        Public Property AccessToken As String

        ''' <summary>
        ''' Per OAuth 2.0, this is the token lifetime in seconds from when it was issued, not an
        ''' absolute time.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("expires_in")>
        Public Property ExpiresIn As Integer

        <Newtonsoft.Json.JsonProperty("token_type")>
        Public Property TokenType As String

        <Newtonsoft.Json.JsonProperty("scope")>
        Public Property Scope As String

        <Newtonsoft.Json.JsonProperty("refresh_token")>
        Public Property RefreshToken As String
    End Class

    ''' <summary>
    ''' Lets a catch handler read the export error, the sync error and the failing document number
    ''' separately, instead of parsing them from Message.
    ''' </summary>
    Public Class CustomFortnoxExportInvoiceException
        Inherits Exception

        Public Property InvoiceExportError As String
        Public Property ExternalSyncError As String
        Public Property DocumentNo As Integer


        Public Sub New(ByVal message As String, ByVal invoiceExportError As String, ByVal externalSyncError As String, ByVal documentNo As Integer)

            ' Only message reaches the base Exception.Message; the other three values are
            ' available only through these properties.
            MyBase.New(message)
            Me.InvoiceExportError = invoiceExportError
            Me.ExternalSyncError = externalSyncError
            Me.DocumentNo = documentNo
        End Sub


    End Class


End Module
