' Imports Fortnox prices into the imported_price table and reads accrual data for companies and
' supplier invoices. The price import requests the price list page by page, sorted by article
' number, then fetches each price on its own. It updates the matching row, keyed on article
' number, price list and company, or inserts a new one. On a resync no modified-since filter is
' set and every price is inserted without an update attempt. The sync time is written only after
' every page has been handled; any early exit skips it.
Imports ZalsaLio
Imports ZalsaLio.ExternalSync
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary

Partial Module MelroroFortnox3

    Private Sub InvokeFortnox3PriceImport(ByVal externalSyncConfig As ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig)

        Call SetConnectionCredentials(externalSyncConfig)

        Dim syncStartTime As DateTime
        Dim resync As Boolean
        ' The resync flag controls both the LastModified filter below and whether rows are updated
        ' or only inserted.
        resync = __global__externalSyncConfig.Status = ZalsaLio.Core.Types.Enums.SyncStatus.Resync
        syncStartTime = initSync(resync, "imported_price")

        Dim Connector As New ExternalSync.Fortnox.APILibrary.Connectors.PriceConnector

        Dim prices As ExternalSync.Fortnox.APILibrary.Entities.Prices

        If resync = False Then
            ' On incremental runs only prices changed since the tolerance-adjusted start time are
            ' listed.
            DirectCast(Connector, ExternalSync.Fortnox.APILibrary.EntityConnector(Of Entities.Price, Entities.Prices, Sort.By.Price)).LastModified = ModiefiedTolerance(syncStartTime)
        End If
        Connector.RequestXml = True
        Connector.ResponseXml = True

        Dim page As Integer = 1
        ' With 500 per page, a reported TotalPages of 3 means pages 1, 2 and 3 are requested, and
        ' the loop stops when page reaches 4. Because this is a Do…Loop While, page 1 is always
        ' requested, even when TotalPages is 0.
        Dim pagelimit As Integer = 500
        Dim totalResources As Integer
        Dim nr = 0
        Dim updatedRows As Integer

        Do
            ' Paging and sorting are reapplied before every Find. Ascending article-number order
            ' keeps the page contents in a consistent sequence.
            DirectCast(Connector, ExternalSync.Fortnox.APILibrary.EntityConnector(Of Entities.Price, Entities.Prices, Sort.By.Price)).Page = page
            DirectCast(Connector, ExternalSync.Fortnox.APILibrary.EntityConnector(Of Entities.Price, Entities.Prices, Sort.By.Price)).Limit = pagelimit
            DirectCast(Connector, ExternalSync.Fortnox.APILibrary.EntityConnector(Of Entities.Price, Entities.Prices, Sort.By.Price)).SortBy = Fortnox.APILibrary.Sort.By.Price.ArticleNumber
            DirectCast(Connector, ExternalSync.Fortnox.APILibrary.EntityConnector(Of Entities.Price, Entities.Prices, Sort.By.Price)).SortOrder = Fortnox.APILibrary.Sort.Order.Ascending

            Try
                ' An IO or web failure ends the whole import, like a failed list request below.
                prices = Connector.Find()

            Catch ioEx As System.IO.IOException
                Serilog.Log.Error(ioEx, ioEx.Message)
                Exit Sub
            Catch wEx As System.Net.WebException
                Serilog.Log.Error(wEx, wEx.Message)
                Exit Sub
            End Try

            ' A list-level API error ends the import here, so UpdateSyncTime is not called.
            If Connector.HasError Then
                Serilog.Log.Error("ERROR externalSyncImportFortnox3Price: " & Connector.Error.Message)
                Exit Sub
            End If

            totalResources = prices.TotalResources

            For Each obj As Entities.PriceSubset In prices.PriceSubset
                Dim price As Entities.Price
                Try
                    ' Each subset entry is fetched by price list, article number and from-quantity
                    ' "0". An exception only skips that one item, and the loop carries on with the
                    ' rest.
                    price = Connector.Get(obj.PriceList, obj.ArticleNumber, "0")
                Catch ex As Exception
                    Serilog.Log.Error(ex, "ERROR externalSyncImportFortnox3Price: " & ex.Message)
                    Serilog.Log.Information("priceItem: ArticleNumber: " & obj.ArticleNumber & ", FromQuantity: " & obj.FromQuantity & ", Price: " & obj.Price & ", PriceList: " & obj.PriceList & ", url: " & obj.url)
                    nr += 1
                    Continue For
                End Try

                ' A connector error on a single price is logged and the item is skipped without
                ' touching the table.
                If Connector.HasError Then
                    If Connector.HasError Then
                        Serilog.Log.Information(String.Format("Fortnox Error on price import: {0}", Connector.Error.Message))
                    Else
                        nr = nr + 1
                    End If
                Else
                    updatedRows = 0
                    Dim sqlcmd As String = ""

                    ' Incremental runs first try to update the existing row for this article,
                    ' price list and company.
                    If resync = False Then
                        sqlcmd = "update imported_price set dec_price = @dec_price, date_modified = getdate() where str_no = @str_no and str_pricelist = @str_pricelist and int_company = @int_company"

                        query = New SqlClient.SqlCommand(sqlcmd, conn2)
                        query.Parameters.AddWithValue("@dec_price", Left(toSQLdec(price.PriceValue), 20))
                        query.Parameters.AddWithValue("@str_no", Left(price.ArticleNumber, 20))
                        query.Parameters.AddWithValue("@str_pricelist", If(price.PriceList, String.Empty))
                        query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                        updatedRows = query.ExecuteNonQuery
                    End If

                    ' An insert happens when the update matched no row, or on a resync, where
                    ' updatedRows stays 0.
                    If updatedRows = 0 Then
                        sqlcmd = "INSERT INTO imported_price (str_pricelist, str_no, dec_price, int_company,date_modified) values (@str_pricelist, @str_no, @dec_price, @int_company, getdate())"
                        query = New SqlClient.SqlCommand(sqlcmd, conn2)
                        query.Parameters.AddWithValue("@str_pricelist", Left(price.PriceList, 20))
                        query.Parameters.AddWithValue("@str_no", Left(price.ArticleNumber, 20))
                        query.Parameters.AddWithValue("@dec_price", toSQLdec(price.PriceValue))
                        query.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                        updatedRows = query.ExecuteNonQuery
                    End If

                    ' More than one affected row means the key matched several existing rows. This
                    ' is only logged and the import continues.
                    If updatedRows > 1 Then
                        Serilog.Log.Information("WARNING! externalSyncImportFortnox3Price: updatedRows = " & updatedRows & " on " & sqlcmd)
                    End If

                    nr += 1


                End If
            Next
            page += 1
        Loop While page <= toSQLint(prices.TotalPages)
        ' This is reached only when every page was listed without an exception or list-level
        ' error.
        Call RekylSyncHandler.UpdateSyncTime(externalSyncConfig)


    End Sub

    ''' <summary>
    ''' Returns the company's str_accrualaccounts value, or an empty string when no company row has
    ''' that id. It uses its own connection but shares the module-level rs2 reader.
    ''' </summary>
    Private Function GetRekylCompanySettingsForAccrualAccounting(companyId As Integer) As String
        Dim str_accrualaccounts As String = ""
        Using connection = New SqlClient.SqlConnection(dsn)
            Dim sqlCmd = "select str_accrualaccounts from company where id = " & companyId & ""
            Using command = New SqlClient.SqlCommand(sqlCmd, connection)
                connection.Open()
                rs2 = command.ExecuteReader
                If rs2.Read() Then
                    str_accrualaccounts = rs2("str_accrualaccounts")
                End If
                rs2.Close()
            End Using
        End Using
        Return str_accrualaccounts
    End Function

    ''' <summary>
    ''' Sums accrual debits per project for one supplier invoice. On a connector error it logs and
    ''' continues. A Nothing result gives an empty dictionary.
    ''' </summary>
    Private Function GetSupplierInvoiceAccrual(supplierInvoiceNumber As String) As Dictionary(Of String, Decimal)
        Dim Connector As New ExternalSync.Fortnox.APILibrary.Connectors.SupplierInvoiceAccrualConnector
        Connector.RequestXml = True
        Connector.ResponseXml = True

        Dim supplierInvoiceAccrual As ExternalSync.Fortnox.APILibrary.Entities.SupplierInvoiceAccrual = Connector.Get(supplierInvoiceNumber)
        If Connector.HasError Then
            Serilog.Log.Error($"Error on Get supplierinvoiceAccruals on invoice {supplierInvoiceNumber}: ({Connector.Error.Code}) - {Connector.Error.Message}")
        End If

        Dim result As New Dictionary(Of String, Decimal)

        If Not supplierInvoiceAccrual Is Nothing Then
            Dim times As String = supplierInvoiceAccrual.Times
            Dim dblDebet As Double
            Dim decDebet As Decimal
            For Each supplierInvoiceAccrualRow In supplierInvoiceAccrual.SupplierInvoiceAccrualRows
                ' This is a string comparison, so only a Debit of exactly "0" is skipped. A value
                ' such as "0.00" is still processed.
                If Not supplierInvoiceAccrualRow.Debit = "0" Then
                    Dim projectNumber = supplierInvoiceAccrualRow.Project
                    ' The period is swapped for a comma before CDec, so parsing relies on a
                    ' culture that uses a comma decimal separator. For example, Debit "125.50"
                    ' with Times "4" becomes 125,50 × 4 = 502.
                    dblDebet = CDec(Replace(supplierInvoiceAccrualRow.Debit, ".", ",")) * times
                    decDebet = CDec(dblDebet)
                    ' Rows for the same project accumulate. Debits of 100 and 50 for project P1
                    ' with Times 2 give P1 = 300.
                    If result.ContainsKey(projectNumber) = False Then
                        result.Add(projectNumber, decDebet)
                    Else
                        result(projectNumber) += decDebet
                    End If
                End If
            Next
        End If

        Return result

    End Function

End Module
