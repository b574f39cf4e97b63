' Helpers for importing customers, prices, articles and units from an external source into the
' MelroroContext database. They find or create unit values, keep article import links current,
' purge expired imported prices in batches, and map a customer's Content fields onto
' imported_customer rows. Other helpers build date filter strings for the source queries and work
' out the sync start date. The start date comes from the shared MelroroCommon.externalSyncConfig,
' and on a resync GetFromDate first deletes the company's deletable rows and then restarts from a
' fixed early date. Progress and sync start and end are logged through Serilog.
Imports System.Data.Entity
Imports System.Xml.Serialization
Imports Ionic.Zip
Imports MelroroCore
Imports MelroroCore.modules
Imports ZalsaLio.Container
Imports ZalsaLio.Core.Interfaces.Infrastructure
Imports ZalsaLio.Core.Types.Interfaces
Imports ZalsaLio.Core.Types.Types.Enum.ExternalSync
Imports ZalsaLio.Core.Types.Types.Enum.Translation
Imports ZalsaLio.Data
Imports ZalsaLio.Data.Models
Imports ZalsaLio.ExternalSync.Agresso
Imports ZalsaLio.ExternalSync.Postmark.Models
Imports ZalsaLio.Integration.Dynamics.Nav.Models
Imports ZalsaLio.Integration.Dynamics.Nav.Models.xml
Imports ZalsaLio.Services.Article
Imports ZalsaLio.Services.ArticleService
Imports ZalsaLio.Services.Comment
Imports ZalsaLio.Services.CompanySettingsService
Imports ZalsaLio.Services.Data
Imports ZalsaLio.Services.IfMaxTransaction
Imports TorraNor.NavConfig
Imports Serilog
Imports System.Text.Json.Serialization
Imports System.Text.Json

