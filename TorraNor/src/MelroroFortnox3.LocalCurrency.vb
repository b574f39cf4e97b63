' Handles the local-currency side of the Fortnox supplier invoice export: it stores a
' local-currency sum, converts an accrual before it is sent, and parses sync data from the current
' record. Both rate-based functions get the rate from
' SupplierInvoiceLocalCurrency.LocalCurrencyRate on the Fortnox reply. They report results as text
' lines added to debug output and catch their own exceptions instead of passing them on.
Imports Microsoft.VisualBasic.FileIO
Imports System.Globalization
Imports System.IO
Imports Melroro.Tools.Pdf
Imports ZalsaLio.Core.Types
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.Api
Imports ZalsaLio.ExternalSync.Fortnox.Api.EntityFramework
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export
Imports Serilog
Imports Entities = ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports Utils = ZalsaLio.ExternalSync.Fortnox.APILibrary.Utils
Imports File = System.IO.File
Partial Module MelroroFortnox3

    ''' <summary>
    ''' Returns one debug line for every outcome: no rate, rate stored through the shared conn3, or
    ''' a caught error.
    ''' </summary>
    Private Function StoreSupplierinvoiceLocalSum(ByVal reply As SupplierInvoice, ByVal int_supplierinvoice As Int32) As String
        Dim localRate = SupplierInvoiceLocalCurrency.LocalCurrencyRate(reply)
        ' Without a rate the database is not touched, and the raw CurrencyRate and CurrencyUnit
        ' are echoed for diagnosis.
        If Not localRate.HasValue Then Return $"{vbCrLf}Local sum: no rate in the reply (CurrencyRate: {reply.CurrencyRate}, CurrencyUnit: {reply.CurrencyUnit})"

        Try
            setSupplierinvoiceLocalSum(conn3, int_supplierinvoice, localRate.Value)
            ' The invariant culture makes the rate print with a period, such as 10.5, whatever the
            ' server culture is.
            Return $"{vbCrLf}Local sum: rate {localRate.Value.ToString(CultureInfo.InvariantCulture)} ({reply.Currency}) given to setSupplierinvoiceLocalSum"
        Catch ex As Exception
            Log.Error(ex, "FORTNOX ERROR: Failed to set the local-currency sum on supplierinvoice {id}", int_supplierinvoice)
            Return $"{vbCrLf}Local sum: error {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the invoice currency is not foreign or the conversion succeeds, and False
    ''' otherwise. Every outcome of the foreign-currency case is appended to str_debugdata.
    ''' </summary>
    Private Function LocalCurrencyAccrual(ByVal externalSyncConfig As ExternalSyncConfig,
                                          ByVal supplierInvoice As SupplierInvoice,
                                          ByVal reply As SupplierInvoice,
                                          ByVal accrual As SupplierInvoiceAccrual,
                                          ByVal accrualAmounts As List(Of SupplierInvoiceAccrualAmount),
                                          ByRef str_debugdata As String) As Boolean
        Dim settings = getSupplierinvoiceLocalCurrencySettings(dsn, "Fortnox supplier invoice export")
        If Not settings.IsForeign(supplierInvoice.Currency) Then Return True

        Dim error_msg As String

        ' A missing reply returns False without calling HandleSynkException, unlike the two
        ' failures further down.
        If reply Is Nothing Then
            str_debugdata &= $"{vbCrLf}Accrual: not sent, Fortnox gave no reply to the invoice"
            Return False
        End If

        ' Falls back to the invoice's own GivenNumber when the reply has none.
        Dim givenNumber As String = If(reply.GivenNumber, supplierInvoice.GivenNumber)

        Dim localRate As Decimal? = SupplierInvoiceLocalCurrency.LocalCurrencyRate(reply)
        If localRate.HasValue Then
            Try
                SupplierInvoiceAccrualLocalCurrency.ToLocal(accrual, accrualAmounts, localRate.Value)
                str_debugdata &= $"{vbCrLf}Accrual: converted from {supplierInvoice.Currency} with the rate {localRate.Value.ToString(CultureInfo.InvariantCulture)}, Total {accrual.Total}"
                Return True
            Catch ex As Exception
                Log.Error(ex, "FORTNOX ERROR: Failed to convert the accrual of supplierinvoice {givennumber}", givenNumber)
                error_msg = ex.Message
            End Try
        Else
            error_msg = $"the reply has no rate (CurrencyRate: {reply.CurrencyRate}, CurrencyUnit: {reply.CurrencyUnit})"
        End If

        ' The conversion exception and the missing rate both end here with one message.
        Dim mainError As String = $"FORTNOX ERROR: No accrual sent for supplierinvoice {givenNumber} in {supplierInvoice.Currency}: {error_msg}. Book the accrual in Fortnox."
        str_debugdata &= $"{vbCrLf}{mainError}"
        ' Guarded so that a failure to record the error cannot replace the False result with an
        ' exception.
        Try
            HandleSynkException(externalSyncConfig, mainError)
        Catch ex As Exception
            Log.Error(ex, "FORTNOX ERROR: Failed to set the accrual error on the sync configuration")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Wrapping str_data in a syncdata root lets content with several top-level elements parse.
    ''' Parse errors are logged and then rethrown.
    ''' </summary>
    Private Function ParseSyncData() As XElement
        Try
            Dim str_data As Object = rs2("str_data")
            Return XDocument.Parse($"<syncdata>{str_data}</syncdata>").Root
        Catch exceptionSyncData As Exception
            Log.Error(exceptionSyncData, $"xDoc problem {exceptionSyncData.Message}")
            Throw
        End Try
    End Function

End Module
