' Moves data between the Visma ADK and SQL Server tables. Most methods create or receive an ADK
' data handle, call an Api function and pass any nonzero lRc to handleAdkError, which always
' throws, so one failed call ends the whole operation unless a caller catches. getAdkRecords opens
' a handle and positions it for a table sync. getAdkValue and getAllAdkFieldValues turn the
' current record's fields into SQL literal text, and setAdkField writes one value with the setter
' that matches its type. StoreSupplierinvoiceLocalSum reads one supplier invoice to choose a
' currency rate, and AddEconomyCustomerConnectionToCrm writes a customer number back to crm; both
' share the query variable and conn3.
Imports AdkNetWrapper
Imports AdkNetWrapper.Api
Imports ZalsaLio.Core.Types.Extensions.DateTime.RemoveTimeStamp
Imports Serilog
Imports System.Data.SqlClient
Imports System.Reflection

Partial Module MelroroVisma

    ' The ADK data struct (AdkCreateData handle) of the entry being exported.
    Private pData As Integer

    ''' <summary>
    ''' Stores customerNo, cut to its first 50 characters, in str_no of the crm row whose id is
    ''' int_crm. It returns True when at least one row changed. More than one changed row is only
    ''' logged and still counts as success. Zero rows or any exception is logged and gives False, so
    ''' callers learn of a failure only through the return value.
    ''' </summary>
    Private Function AddEconomyCustomerConnectionToCrm(
                                  int_crm As String,
                                  customerNo As String
                                  ) As Boolean
        '  Update the CRM table with the Str_No from the customer card.

        Dim SQLupdateCrm = "update crm set str_no = @str_no where id = @id "

        Try
            query = New SqlCommand(SQLupdateCrm, conn3)
            query.Parameters.AddWithValue("@str_no", Left(customerNo, 50))
            query.Parameters.AddWithValue("@id", toSQLint(int_crm))
            ' ExecuteNonQuery returns the affected row count. The two checks below sort that count
            ' into too many rows (logged) and no rows (failure).
            Dim updateCustomerQueryResult As Integer = query.ExecuteNonQuery
            If updateCustomerQueryResult > 1 Then
                Log.Error("WARNING! externalSyncExportFortnox3Customer: Update on CRM connection updatedRows = " & updateCustomerQueryResult & " on " & SQLupdateCrm)
            End If
            If updateCustomerQueryResult = 0 Then
                Log.Error("WARNING! externalSyncExportFortnox3Customer: Update on CRM connection updatedRows = " & updateCustomerQueryResult & " on " & SQLupdateCrm)
                Return False
            End If
        Catch ex As Exception
            Log.Error(ex, "Failed update CRM {int_crm} with str_no from customer: {customerNo}", int_crm, customerNo)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Finds the supplier invoice whose given number is givenNumber and checks its currency against
    ''' str_currency_code. When a rate can be chosen, it passes that rate to
    ''' setSupplierinvoiceLocalSum for int_supplierinvoice. Every outcome, errors included, comes
    ''' back as a line of text that starts with a new line, so callers can append it to a report;
    ''' nothing is thrown. A blank or whitespace-only code returns before any ADK handle is opened.
    ''' </summary>
    Private Function StoreSupplierinvoiceLocalSum(givenNumber As Integer, int_supplierinvoice As Integer, str_currency_code As String) As String
        If Trim(str_currency_code) = "" Then
            Return $"{vbNewLine}Local sum: no currency code on the Melroro invoice"
        End If

        ' The handle starts at 0 so that the Finally block frees it only once AdkCreateData has
        ' returned one.
        Dim pData As Integer = 0
        Try
            pData = Api.AdkCreateData(8)
            ' Sorting on the given number lets AdkFind2 below locate the record by the value set
            ' in field 0.
            Dim adkResult As Api.ADKERROR = Api.AdkSetSortOrder(pData, CInt(ADK_SORT_ORDER.SortOnGivenNumber))
            If (CInt((adkResult.lRc)) <> 0) Then
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If
            adkResult = Api.AdkSetDouble(pData, 0, givenNumber)
            If (CInt((adkResult.lRc)) <> 0) Then
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If
            adkResult = Api.AdkFind2(pData, True)
            If (CInt((adkResult.lRc)) <> 0) Then
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If

            ' Only set local sum if currency codes match (fortnox invoice's vs Visma's)
            Dim fortnoxInvoiceCurrencyCodeInVisma As String = ""
            adkResult = Api.AdkGetStr(pData, 10, fortnoxInvoiceCurrencyCodeInVisma)
            If (CInt((adkResult.lRc)) <> 0) Then
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If
            fortnoxInvoiceCurrencyCodeInVisma = Trim(fortnoxInvoiceCurrencyCodeInVisma)
            ' Both sides are trimmed and case is ignored, so " eur" matches "EUR". A mismatch
            ' returns a message and nothing is stored.
            If Not String.Equals(fortnoxInvoiceCurrencyCodeInVisma, Trim(str_currency_code), StringComparison.OrdinalIgnoreCase) Then
                ' If this happens, the data in Fortnox probably needs to be synced to Visma (and updated in the Visma invoice) with supplierinvoice-intern-nr = '[intern nr]' (in Visma Admin) - a manual task that the Melroro team has to perform.
                Return $"{vbNewLine}Local sum: the currency code in Visma Administration ('{fortnoxInvoiceCurrencyCodeInVisma}') is not the currency code of the Melroro invoice ('{str_currency_code}')"
            End If

            ' Fetch currency rate on invoice itself
            Dim visma_invoice_rate As Double
            adkResult = Api.AdkGetNumeric(pData, 11, visma_invoice_rate)
            If (CInt((adkResult.lRc)) <> 0) Then
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If
            Dim visma_invoice_rate_unit As Double
            adkResult = Api.AdkGetNumeric(pData, 27, visma_invoice_rate_unit)
            If (CInt((adkResult.lRc)) <> 0) Then
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If

            ' Read the rows we need to fetch currency rate from
            Dim rowsFromVisma As New List(Of ZalsaLio.Core.Types.__SupplierInvoice.SupplierInvoiceLocalCurrencyLine)
            ' Rows are read by index from 0 to rowCount - 1. A count of 0 leaves rowsFromVisma
            ' empty for the rate choice below.
            Dim rowCount As Integer = getDoubleAsInteger(pData, 37)
            For i = 0 To rowCount - 1
                Dim rowData As Integer
                ' Each row gets its own handle from AdkGetRowData. Only its foreign amount (field
                ' 10) and local amount (field 9) are taken, converted to Decimal.
                adkResult = Api.AdkGetRowData(pData, i, rowData)
                If (CInt((adkResult.lRc)) <> 0) Then
                    handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
                End If
                Dim row_in_foreign_currency As Double
                adkResult = Api.AdkGetNumeric(rowData, 10, row_in_foreign_currency)
                If (CInt((adkResult.lRc)) <> 0) Then
                    handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
                End If
                Dim row_in_local_currency As Double
                adkResult = Api.AdkGetNumeric(rowData, 9, row_in_local_currency)
                If (CInt((adkResult.lRc)) <> 0) Then
                    handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
                End If
                rowsFromVisma.Add(New ZalsaLio.Core.Types.__SupplierInvoice.SupplierInvoiceLocalCurrencyLine(CDec(row_in_foreign_currency), CDec(row_in_local_currency)))
            Next

            ' Decide what rate to use
            Dim raterow = ZalsaLio.Core.Types.__SupplierInvoice.SupplierInvoiceLocalCurrencyRate.Select(ZalsaLio.Core.Types.__SupplierInvoice.SupplierInvoiceLocalCurrencyRate.FromRateAndUnit(CDec(visma_invoice_rate), CDec(visma_invoice_rate_unit)), rowsFromVisma)

            ' Attempt setting local sum
            If Not raterow.Rate.HasValue Then
                ' With no usable rate, the raw invoice rate, unit and row count are reported in
                ' invariant culture, so 1.5 shows with a dot on any locale; nothing is stored.
                Dim ratetxt As String = visma_invoice_rate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Dim rateunittxt As String = visma_invoice_rate_unit.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Return $"{vbNewLine}Local sum: no rate in Visma Administration (CURRENCY_RATE: {ratetxt}, CURRENCY_UNIT: {rateunittxt}, rows: {rowCount})"
            End If
            ' Only a chosen rate reaches setSupplierinvoiceLocalSum. The returned text names that
            ' rate and the raterow.Source it came from.
            setSupplierinvoiceLocalSum(conn3, int_supplierinvoice, raterow.Rate.Value)
            Dim usingRateTxt = raterow.Rate.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Return $"{vbNewLine}Local sum: rate {usingRateTxt} from the {raterow.Source} ({fortnoxInvoiceCurrencyCodeInVisma}) given to setSupplierinvoiceLocalSum"

        Catch ex As Exception
            ' handleAdkError throws on any failed ADK call above, so every such failure lands here
            ' and becomes an error line instead of propagating.
            Log.Error(ex, "VISMA ERROR: Failed to set the local-currency sum on supplierinvoice {id}", int_supplierinvoice)
            Return $"{vbNewLine}Local sum: error {ex.Message}"
        Finally
            ' Runs on every path, including the early currency-mismatch return, so a handle that
            ' was created is released.
            If pData <> 0 Then Api.AdkDeleteStruct(pData)
        End Try
    End Function
    ''' <summary>
    ''' Reads a numeric ADK field and converts it through its string form, so 3 becomes "3" and then
    ''' 3. A value with a fraction, such as 2.5, makes Integer.Parse throw a FormatException. This
    ''' method uses the shared adkError variable rather than a local one.
    ''' </summary>
    Private Function getDoubleAsInteger(pdata As Integer, fieldId As Integer) As Integer
        Dim retValue As Double

        adkError = Api.AdkGetNumeric(pdata, fieldId, retValue)
        If (CInt((adkError.lRc)) <> 0) Then
            handleAdkError(adkError, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
        End If
        Return Integer.Parse(CStr(retValue))
    End Function
    ''' <summary>
    ''' Never returns. It builds "ADK: Fel #&lt;lRc&gt;, &lt;error text&gt;, &lt;message&gt;" and
    ''' throws a CriticalApplicationException for return code 110 or a plain Exception for any other
    ''' code. Callers call it only on a nonzero lRc, so code after that check runs only when the ADK
    ''' call succeeded.
    ''' </summary>
    Sub handleAdkError(adkError, adkErrtype, Optional message = "")
        Dim errMessage As String
        Dim melroroError
        Dim localAdkError As Api.ADKERROR = adkError
        ' AdkGetErrorText turns the code into text in the language chosen by adkErrtype; every
        ' caller in this module passes ERR_TEXT_LANG.
        errMessage = Api.AdkGetErrorText(localAdkError, CInt(adkErrtype))
        melroroError = "ADK: Fel #" & adkError.lRc & ", " & errMessage & ", " & message
        If adkError.lRc = 110 Then
            Throw New ZalsaLio.Core.SharedKernel.Exceptions.CriticalApplicationException(melroroError)
        Else
            Throw New Exception(melroroError)
        End If
    End Sub
    ''' <summary>
    ''' Writes fieldValue into field fieldId of handle pData, using the setter that matches the
    ''' field's ADK type. It returns "fieldname=value" plus a new line, for building a log of what
    ''' was written. A value equal to Chr(0) means skip: the method returns an empty string without
    ''' touching the handle. databaseId is used only to look up the field name.
    ''' </summary>
    Function setAdkField(pData, databaseId, fieldId, fieldValue)
        Dim retVal
        Dim adkResult As Api.ADKERROR

        If CStr(fieldValue) = Chr(0) Then
            Return ""
        End If
        Dim fieldname = ""
        adkResult = Api.AdkGetFieldName(CInt(databaseId), CInt(fieldId), fieldname)
        If (CInt((adkResult.lRc)) <> 0) Then
            handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
        End If
        Dim fieldtype As ADK_FIELD_TYPE
        adkResult = Api.AdkGetType(CInt(pData), CInt(fieldId), fieldtype)
        If (CInt((adkResult.lRc)) <> 0) Then
            handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
        End If

        If sync_debug Then
            Log.Information("setfield " & fieldname & "[" & fieldId & "] = " & fieldValue)
        End If
        Dim length As Integer
        Dim nulldate As Nullable(Of Date)
        Select Case fieldtype
            Case ADK_FIELD_TYPE.ADK_BOOL
                ' Booleans are read as numbers, so 1 or -1 sets True and 0 sets False.
                adkResult = Api.AdkSetBool(CInt(pData), CInt(fieldId), CInt(fieldValue) <> 0)
            Case ADK_FIELD_TYPE.ADK_STR
                ' kolla längd på string
                adkResult = Api.AdkGetLength(CInt(pData), CInt(fieldId), length)
                If (adkResult.lRc) Then
                    handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
                End If

                ' A string longer than the field is cut to the field's length; "Stockholm Central"
                ' in a 10-character field becomes "Stockholm ".
                fieldValue = Left(CStr(fieldValue), length)
                adkResult = Api.AdkSetStr(CInt(pData), CInt(fieldId), CStr(fieldValue))
            Case ADK_FIELD_TYPE.ADK_NUM
                adkResult = Api.AdkSetDouble(CInt(pData), CInt(fieldId), CDbl(fieldValue))
            Case ADK_FIELD_TYPE.ADK_DATE
                ' DateTime.Parse reads the string with the current culture; text it cannot read
                ' throws before anything is set.
                nulldate = DateTime.Parse(CStr(fieldValue))
                adkResult = Api.AdkSetDate(CInt(pData), CInt(fieldId), nulldate)
        End Select
        ' This single check after the Select covers whichever setter ran.
        If (CInt((adkResult.lRc)) <> 0) Then
            handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
        End If
        ' For dates the parsed value is echoed, so the returned line shows how the input string
        ' was interpreted.
        If fieldtype = ADK_FIELD_TYPE.ADK_DATE Then
            retVal = fieldname & "=" & nulldate & vbNewLine
        Else
            retVal = fieldname & "=" & fieldValue & vbNewLine
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Reads field number field (passed as text) from the current record and returns it as SQL
    ''' literal text. Strings come back escaped and quoted, numbers with a dot decimal, booleans as
    ''' 1 or 0, and dates quoted or as the bare word null. With wrapStrings False, strings and dates
    ''' come back unquoted. A type outside these four keeps the starting value: an empty quoted
    ''' string, or empty text.
    ''' </summary>
    Public Function getAdkValue(pData As Integer, field As String, Optional throwexceptiononerror As Boolean = False, Optional wrapStrings As Boolean = True)
        getAdkValue = IIf(wrapStrings, "''", "")
        Dim adkResult As Api.ADKERROR
        Dim length As Integer = 0
        Dim fieldtype As ADK_FIELD_TYPE
        adkResult = Api.AdkGetType(pData, Integer.Parse(field), fieldtype)
        Select Case fieldtype
            Case ADK_FIELD_TYPE.ADK_STR
                Dim str As String = ""
                adkResult = Api.AdkGetStr(pData, Integer.Parse(field), str)
                getAdkValue = IIf(wrapStrings, "'" & toSQLstr(str) & "'", toSQLstr(str))
            Case ADK_FIELD_TYPE.ADK_NUM
                Dim num As Double
                adkResult = Api.AdkGetNumeric(pData, Integer.Parse(field), num)
                ' Any comma in the text from toSQLstr is replaced with a dot, so 12,5 becomes 12.5
                ' for SQL.
                getAdkValue = Replace(toSQLstr(num), ",", ".")
            Case ADK_FIELD_TYPE.ADK_BOOL
                Dim bool As Boolean
                adkResult = Api.AdkGetBool(pData, Integer.Parse(field), bool)
                getAdkValue = IIf(bool, 1, 0)
            Case ADK_FIELD_TYPE.ADK_DATE
                ' kolla längd på date

                adkResult = Api.AdkGetLength(pData, Integer.Parse(field), length)
                If (adkResult.lRc) Then
                    handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
                End If
                Dim dat As Nullable(Of DateTime)
                ' When the field's length is 8 the value is passed through RemoveTimeStamp; any
                ' other length keeps the value as read.
                If length = 8 Then
                    adkResult = Api.AdkGetDate(pData, Integer.Parse(field), dat)
                    dat = dat.RemoveTimeStamp
                Else
                    adkResult = Api.AdkGetDate(pData, Integer.Parse(field), dat)
                End If
                ' An empty date becomes the unquoted SQL null, whatever wrapStrings is.
                If IsNothing(dat) Then
                    getAdkValue = "null"
                Else
                    getAdkValue = IIf(wrapStrings, "'" & toSQLstr(dat) & "'", toSQLstr(dat))
                End If
        End Select
        ' Only the last ADK call is checked: the value read or, for an unmatched type, AdkGetType.
        ' Both branches throw. With throwexceptiononerror set the exception is a bare "ADK Error";
        ' otherwise it is handleAdkError's detailed exception.
        If (CInt((adkResult.lRc)) <> 0) Then
            If throwexceptiononerror Then
                Throw New Exception("ADK Error")
            Else
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If

        End If
    End Function


    ''' <summary>
    ''' Reads field ids 0 to 500 in order and stops at the first one that throws, keeping every
    ''' value read before it. The dictionary therefore holds a run of ids starting at 0, and it is
    ''' empty if field 0 fails.
    ''' </summary>
    Public Function getAllAdkFieldValues(pData As Integer) As Dictionary(Of Integer, Object)
        Dim adkFieldValueList As New Dictionary(Of Integer, Object)
        Dim tempvalue

        Try
            For counter = 0 To 500
                tempvalue = getAdkValue(pData, CStr(counter))
                adkFieldValueList.Add(counter, tempvalue)
            Next
        Catch ex As Exception
            ' do nothing
        End Try
        Return adkFieldValueList
    End Function

    ''' <summary>
    ''' Creates an ADK handle for objType and returns it through pData. It positions the handle on
    ''' the first record to sync: the first by date stamp on a resync or with no last-sync time,
    ''' otherwise the record found from the last sync time. That positioning result is returned
    ''' unchecked, so the caller must test lRc before reading. The handle is not freed here, and
    ''' timestampField is also handed back by reference.
    ''' </summary>
    Public Function getAdkRecords(ByRef pData As Object,
                                   objType As Object,
                                   time_syncs As Object,
                                   resync As Object,
                                   table As Object,
                                   int_company As Object,
                                   ByRef timestampField As Object,
                                   yearid As Object,
                                   Optional timeOffset As Object = -30) As Api.ADKERROR

        pData = Api.AdkCreateData(CInt(objType))
        Dim adkResult As Api.ADKERROR
        ' For objType 65, field 0 is set to yearid first, and such handles skip the table wipe
        ' below.
        If objType = 65 Then
            adkResult = Api.AdkSetStr(CInt(pData), 0, CStr(yearid))
            If adkResult.lRc Then
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If
        End If

        ' A resync first deletes the company's rows from table, except rows flagged int_nodelete.
        ' This step is skipped for objType 65 and for the article table.
        If resync AndAlso (objType <> 65 And table <> "article") Then
            query = New SqlCommand("delete from " & table & " where isnull(int_nodelete, 0) = 0 and int_company = @int_company", conn2)
            query.Parameters.AddWithValue("@int_company", int_company)
            query.ExecuteNonQuery()
        End If
        adkResult = Api.AdkGetTimestampFieldId(CInt(pData), timestampField)
        ' A timestamp field id of 66 is replaced with 94. The lRc check for AdkGetTimestampFieldId
        ' comes after this swap.
        If timestampField = 66 Then
            timestampField = 94
        End If

        If adkResult.lRc Then
            handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
        End If
        adkResult = Api.AdkSetSortOrder(CInt(pData), ADK_SORT_ORDER.SortOnDateStamp)
        If (CInt((adkResult.lRc)) <> 0) Then
            handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
        End If

        ' A DBNull last-sync time or a resync starts at the first record in date-stamp order.
        If IsDBNull(time_syncs) Or resync Then
            adkResult = Api.AdkFirst(CInt(pData))
        Else
            Dim nulldate As Nullable(Of Date) = CDate("1970-01-01 01:00:00")
            Dim timeoffsetDate As Nullable(Of Date)
            ' A last-sync time equal to 1970-01-01 01:00 starts the search from 2000-01-01 01:00
            ' instead, with no offset applied.
            If time_syncs = nulldate Then
                timeoffsetDate = CDate("2000-01-01 01:00:00")
            Else
                ' Apply timeOffset to compensate for UTC/GMT+1 differences
                timeoffsetDate = (DateTime.Parse(CStr(time_syncs))).AddMinutes(CDbl(timeOffset))
            End If
            ' Otherwise the default timeOffset of -30 moves the start back half an hour, so a last
            ' sync at 10:00 searches from 09:30.
            adkResult = Api.AdkSetTimestamp(CInt(pData), CInt(timestampField), timeoffsetDate)
            If (CInt((adkResult.lRc)) <> 0) Then
                handleAdkError(adkResult, ADK_ERROR_TEXT_TYPE.ERR_TEXT_LANG)
            End If
            adkResult = Api.AdkFind2(CInt(pData), True)
        End If

        ' On a resync, or with no last-sync time, this is AdkFirst's result; otherwise it is
        ' AdkFind2's.
        Return adkResult
    End Function
End Module