Partial Module NavIntegration


    ''' <summary>
    ''' Returns the existing unit with this name under the given property, or creates and saves a
    ''' new one. Because the new row is saved at once, later calls in the same run find it by name
    ''' instead of adding a duplicate.
    ''' </summary>
    Private Function GetOrAddUnitInDb(db As MelroroContext, unitName As String, ByVal articleUnitId As Integer) As object_value
        ' The match is on name, among the object_value rows under this unit property.
        Dim doesUnitExist As object_value =
            db.object_value.FirstOrDefault(Function(v) v.int_property = articleUnitId AndAlso v.str_name = unitName)

        If doesUnitExist Is Nothing Then

            ' The new number is one above the highest int_no already used under this property. For
            ' example, existing numbers 1, 2 and 5 give 6, so gaps are never reused.
            Dim nextUnitNo As Integer? = db.object_value _
                .Where(Function(v) v.int_property = articleUnitId) _
                .Max(Function(v) v.int_no)

            Dim newUnit = New object_value With {
                .int_property = articleUnitId,
                .int_no = nextUnitNo + 1,
                .str_name = unitName,
                .str_cssclass = "",
                .int_sort = 0,
                .str_parameter = "precision=0,1",
                .str_access = "",
                .time_created = Now,
                .str_icon = ""
            }

            Dim databaseUnit As object_value = db.object_value.Add(newUnit)
            ' Saved here rather than by the caller, so the returned entity is persisted and
            ' carries its generated values.
            db.SaveChanges()

            doesUnitExist = databaseUnit
        End If

        Return doesUnitExist
    End Function

    ''' <summary>
    ''' Adds or updates the company's import link for an article but does not call SaveChanges. The
    ''' caller must save for the change to reach the database.
    ''' </summary>
    Private Sub UpdateImportedArticleLink(db As MelroroContext,
                                          article As ZalsaLio.Data.Models.article,
                                          intCompany As Int32)

        Dim doesLinkExist As article_imported_link =
            db.article_imported_link.FirstOrDefault(Function(x) x.int_company = intCompany And
                                                                x.int_article = article.id And
                                                                x.str_imported_articleno <> Nothing)

        If doesLinkExist Is Nothing Then

            ' A new link copies the article number as the imported number and leaves the salary
            ' article number blank.
            Dim newLink As New article_imported_link With {
                .int_company = intCompany,
                .str_imported_articleno = article.str_no,
                .str_imported_salaryarticleno = "",
                .int_article = article.id
            }

            db.article_imported_link.Add(newLink)
        Else
            ' Update imported link if imported article no has changed
            If doesLinkExist.str_imported_articleno <> article.str_no Then
                doesLinkExist.str_imported_articleno = article.str_no
                ' Setting the entry to Modified makes the next save write the whole link row, not
                ' just the changed number.
                db.Entry(doesLinkExist).State = EntityState.Modified
            End If
        End If

    End Sub

    ''' <summary>
    ''' A processed count of zero means the first batch, so a start message is logged. Later calls
    ''' report the running total, for example "Imported 200 entries. Processing next 100 entries."
    ''' </summary>
    Private Sub LogProgressStatus(resourceName As String, processedEntriesCount As Integer, entriesReadCount As Integer)

        If (processedEntriesCount = 0) Then
            Log.Information($"{resourceName}: Starting to import entries. Processing {entriesReadCount} entries.")
        Else
            Log.Information($"{resourceName}: Imported {processedEntriesCount} entries. Processing next {entriesReadCount} entries.")
        End If
    End Sub

    ''' <summary>
    ''' Deletes the company's expired imported prices, up to 100 per round trip, and repeats until a
    ''' query returns none. Each batch is saved before the next query, so Take always picks from the
    ''' rows still left.
    ''' </summary>
    Friend Sub PurgeExpiredPrices(intCompany As Integer)
        Log.Information("Purging expired prices.")

        Dim batchSize As Integer = 100
        Dim expiredPrices As List(Of imported_price)

        Try
            Using db As MelroroContext = CreateRekylContext()
                ' A no-op logger keeps the generated SQL out of the log output.
                db.Database.Log = Sub(s)
                                  End Sub

                ' The cutoff time is taken once, so every batch uses the same expiry boundary and
                ' the loop can end.
                Dim currentTime As DateTime = GetDateTimeNow()

                Do
                    ' A null int_nodelete counts as 0, so only rows with a flag of 1 or more are
                    ' kept. A price also needs a date_end earlier than the cutoff to be removed.
                    expiredPrices = db.imported_price _
                        .Where(Function(p) p.int_company = intCompany And
                                           If(p.int_nodelete, 0) < 1 And
                                           p.date_end IsNot Nothing And
                                           p.date_end < currentTime) _
                        .Take(batchSize) _
                        .ToList()

                    If expiredPrices.Any() Then
                        db.imported_price.RemoveRange(expiredPrices)
                        db.SaveChanges()
                        Log.Information($"Removed {expiredPrices.Count} expired prices: {{@expiredPrices}}", expiredPrices)
                    End If
                Loop While expiredPrices.Any()
            End Using
        Catch ex As Exception
            ' Any failure is wrapped and rethrown, but batches saved before the failure stay
            ' deleted.
            Throw New Exception("Removing expired price failed.", ex)
        End Try
    End Sub

    Public Sub LogSyncStart(syncDisplayName As String)
        Log.Information($"{syncDisplayName} starting.")
    End Sub

    Public Sub LogSyncComplete(syncDisplayName As String)
        Log.Information($"{syncDisplayName} completed.")
    End Sub

    ''' <summary>
    ''' Strips a leading "externalSync", matched without regard to case, so "ExternalSyncCustomers"
    ''' becomes "Customers". Other names are returned unchanged.
    ''' </summary>
    Public Function GetSyncDisplayName(name As String) As String
        If name.StartsWith("externalSync", StringComparison.InvariantCultureIgnoreCase) Then
            Return name.Substring("externalSync".Length)
        Else
            Return name
        End If
    End Function

    ''' <summary>
    ''' Updates an existing customer with the same field rules as MapToImportedCustomer, except that
    ''' the number and company are not set. A field mapping changed in one must be changed in the
    ''' other too.
    ''' </summary>
    Private Sub SetDataOnCustomerInDb(properties As Content, customerInDb As imported_customer)
        customerInDb.str_corporateno = properties("Registration_No")
        customerInDb.str_assigner = properties("Name")
        customerInDb.str_invoice_address1 = CStr(properties("Address"))
        customerInDb.str_invoice_address2 = CStr(properties("Address_2"))
        customerInDb.str_invoice_postcode = properties("Post_Code")
        customerInDb.str_invoice_city = properties("City")
        customerInDb.str_invoice_phone = ""
        customerInDb.str_pricelist = properties("Price_List")
        customerInDb.str_invoice_fax = ""
        customerInDb.str_invoice_mobile = ""
        customerInDb.str_invoice_email = properties("E_Mail")
        ' Build service is 1 only when the VAT business posting group is exactly "BYGG".
        customerInDb.int_buildservice = IIf(properties("VAT_Bus_Posting_Group") = "BYGG", 1, 0)
        customerInDb.str_paycond = properties("Payment_Terms_Code")
        customerInDb.str_vatno = properties("VAT_Registration_No")
        customerInDb.str_customer_category = properties("BusinessArea")
        customerInDb.str_bookkeeping_template = properties("Gen_Bus_Posting_Group")
        ' Any non-blank Blocked value, after trimming, marks the customer inactive.
        customerInDb.int_inactive = IIf(properties("Blocked").Trim = "", 0, 1)
        ' Manual export is 1 only for "true" in any letter case. A missing value turns into
        ' Nothing through the ?. operator, and Nothing does not equal "true", so the result is 0.
        customerInDb.int_manualexport = IIf(properties("Manually_Invoice")?.ToLower = "true", 1, 0)
    End Sub

    ''' <summary>
    ''' Builds a new, unattached imported_customer for the company. The caller decides whether to
    ''' add it to the context.
    ''' </summary>
    Private Function MapToImportedCustomer(int_company As Int32, properties As Content) As imported_customer
        Dim customer As New imported_customer

        customer.int_company = int_company
        customer.str_no = properties("No")
        customer.str_corporateno = properties("Registration_No")
        customer.str_assigner = properties("Name")
        customer.str_invoice_address1 = CStr(properties("Address"))
        customer.str_invoice_address2 = CStr(properties("Address_2"))
        customer.str_invoice_postcode = properties("Post_Code")
        customer.str_invoice_city = properties("City")
        customer.str_invoice_phone = ""
        customer.str_pricelist = properties("Price_List")
        customer.str_invoice_fax = ""
        customer.str_invoice_mobile = ""
        customer.str_invoice_email = properties("E_Mail")
        customer.int_buildservice = IIf(properties("VAT_Bus_Posting_Group") = "BYGG", 1, 0)
        customer.str_paycond = properties("Payment_Terms_Code")
        customer.str_vatno = properties("VAT_Registration_No")
        customer.str_customer_category = properties("BusinessArea")
        customer.str_bookkeeping_template = properties("Gen_Bus_Posting_Group")
        customer.int_inactive = IIf(properties("Blocked").Trim = "", 0, 1)
        customer.int_manualexport = IIf(properties("Manually_Invoice")?.ToLower = "true", 1, 0)

        Return customer
    End Function

    Private Function GetFilterString(resynk As Boolean, fromDate As DateTime) As String
        Dim filter As String = ""
        If Not resynk Then
            ' The window is widened by one day on each side because the comparisons are exclusive
            ' and only the day is sent. A fromDate on day D gives "gt D-1 and lt today+1", so
            ' changes on D and today are included. On a resync the filter is empty, which applies
            ' no date limit.
            filter = $"Last_Date_Modified gt DateTime'{fromDate.AddDays(-1).ToString("yyyy-MM-dd")}' and Last_Date_Modified lt DateTime'{Date.Now.AddDays(1).ToString("yyyy-MM-dd")}'"
        End If
        Return filter
    End Function

    Private Function GetFilterStringPostingDate(resynk As Boolean, fromDate As DateTime) As String
        If resynk Then
            Return String.Empty
        Else
            ' Unlike GetFilterString, this filter is inclusive from fromDate with no padding
            ' before it and no upper bound.
            Return $"Posting_Date ge DateTime'{fromDate.ToString("yyyy-MM-dd")}'"
        End If
    End Function

    ''' <summary>
    ''' Without resync, the last sync time is returned unchanged. With resync, the company's rows
    ''' whose int_nodelete is null or 0 are deleted from the named table, except for article and
    ''' imported_discount. The fixed early date is then returned, so the next fetch re-imports
    ''' everything.
    ''' </summary>
    Private Function GetFromDate(table As String, lastSynkTime As DateTime, resynk As Boolean, int_company As Int32) As DateTime
        Dim fromDate As DateTime = lastSynkTime
        If (resynk) Then
            Log.Information("resynk")
            If table <> "article" And table <> "imported_discount" Then
                Using con As New SqlClient.SqlConnection(
                    MelroroCommon.dsn)
                    Dim strsql As String = $"delete from {table} where isnull(int_nodelete, 0) = 0 And int_company = @int_company"
                    con.Open()
                    Dim cmd As New SqlClient.SqlCommand(strsql, con)
                    cmd.Parameters.AddWithValue("@int_company", int_company)
                    cmd.ExecuteNonQuery()
                End Using

            End If
            fromDate = DateTime.Parse("1980-01-02")
        End If

        Return fromDate

    End Function

    ''' <summary>
    ''' Reads the last sync time from the shared externalSyncConfig. A missing value, or
    ''' Date.MinValue, falls back to defaultDate. The caller name is used only in the debug log
    ''' line.
    ''' </summary>
    Private Function GetLastSyncTimeOrDefault(defaultDate As DateTime, callerName As String) As DateTime

        Dim externalSyncConfig As DateTime?
        externalSyncConfig = MelroroCommon.externalSyncConfig.Sync

        If MelroroCommon.sync_debug Then
            Log.Information(String.Format("{0}: Called from {1}, externalSyncConfig '{2}'.", "GetLastSyncTimeOrDefault", callerName, If(externalSyncConfig?.ToString, "Null")))
        End If

        If externalSyncConfig Is Nothing OrElse externalSyncConfig = Date.MinValue Then
            Return defaultDate
        Else
            Return MelroroCommon.externalSyncConfig.Sync
        End If
    End Function

End Module
