' Converts a supplier invoice exported to Fortnox into local currency, using the rate read from
' Fortnox's reply to that invoice. The same rate either goes to the stored local sum or converts
' the accrual amounts. Both need that reply first. Results and failures come back as lines
' appended to debug text rather than as exceptions. The code also depends on module-level `conn3`,
' `dsn` and `rs2`.
Imports System.Globalization
Imports ZalsaLio.Core.Types.__ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export
Imports Serilog

Partial Module MelroroFortnox3

    ''' <summary>
    ''' Returns one debug line starting with a line break. A failed store is logged and reported in
    ''' that line, so it never throws to the caller.
    ''' </summary>
    Private Function StoreSupplierinvoiceLocalSum(ByVal reply As SupplierInvoice, ByVal int_supplierinvoice As Integer) As String
        ' Read the rate Fortnox used for the invoice.
        Dim localRate = SupplierInvoiceLocalCurrency.LocalCurrencyRate(reply)

        ' Without a rate nothing is stored, and the reply's raw rate fields are echoed for
        ' diagnosis.
        If localRate Is Nothing Then
            Return $"{vbCrLf}Local sum: no rate in the reply (CurrencyRate: {reply.CurrencyRate}, CurrencyUnit: {reply.CurrencyUnit})"
        End If

        Try
            setSupplierinvoiceLocalSum(conn3, int_supplierinvoice, localRate.Value)
            Return $"{vbCrLf}Local sum: rate {localRate.Value.ToString(CultureInfo.InvariantCulture)} ({reply.Currency}) given to setSupplierinvoiceLocalSum"
        Catch ex As Exception
            Log.Error(ex, "FORTNOX ERROR: Failed to set the local-currency sum on supplierinvoice {id}", int_supplierinvoice)
            Return $"{vbCrLf}Local sum: error {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the invoice currency is not foreign or the conversion succeeded. Otherwise
    ''' it returns False and appends the reason to `str_debugdata`, which is passed by reference.
    ''' </summary>
    Private Function LocalCurrencyAccrual(ByVal externalSyncConfig As ExternalSyncConfig,
                                          ByVal supplierInvoice As SupplierInvoice,
                                          ByVal reply As SupplierInvoice,
                                          ByVal accrual As SupplierInvoiceAccrual,
                                          ByVal accrualAmounts As List(Of SupplierInvoiceAccrualAmount),
                                          ByRef str_debugdata As String) As Boolean

        ' Settings are read from `dsn` again on every call.
        Dim localSettings = getSupplierinvoiceLocalCurrencySettings(dsn, "Fortnox supplier invoice export")

        ' Domestic-currency invoices keep their accrual amounts unchanged.
        If Not localSettings.IsForeign(supplierInvoice.Currency) Then
            Return True
        End If

        If reply Is Nothing Then
            str_debugdata &= $"{vbCrLf}Accrual: not sent, Fortnox gave no reply to the invoice"
            Return False
        End If

        ' Prefers the number from Fortnox's reply and falls back to the outgoing invoice's number,
        ' for messages only.
        Dim givenNumber = If(reply.GivenNumber, supplierInvoice.GivenNumber)

        Dim localRate = SupplierInvoiceLocalCurrency.LocalCurrencyRate(reply)

        If localRate IsNot Nothing Then
            Try
                SupplierInvoiceAccrualLocalCurrency.ToLocal(accrual, accrualAmounts, localRate.Value)
                ' `accrual.Total` is read after `ToLocal`, so it shows the post-conversion value.
                str_debugdata &= $"{vbCrLf}Accrual: converted from {supplierInvoice.Currency} with the rate {localRate.Value.ToString(CultureInfo.InvariantCulture)}, Total {accrual.Total}"
                Return True
            Catch ex As Exception
                Log.Error(ex, "FORTNOX ERROR: Failed to convert the accrual of supplierinvoice {givennumber}", givenNumber)
                Dim msg = $"FORTNOX ERROR: No accrual sent for supplierinvoice {givenNumber} in {supplierInvoice.Currency}: {ex.Message}. Book the accrual in Fortnox."
                str_debugdata &= vbCrLf & msg
                ' Reporting is wrapped so that a failure here is only logged and the function
                ' still returns False.
                Try
                    HandleSynkException(externalSyncConfig, msg)
                Catch innerEx As Exception
                    Log.Error(innerEx, "FORTNOX ERROR: Failed to set the accrual error on the sync configuration")
                End Try

                Return False
            End Try
        End If

        ' Reached only when the reply carries no usable rate.
        Dim noRateReason = $"the reply has no rate (CurrencyRate: {reply.CurrencyRate}, CurrencyUnit: {reply.CurrencyUnit})"
        Dim errorMsg = $"FORTNOX ERROR: No accrual sent for supplierinvoice {givenNumber} in {supplierInvoice.Currency}: {noRateReason}. Book the accrual in Fortnox."
        str_debugdata &= vbCrLf & errorMsg
        Try
            HandleSynkException(externalSyncConfig, errorMsg)
        Catch ex As Exception
            Log.Error(ex, "FORTNOX ERROR: Failed to set the accrual error on the sync configuration")
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Wraps the current `rs2` row's `str_data` in a `syncdata` root so several top-level fragments
    ''' parse as one document. Parse errors are logged and rethrown.
    ''' </summary>
    Private Function ParseSyncData() As XElement
        Dim xd As XDocument
        Try
            Dim data = rs2.Item("str_data")
            xd = XDocument.Parse(String.Format("<syncdata>{0}</syncdata>", data))
        Catch ex As Exception
            Log.Error(ex, $"xDoc problem {ex.Message}")
            Throw
        End Try

        Return xd.Root
    End Function


End Module
