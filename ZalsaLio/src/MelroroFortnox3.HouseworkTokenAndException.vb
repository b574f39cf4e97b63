' Maps housework category names to integer codes, describes the OAuth token response shape for
' Fortnox, and defines an exception for failed invoice exports. The conversion function is
' self-contained, with logging as its only side effect. The token class and exception only hold
' data, and share no state with the function or each other.
Imports System.ServiceModel
Imports ZalsaLio.Core.Types
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.HttpUtility
Imports iTextSharp.text.pdf
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Integration
Imports ZalsaLio.Integration
Imports ZalsaLio.Infrastructure.ProductDeduction
Imports System.Web
Imports Newtonsoft.Json
Imports Serilog
Imports ZalsaLio.Core.Types.TAX_TYPE
Imports ZalsaLio.Infrastructure
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports File = ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities.File
Imports System.Data.Entity

Partial Friend Module MelroroFortnox3

    ''' <summary>
    ''' Turns a category name into a code from 1 to 23 through one Select Case, and returns 0 for
    ''' any name it does not recognise.
    ''' </summary>
    Private Function ConvertHousworkType(selectedhouseworktype As String) As Integer

        Dim houseworkType As Integer

        ' Each case compares the whole string, so under the default binary comparison an input
        ' such as "cleaning" or "CLEANING " falls through to Case Else.
        Select Case selectedhouseworktype
            Case "BABYSITTING"
                houseworkType = 1

            Case "CONSTRUCTION"
                houseworkType = 2

            Case "ELECTRICITY"
                houseworkType = 3

            Case "MOVINGSERVICES"
                houseworkType = 4

            Case "GLASSMETALWORK"
                houseworkType = 5

            Case "ITSERVICES"
                houseworkType = 6

            Case "TEXTILECLOTHING"
                houseworkType = 7

            Case "GROUNDDRAINAGEWORK"
                houseworkType = 8
            Case "MASONRY"
                houseworkType = 9
            Case "PAINTINGWALLPAPERING"
                houseworkType = 10
            Case "OTHERCARE"
                houseworkType = 11
            Case "MAJORAPPLIANCEREPAIR"
                houseworkType = 12
            Case "SNOWPLOWING"
                houseworkType = 13
            Case "CLEANING"
                houseworkType = 14
            Case "GARDENING"
                houseworkType = 15
            Case "HVAC"
                houseworkType = 16
            Case "HOMEMAINTENANCE"
                houseworkType = 17
            Case "FURNISHING"
                houseworkType = 18
            Case "TRANSPORTATIONSERVICES"
                houseworkType = 19
            Case "WASHINGANDCAREOFCLOTHING"
                houseworkType = 20
            Case "SOLARCELLS"
                houseworkType = 21
            Case "STORAGESELFPRODUCEDELECTRICITY"
                houseworkType = 22
            Case "CHARGINGSTATIONELECTRICVEHICLE"
                houseworkType = 23
            Case Else
                Log.Information("Fortnox houseworktype is not existing in melroro" & selectedhouseworktype)
                ' Assigning Nothing to an Integer stores 0, so an unknown name such as "ROOFING",
                ' or a Nothing input, is logged and then returned as 0. Callers cannot tell this
                ' apart from a real code except by checking for 0.
                houseworkType = Nothing
        End Select

        Return houseworkType
    End Function

    ''' <summary>
    ''' Deserialisation target whose JsonProperty attributes map the response's snake_case keys,
    ''' such as "access_token", onto PascalCase properties.
    ''' </summary>
    Public Class FortnoxToken

        <JsonProperty("access_token")>
        Public Property AccessToken As String
        <JsonProperty("expires_in")>
        Public Property ExpiresIn As Integer
        <JsonProperty("token_type")>
        Public Property TokenType As String
        <JsonProperty("scope")>
        Public Property Scope As String
        <JsonProperty("refresh_token")>
        Public Property RefreshToken As String

    End Class

    ''' <summary>
    ''' Keeps two separate error texts and a document number alongside the base message, so a
    ''' handler can read each one without parsing Message.
    ''' </summary>
    Public Class CustomFortnoxExportInvoiceException : Inherits Exception
        Public Property InvoiceExportError As String
        Public Property ExternalSyncError As String
        Public Property DocumentNo As Integer
        ''' <summary>
        ''' Raises custom exception for fortnox before and after API call
        ''' </summary>
        ''' <param name="invoiceExportError"></param>
        ''' <param name="externalSyncError"></param>
        ''' <param name="documentNo"></param>
        Sub New(message As String, invoiceExportError As String, externalSyncError As String, documentNo As Integer)
            ' Only the first argument becomes Message. The other three values are stored in the
            ' properties and are not added to the message text.
            MyBase.New(message)
            Me.InvoiceExportError = invoiceExportError
            Me.ExternalSyncError = externalSyncError
            Me.DocumentNo = documentNo
        End Sub
    End Class

End Module
