' Helpers for the NAV import: they copy NAV customer content into imported_customer rows, find or
' create unit values, keep article import links in step with article numbers, and build the date
' filters and start date for incremental runs or full resyncs. A full resync goes through
' GetFromDate, which deletes the company's rows in the target table that aren't protected by
' int_nodelete and then returns a fixed early date. Incremental runs start from the stored last
' sync time given by GetLastSyncTimeOrDefault, and their filters begin one day before the
' from-date. PurgeExpiredPrices removes expired imported prices in batches and saves after each
' batch.
Imports System.Data.Entity
Imports Serilog
Imports ZalsaLio.Data.Models

Partial Module NavIntegration
    Private Function GetOrAddUnitInDb(db As MelroroContext, unitName As String, articleUnitId As Integer) As Data.object_value
        ' The match is by name within articleUnitId. The new unit's int_no is one
        ' above the highest int_no within articleUnitId.
        Dim unitInDb = db.object_value.FirstOrDefault(Function(v) v.int_property = articleUnitId AndAlso v.str_name = unitName)
        ' No unit with this name exists for articleUnitId, so a new one is created. For example,
        ' if the existing units there have int_no 1, 2 and 5, the new unit gets 6.
        If unitInDb Is Nothing Then
            Dim maxId = db.object_value _
                .Where(Function(v) v.int_property = articleUnitId) _
                .Max(Function(v) v.int_no)
            Dim unit As New Data.object_value() With {
                .int_property = articleUnitId,
                .int_no = maxId + 1,
                .str_name = unitName,
                .str_cssclass = "",
                .int_sort = 0,
                .str_parameter = "precision=0,1",
                .str_access = "",
                .time_created = Now(),
                .str_icon = ""
            }
            ' Saving right away matters because the lookup above queries the database. Without it,
            ' a second call with the same name before a save would not find this unit and would
            ' add a duplicate.
            unitInDb = db.object_value.Add(unit)
            db.SaveChanges()
        End If
        Return unitInDb
    End Function


    ''' <summary>
    ''' Only changes tracked entities here. The new or updated link is written only when the caller
    ''' later calls SaveChanges on the same context.
    ''' </summary>
    Private Sub UpdateImportedArticleLink(db As MelroroContext, article As Data.Models.article, intCompany As Integer)
        Dim link = db.article_imported_link.FirstOrDefault(Function(x) x.int_company = intCompany And x.int_article = article.id And x.str_imported_articleno <> Nothing)
        If link Is Nothing Then
            link = New Data.article_imported_link() With {
                .int_company = intCompany,
                .str_imported_articleno = article.str_no,
                .str_imported_salaryarticleno = "",
                .int_article = article.id}
            db.article_imported_link.Add(link)
        Else
            ' The entity is marked Modified only when the stored article number differs, so an
            ' unchanged link causes no update.
            If link.str_imported_articleno <> article.str_no Then
                link.str_imported_articleno = article.str_no
                db.Entry(link).State = EntityState.Modified
            End If
        End If
    End Sub

    Private Sub LogProgressStatus(resourceName As String, processedEntriesCount As Integer, entriesReadCount As Object)
        ' A count of zero means the first batch is about to run. Later calls report the running
        ' total already imported along with the size of the next batch.
        If processedEntriesCount = 0 Then
            Log.Information($"{resourceName}: Starting to import entries. Processing {entriesReadCount} entries.")
        Else
            Log.Information($"{resourceName}: Imported {processedEntriesCount} entries. Processing next {entriesReadCount} entries.")
        End If
    End Sub

    Friend Sub PurgeExpiredPrices(intCompany As Integer)
        Log.Information("Purging expired prices.")
        Dim takeLimit = 100
        Try
            Using db = CreateMelroroContext()
                ' Assigning a no-op to Database.Log keeps Entity Framework's SQL text out of the
                ' log during the batched deletes.
                db.Database.Log = Sub(s) Return

                Dim now = GetDateTimeNow()
                Dim recordsToRemove As List(Of imported_price)
                ' Each pass fetches up to takeLimit matching rows, removes them and saves. Removed
                ' rows no longer match, so the next query returns the next batch. For example, 250
                ' expired prices are removed as 100, 100 and 50, and the fourth query returns
                ' none, which ends the loop.
                Do
                    recordsToRemove = db.imported_price _
                        .Where(Function(p) p.int_company = intCompany And
                                   If(p.int_nodelete, 0) < 1 And p.date_end IsNot Nothing And
                                   p.date_end < now) _
                        .Take(takeLimit) _
                        .ToList()

                    If recordsToRemove.Any() Then
                        db.imported_price.RemoveRange(recordsToRemove)
                        db.SaveChanges()
                        Log.Information($"Removed {recordsToRemove.Count} expired prices: {{@expiredPrices}}", recordsToRemove)
                    End If
                Loop While recordsToRemove.Any()
            End Using
        Catch ex As Exception
            ' Batches saved before the failure stay deleted. Only the failing batch is lost, and
            ' the cause is kept as the inner exception.
            Throw New Exception("Removing expired price failed.", ex)
        End Try
    End Sub

    Public Sub LogSyncStart(syncDisplayName As String)
        Log.Information($"{syncDisplayName} starting.")
    End Sub

    Public Sub LogSyncComplete(syncDisplayName As String)
        Log.Information($"{syncDisplayName} completed.")
    End Sub

    Public Function GetSyncDisplayName(name As String) As String
        ' The prefix check ignores case, so "externalSyncNav" and "EXTERNALSYNCNav" both give
        ' "Nav". A name equal to the prefix gives an empty string.
        If name.StartsWith("externalSync", StringComparison.InvariantCultureIgnoreCase) Then
            Return name.Substring("externalSync".Length)
        Else
            Return name
        End If
    End Function

    ''' <summary>
    ''' Applies the same field mapping as MapToImportedCustomer to an existing row. It leaves
    ''' int_company and str_no alone, since they identify the row. Phone, fax and mobile are always
    ''' cleared.
    ''' </summary>
    Private Sub SetDataOnCustomerInDb(properties As Integration.Dynamics.Nav.Models.Content, customerInDb As Data.imported_customer)
        customerInDb.str_corporateno = properties("Registration_No")
        customerInDb.str_assigner = properties("Name")
        customerInDb.str_invoice_address1 = properties("Address")
        customerInDb.str_invoice_address2 = properties("Address_2")
        customerInDb.str_invoice_postcode = properties("Post_Code")
        customerInDb.str_invoice_city = properties("City")
        customerInDb.str_invoice_phone = ""
        customerInDb.str_pricelist = properties("Price_List")
        customerInDb.str_invoice_fax = ""
        customerInDb.str_invoice_mobile = ""
        customerInDb.str_invoice_email = properties("E_Mail")
        ' Only the exact posting group "BYGG" sets int_buildservice to 1.
        customerInDb.int_buildservice = IIf(properties("VAT_Bus_Posting_Group") = "BYGG", 1, 0)
        customerInDb.str_paycond = properties("Payment_Terms_Code")
        customerInDb.str_vatno = properties("VAT_Registration_No")
        customerInDb.str_customer_category = properties("BusinessArea")
        customerInDb.str_bookkeeping_template = properties("Gen_Bus_Posting_Group")
        ' Any non-blank Blocked value marks the customer inactive.
        customerInDb.int_inactive = IIf(properties("Blocked").Trim() = "", 0, 1)
        ' The null-conditional call makes a missing Manually_Invoice value give 0. Any casing of
        ' "true" gives 1.
        customerInDb.int_manualexport = IIf(properties("Manually_Invoice")?.ToLower() = "true", 1, 0)
    End Sub

    Private Function MapToImportedCustomer(int_company As Integer, properties As Integration.Dynamics.Nav.Models.Content) As Data.imported_customer
        Dim customerInDb As Data.imported_customer
        customerInDb = New Data.imported_customer()
        customerInDb.int_company = int_company
        customerInDb.str_no = properties("No")
        customerInDb.str_corporateno = properties("Registration_No")
        customerInDb.str_assigner = properties("Name")
        customerInDb.str_invoice_address1 = properties("Address")
        customerInDb.str_invoice_address2 = properties("Address_2")
        customerInDb.str_invoice_postcode = properties("Post_Code")
        customerInDb.str_invoice_city = properties("City")
        customerInDb.str_invoice_phone = ""
        customerInDb.str_pricelist = properties("Price_List")
        customerInDb.str_invoice_fax = ""
        customerInDb.str_invoice_mobile = ""
        customerInDb.str_invoice_email = properties("E_Mail")
        customerInDb.int_buildservice = IIf(properties("VAT_Bus_Posting_Group") = "BYGG", 1, 0)
        customerInDb.str_paycond = properties("Payment_Terms_Code")
        customerInDb.str_vatno = properties("VAT_Registration_No")
        customerInDb.str_customer_category = properties("BusinessArea")
        customerInDb.str_bookkeeping_template = properties("Gen_Bus_Posting_Group")
        customerInDb.int_inactive = IIf(properties("Blocked").Trim() = "", 0, 1)
        customerInDb.int_manualexport = IIf(properties("Manually_Invoice")?.ToLower() = "true", 1, 0)
        Return customerInDb
    End Function

    Private Function GetFilterString(resynk As Boolean, fromDate As DateTime) As String
        Dim filter = ""
        ' A resync returns an empty filter, which puts no date limit on the fetch. Otherwise the
        ' window runs from the day before fromDate to the day after today, using dates only. This
        ' keeps changes from fromDate's own day and today inside the strict gt/lt bounds.
        If Not resynk Then
            filter = String.Format("Last_Date_Modified gt DateTime'{0}' and Last_Date_Modified lt DateTime'{1}'", fromDate.AddDays(-1).ToString("yyyy-MM-dd"), DateTime.Now.AddDays(1).ToString("yyyy-MM-dd"))
        End If
        Return filter
    End Function

    Private Function GetFilterStringPostingDate(resynk As Boolean, fromDate As DateTime) As String
        Dim filter = ""
        If resynk Then
            filter = String.Empty
        Else
            ' As in GetFilterString, the day before fromDate is sent so that entries whose posting
            ' date equals fromDate's day are included.
            filter = String.Format("Posting_Date gt DateTime'{0}'", fromDate.AddDays(-1).ToString("yyyy-MM-dd"))
        End If
        Return filter
    End Function

    Private Function GetFromDate(table As String, lastSynkTime As DateTime, resynk As Boolean, int_company As Integer) As DateTime
        Dim fromDate = lastSynkTime
        If resynk Then
            Log.Information("resynk")
            ' Delete old rows that aren't marked int_nodelete so we can get a full list without deleted items.
            If table <> "article" And table <> "imported_discount" Then
                Using conn As New SqlClient.SqlConnection(dsn)
                    ' The table name is bracket-quoted with any "]" doubled, and the company id is
                    ' passed as a parameter.
                    Dim sqlStr As String = String.Format("delete from [{0}] where isnull(int_nodelete, 0) = 0 And int_company = @int_company", table.Replace("]", "]]"))
                    conn.Open()
                    Dim deleg = New SqlClient.SqlCommand(sqlStr, conn)
                    deleg.Parameters.AddWithValue("@int_company", int_company)
                    deleg.ExecuteNonQuery()
                End Using
            End If

            ' The fixed early date makes the later filters cover all history. A non-resync call
            ' returns lastSynkTime unchanged.
            fromDate = DateTime.Parse("1980-01-02")
        End If
        Return fromDate
    End Function

    Private Function GetLastSyncTimeOrDefault(defaultDate As DateTime, callerName As String) As DateTime
        Dim lastSync = externalSyncConfig.Sync
        If sync_debug Then
            Log.Information($"{NameOf(GetLastSyncTimeOrDefault)}: Called from {callerName}, externalSyncConfig '{If(lastSync?.ToString(), "Null")}'.")
        End If

        ' Both a missing Sync value and DateTime.MinValue count as never synced, and either one
        ' makes the function return defaultDate.
        Dim isNull? As Boolean = lastSync Is Nothing OrElse lastSync = DateTime.MinValue
        If isNull Then
            Return defaultDate
        End If

        Return externalSyncConfig.Sync.Value
    End Function
End Module
