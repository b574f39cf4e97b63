Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports Serilog
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

''' <summary>
''' Each Import routine follows the same path. It reads its settings from externalSyncConfig. When
''' int_status is 2 it clears the company's rows. It then pulls a DataTable over SOAP with GetData
''' and writes it row by row: an update runs first, and an insert follows when the update matched no
''' row.
''' </summary>
Module MelroroBriljantASP
    Dim lastBriljantDSN = ""

    ''' <summary>
    ''' ImportBriljantASPReadbackId raises this when the invoice lookup returns Nothing. The
    ''' per-record Catch there logs it, so the record keeps int_readback = 1 and is tried again on a
    ''' later run.
    ''' </summary>
    Class BriljantEmptyResponseException
        Inherits SystemException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Every importer calls this with the endpoint, user and password taken from its own
    ''' externalSyncConfig parameters. Several importers build a new client for each query instead
    ''' of reusing one.
    ''' </summary>
    Function GetBriljantSoapClient(ByVal endpoint As String, ByVal username As String, ByVal password As String) As BriljantASP.BriljantASPSoapClient
        ' The scheme decides the security mode. An endpoint starting with "https:" in any letter
        ' case gets Transport. Any other endpoint gets TransportCredentialOnly, which lets the
        ' Basic credentials set below be sent over plain HTTP.
        Dim binding As BasicHttpBinding = New BasicHttpBinding(If(endpoint.StartsWith("https:", StringComparison.OrdinalIgnoreCase), BasicHttpSecurityMode.Transport, BasicHttpSecurityMode.TransportCredentialOnly))
        binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
        ' GetData returns a whole table in one message. The receive limit is therefore raised to
        ' the maximum and the send timeout to ten minutes, so that large tables are not rejected
        ' by the default quota or time limit.
        binding.MaxReceivedMessageSize = Int32.MaxValue
        binding.SendTimeout = TimeSpan.FromMinutes(10)
        binding.TextEncoding = New System.Text.UTF8Encoding

        Dim svc As BriljantASP.BriljantASPSoapClient = New BriljantASP.BriljantASPSoapClient(binding, New EndpointAddress(endpoint))
        ' The credentials go on the client, not the binding. Because the binding's
        ' ClientCredentialType is Basic, they are sent as an HTTP Basic header on every call.
        svc.ClientCredentials.UserName.UserName = username
        svc.ClientCredentials.UserName.Password = password
        Return svc
    End Function

    Public Enum ProjectStorageOption
        DtTableTpr
        DfTableFog
    End Enum

    ''' <summary>
    ''' This always throws, so code after a call to it never runs. The fixed prefix marks the
    ''' message as coming from the Briljant sync.
    ''' </summary>
    Sub HandleBriljantError(ByVal errorMessage As String)
        Throw New Exception("ERROR - Briljant: " & errorMessage)
    End Sub

    ''' <summary>
    ''' This is the entry point for one sync job and picks the importer from
    ''' externalSyncConfig.ResourceType. A type with no matching Case does nothing and logs nothing.
    ''' Most importers catch and log their own errors. The three delete-only routines and the setup
    ''' part of ImportBriljantASPReadbackId let exceptions reach the caller.
    ''' </summary>
    Sub syncHandlerBriljantASP()
        Select Case externalSyncConfig.ResourceType
            Case ExternalSyncType.ImportBriljantASPReadbackId 'readback - id
                ImportBriljantASPReadbackId()
            Case ExternalSyncType.ImportBriljantASPArticle 'article
                ImportBriljantASPArticle()
            Case ExternalSyncType.ImportBriljantASPCustomer 'customer
                ImportBriljantASPCustomer()
            Case ExternalSyncType.ImportBriljantASPInvoice 'invoice
                ImportBriljantASPInvoice()
            Case ExternalSyncType.ImportBriljantASPInvoicePayment 'invoice payment
                ImportBriljantASPInvoicePayment()
            Case ExternalSyncType.ImportBriljantASPPrice 'price
                ImportBriljantASPPrice()
            Case ExternalSyncType.ImportBriljantASPPricelist 'pricelist
                ImportBriljantASPPricelist()
            Case ExternalSyncType.ImportBriljantASPSupplierinvoice 'supplierinvoice
                ImportBriljantASPSupplierinvoice()
            Case ExternalSyncType.ImportBriljantASPSupplierinvoicePayment 'supplierinvoice payment
                ImportBriljantASPSupplierinvoicePayment()
            Case ExternalSyncType.ImportBriljantASPVoucher 'voucher
                ImportBriljantASPVoucher()
            ' The rekylarticle type is served by ImportBriljantASPMelroroArticle. That routine
            ' writes into the article table itself, not into an imported_ table.
            Case ExternalSyncType.ImportBriljantASPRekylArticle 'rekylarticle
                ImportBriljantASPMelroroArticle()
            Case ExternalSyncType.ImportBriljantASPContacts 'contacts
                ImportBriljantASPContacts()
            Case ExternalSyncType.ImportBriljantASPSuppliers 'suppliers
                ImportBriljantASPSuppliers()
            Case ExternalSyncType.ImportBriljantASPProfitCentres 'profitcentres
                ImportBriljantASPProfitCentres()
            Case ExternalSyncType.ImportBriljantASPAccounts 'accounts
                ImportBriljantASPAccounts()
            Case ExternalSyncType.ImportBriljantASPCurrencies 'currencies
                ImportBriljantASPCurrencies()
            Case ExternalSyncType.ImportBriljantASPProjects 'projects
                ImportBriljantASPProjects()
            Case ExternalSyncType.ImportBriljantASPDiscounts 'discounts
                ImportBriljantASPDiscounts()

        End Select
    End Sub

    ''' <summary>
    ''' This only acts on a resync (int_status 2). It removes the company's imported_discount rows
    ''' whose int_nodelete is null or 0. Nothing is fetched from Briljant, so the table is only
    ''' cleared here.
    ''' </summary>
    Private Sub ImportBriljantASPDiscounts()
        If int_status = 2 Then
            Dim query = "delete from imported_discount where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
            Dim cmd As New SqlClient.SqlCommand(query, conn2)
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Each tpr row is upserted into imported_project, keyed by str_code_of_project plus company.
    ''' Parameter2 to Parameter5 hold the endpoint, user, password and client number.
    ''' </summary>
    Private Sub ImportBriljantASPProjects()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            ' Integer.Parse runs before the resync delete. A non-numeric Parameter5 therefore
            ' throws into the Catch before any row is removed.
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)

            ' On a resync the company's rows are removed first, except those flagged int_nodelete,
            ' so projects that vanished from Briljant disappear. On a normal run, rows without a
            ' match in tpr stay as they are.
            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_project where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)
            ' The first GetData argument chooses the Briljant source. This importer passes "dt",
            ' and the others pass "dr", "df", "ug" or "dp" depending on the table they query.
            Dim data As DataTable = svc.GetData("dt", clientId, "select * from tpr")

            ' The whole loop sits inside the Try, so an exception on one row ends the import at
            ' that row and rows already written are kept. One example is a DBNull in proj or ben,
            ' which CStr cannot convert.
            For Each row In data.Rows
                Dim k = 0
                Dim proj As String = CStr(row.Item("proj"))
                Dim ben As String = CStr(row.Item("ben"))

                Dim dtFinished As Date
                Dim closed = 0
                Dim dateClosed = String.Empty

                ' Project numbers containing a decimal point or comma are scaled by 10000 before
                ' they become the key. For example, "1.5" becomes "15000" under a culture whose
                ' decimal separator is a comma.
                proj = ConvertProjectNumber(proj)

                ' avsl is parsed as yyyyMMdd. If it parses, the project counts as closed once that
                ' date has passed, and the date is kept in the same format. If it does not parse,
                ' closed stays 0 and the closure date stays empty.
                If (DateTime.TryParseExact(CStr(row.Item("avsl")), "yyyyMMdd", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dtFinished)) Then
                    If (dtFinished < DateTime.Now) Then closed = 1
                    dateClosed = dtFinished.ToString("yyyyMMdd")
                End If

                Dim query = ""
                    ' Apart from name, closure date and int_closed, the update sets every listed
                    ' column to an empty string on each run, so other values in those columns are
                    ' overwritten. The code is matched on its first 10 characters, so two longer
                    ' codes that share that prefix hit the same row.
                    query = "update imported_project set str_name = '" & Left(toSQLstr(ben), 50) & "', " &
                            "str_date_of_beginning = '', " &
                            "str_date_of_end = '', " &
                            "str_date_of_closure = '" & Left(toSQLstr(dateClosed), 50) & "', " &
                            "str_responsible_of_project = '', " &
                            "str_customer_number = '', " &
                            "str_customer_name = '', " &
                            "str_our_order_number = '', " &
                            "str_customer_order_number = '', " &
                            "str_customer_reference_name = '', " &
                            "str_telephone = '', " &
                            "str_fax = '', " &
                            "str_note_about_workplace = '', " &
                            "str_note_about_workplace2 = '', " &
                            "str_note1 = '', " &
                            "str_note2 = '', " &
                            "str_note3 = '', " &
                            "str_note4 = '', " &
                            "str_chart_of_accounts_type = '', " &
                            "int_closed = " & toSQLint(closed) & " " &
                            "where str_code_of_project = '" & Left(toSQLstr(proj), 10) & "' " &
                            "and int_company = " & externalSyncConfig.Company
                    Dim cmd As New SqlClient.SqlCommand(query, conn2)
                    ' k is the number of rows the update touched. A value of 0 means the project
                    ' is new and triggers the insert below. A value above 1 means the key occurs
                    ' more than once and is only logged.
                    k = cmd.ExecuteNonQuery()

                If k = 0 Then
                    ' The insert mirrors the update: same truncation lengths, an empty string for
                    ' every blanked column, and the company taken from externalSyncConfig.
                    query = "insert into imported_project (str_code_of_project, str_name, str_date_of_beginning, str_date_of_end, str_date_of_closure, str_responsible_of_project, str_customer_number, str_customer_name, str_our_order_number, str_customer_order_number, str_customer_reference_name, str_telephone, str_fax, str_note_about_workplace, str_note_about_workplace2, str_note1, str_note2, str_note3, str_note4, str_chart_of_accounts_type, int_closed, int_company) values ('" & Left(toSQLstr(proj), 10) & "', '" & Left(toSQLstr(ben), 50) & "', '', '', '" & Left(toSQLstr(dateClosed), 50) & "', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '" & toSQLint(closed) & "', " & externalSyncConfig.Company & ")"
                    cmd = New SqlClient.SqlCommand(query, conn2)
                    k = cmd.ExecuteNonQuery()
                End If

                ' After an insert, k is normally 1. This warning therefore reflects an update that
                ' matched several rows for one key.
                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantProjects: updatedRows = " & k & " on " & query)
                End If

                rowCount = rowCount + 1

                ' time_sync is updated after every row on a separate connection, conn3. It
                ' therefore records when the last row was written, even if the import stops
                ' partway. This costs one extra round trip per row.
                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()

            Next row

        Catch ex As Exception
            ' Errors are only logged. The caller is not told that the import stopped early.
            Log.Error(ex, "ERROR externalSyncImportBriljantProjects: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like the discount routine, this only deletes the company's deletable imported_currency rows
    ''' on a resync and fetches nothing.
    ''' </summary>
    Private Sub ImportBriljantASPCurrencies()
        If int_status = 2 Then
            Dim query = "delete from imported_currency where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
            Dim cmd As New SqlClient.SqlCommand(query, conn2)
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' This importer reads its settings from other slots. Parameter4 to Parameter6 are endpoint,
    ''' user and password, Parameter9 is the client number, and Parameter2 is a group number for the
    ''' first query. Two Briljant tables are merged into imported_account, keyed by str_number plus
    ''' company.
    ''' </summary>
    Private Sub ImportBriljantASPAccounts()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter4
            Dim username As String = externalSyncConfig.Parameter5
            Dim password As String = externalSyncConfig.Parameter6
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter9)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_account where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim sub_group = externalSyncConfig.Parameter2
            ' Parameter2 goes into the query text unquoted, so it has to be a plain number for
            ' "kpnr = " to form a complete condition. The query is sent to the "ug" source, not
            ' "dr".
            Dim query_group = "select * from gkp where kpnr = " & sub_group & ""

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)
            Dim data As DataTable = svc.GetData("ug", clientId, query_group)

            For Each row In data.Rows
                ' Only the first four characters of kto are kept, so "30011" becomes "3001" and
                ' the later Left(..., 6) never shortens it further. Different kto values that
                ' share their first four characters land on the same account row, and the last one
                ' written wins.
                Dim number As String = Left(CStr(row.item("kto")), 4)
                Dim text As String = CStr(row.Item("namn"))
                Dim k = 0
                Dim query = ""

                ' Every account is written with int_projectallowed and int_profitcentreallowed set
                ' to 1, on update as well as on insert.
                query = "update imported_account set str_text = '" & Left(toSQLstr(text), 59) & "', int_projectallowed = 1, int_profitcentreallowed = 1 where str_number = '" & Left(toSQLstr(number), 6) & "' and int_company = " & externalSyncConfig.Company

                k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()
                If k = 0 Then
                    query = "insert into imported_account (str_number, str_text, int_projectallowed, int_profitcentreallowed, int_company) values ('" & Left(toSQLstr(number), 6) & "', '" & Left(toSQLstr(text), 59) & "', 1, 1, " & externalSyncConfig.Company & ")"
                    k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()
                End If
                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantAccounts: updatedRows = " & k & " on " & query)
                End If

                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()
            Next row

            Dim rowCount = 0
            ' The second pass reads rkp from the "dr" source through a new client and uses the
            ' same four-character numbering. It runs after the gkp pass, so for numbers present in
            ' both, the rkp name is the one that remains.
            Dim data2 As DataTable = GetBriljantSoapClient(clientPath, username, password).GetData("dr", clientId, "select * from rkp")

            For Each row In data2.Rows
                Dim number As String = Left(CStr(row.item("kto")), 4)
                Dim text As String = CStr(row.Item("namn"))
                Dim k = 0
                Dim query = ""

                ' These update and insert statements are identical to the first pass. Only the
                ' source row differs.
                query = "update imported_account set str_text = '" & Left(toSQLstr(text), 59) & "', int_projectallowed = 1, int_profitcentreallowed = 1 where str_number = '" & Left(toSQLstr(number), 6) & "' and int_company = " & externalSyncConfig.Company

                k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()
                If k = 0 Then
                    query = "insert into imported_account (str_number, str_text, int_projectallowed, int_profitcentreallowed, int_company) values ('" & Left(toSQLstr(number), 6) & "', '" & Left(toSQLstr(text), 59) & "', 1, 1, " & externalSyncConfig.Company & ")"
                    k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()
                End If
                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantAccounts: updatedRows = " & k & " on " & query)
                End If

                rowCount = rowCount + 1

                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()
            Next row

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantAccounts: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Profit centres come from rav. The key is avd with leading zeros removed, cut to 6
    ''' characters, plus the company.
    ''' </summary>
    Private Sub ImportBriljantASPProfitCentres()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_profitcentre where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)
            Dim data As DataTable = svc.GetData("dr", clientId, "select * from rav")

            For Each row In data.Rows
                Dim k = 0
                Dim number As String = CStr(row.item("avd"))
                ' TrimStart removes only leading zeros, so "007" becomes "7" and "070" becomes
                ' "70". A value made only of zeros becomes an empty string and is stored as an
                ' empty code.
                number = number.TrimStart(CChar("0"))
                Dim name As String = CStr(row.Item("namn"))
                Dim query = ""

                    ' The name may keep up to 255 characters, while the code is matched on at most
                    ' 6.
                    query = "update imported_profitcentre set str_name = '" & Left(toSQLstr(name), 255) & "' where str_code = '" & Left(toSQLstr(number), 6) & "' and int_company = " & externalSyncConfig.Company
                    k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()

                If k = 0 Then
                    ' The insert statement is built inline here, so query still holds the update
                    ' text when the duplicate warning below is logged.
                    k = New SqlClient.SqlCommand("insert into imported_profitcentre (str_code, str_name, int_company) values ('" & Left(toSQLstr(number), 6) & "', '" & Left(toSQLstr(name), 255) & "', " & externalSyncConfig.Company & ")", conn2).ExecuteNonQuery()
                End If

                If k > 1 Then 'should only return 0 or 1...
                    Log.Information("WARNING! externalSyncImportBriljantProfitCentres: updatedRows = " & k & " on " & query)
                End If

                rowCount = rowCount + 1

                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()
            Next row

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantProfitCentres: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Suppliers come from rle and are keyed by the first 16 characters of lnr plus the company.
    ''' Parameter2 to Parameter5 hold endpoint, user, password and client number.
    ''' </summary>
    Private Sub ImportBriljantASPSuppliers()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_supplier where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)
            Dim data As DataTable = svc.GetData("dr", clientId, "select * from rle")

            For Each row In data.Rows
                Dim k = 0
                ' orgNumber is never filled from the row, so str_organisation_number is written as
                ' an empty string on every update and insert.
                Dim orgNumber As String = ""
                ' bv passes through toSQLstr and is cut to 50 characters once, then used unchanged
                ' in both statements. The other columns are converted inline, each with its own
                ' length.
                Dim paymentTerm As String = Left(toSQLstr(row.Item("bv")), 50)
                Dim query = ""

                    ' Each Briljant column is copied to one column here: bg to str_bgiro, pg to
                    ' str_pgiro, tel to str_telephone, fax to str_telephone2, namn to str_name,
                    ' kto to str_preacct and ref to str_our_customer_number.
                    query = "update imported_supplier set str_organisation_number = '" & Left(toSQLstr(orgNumber), 14) & "', str_bgiro = '" & Left(toSQLstr(row.Item("bg")), 34) & "', str_pgiro = '" & Left(toSQLstr(row.Item("pg")), 13) & "', str_telephone = '" & Left(toSQLstr(row.Item("tel")), 20) & "', str_telephone2 = '" & Left(toSQLstr(row.Item("fax")), 20) & "', str_name = '" & Left(toSQLstr(row.Item("namn")), 50) & "', str_code_of_terms_of_payment = '" & paymentTerm & "', str_preacct = '" & Left(toSQLstr(row.Item("kto")), 6) & "', str_our_customer_number = '" & Left(toSQLstr(row.Item("ref")), 20) & "' where str_number = '" & Left(toSQLstr(row.Item("lnr")), 16) & "' and int_company = " & externalSyncConfig.Company
                    k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()

                If k = 0 Then
                    ' The insert uses the same lengths as the update, so a row inserted on one run
                    ' is found by the update on the next.
                    query = "insert into imported_supplier (str_number, str_organisation_number, str_bgiro, str_pgiro, str_telephone, str_telephone2, str_name, str_code_of_terms_of_payment, str_preacct, str_our_customer_number, int_company) values ('" & Left(toSQLstr(row.Item("lnr")), 16) & "', '" & Left(toSQLstr(orgNumber), 14) & "', '" & Left(toSQLstr(row.Item("bg")), 34) & "', '" & Left(toSQLstr(row.Item("pg")), 13) & "', '" & Left(toSQLstr(row.Item("tel")), 20) & "', '" & Left(toSQLstr(row.Item("fax")), 20) & "', '" & Left(toSQLstr(row.Item("namn")), 50) & "', '" & paymentTerm & "', '" & Left(toSQLstr(row.Item("kto")), 6) & "', '" & Left(toSQLstr(row.Item("ref")), 20) & "', " & externalSyncConfig.Company & ")"
                    k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()
                End If

                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantSuppliers: updatedRows = " & k & " on " & query)
                End If

                rowCount = rowCount + 1

                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()

            Next row

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantSuppliers: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like the discount routine, this only clears the company's deletable imported_contact rows on
    ''' a resync and fetches nothing.
    ''' </summary>
    Private Sub ImportBriljantASPContacts()
        If int_status = 2 Then
            Dim query = "delete from imported_contact where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
            Dim cmd As New SqlClient.SqlCommand(query, conn2)
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' This importer writes to the article table directly and records the Briljant number in
    ''' article_imported_link. Parameter3 to Parameter6 give endpoint, user, password and client
    ''' number. Parameter2 is a regular expression tested against the fritt3 column of far.
    ''' </summary>
    Private Sub ImportBriljantASPMelroroArticle()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter3 'added parameter to ignore field that contains
            Dim username As String = externalSyncConfig.Parameter4
            Dim password As String = externalSyncConfig.Parameter5
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter6)

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)

            Dim data As DataTable = svc.GetData("df", clientId, "select * from far")

            ' The pattern selects the rows to import. Rows whose fritt3 value matches are
            ' processed. Rows that do not match are skipped entirely, including the count and the
            ' time_sync update. An empty pattern matches every row.
            Dim ignoreContains As String = externalSyncConfig.Parameter2 ' special setting for ignoring articles
            Dim dynfieldContains As String = "fritt3" ' hardcoded setting

            Dim rowCount = 0

            For Each row In data.Rows
                ' Concatenating with "" turns the field into a string before Regex.IsMatch sees
                ' it.
                If Regex.IsMatch("" & row.Item(dynfieldContains), ignoreContains) Then
                    Dim number As String = CStr(row.Item("anr"))
                    number = number.TrimStart(CChar("0"))
                    Dim rnumber As String = number

                    ' A row is handled when the config SyncKey differs from the trimmed article
                    ' number, or on every row during a resync. A row equal to SyncKey is skipped
                    ' outside a resync, but it is still counted and time-stamped below.
                    If isnull(externalSyncConfig.SyncKey, "") <> rnumber Or int_status = 2 Then

                        Dim unitId As Integer = 0
                        ' The unit name in enh is mapped to an object_value under the article_unit
                        ' property. A missing unit is created, so int_unit gets a real id whenever
                        ' the insert and the re-read succeed.
                        Dim _unit As Object = (row.Item("enh"))
                        Dim unitName As String = Convert.ToString(_unit)
                        ' LIKE is applied to the raw unit name, so % or _ inside a name act as
                        ' wildcards and can match a different unit. The first row returned is
                        ' used.
                        Dim unitCmd As New SqlClient.SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like @unit", conn2)
                        unitCmd.Parameters.AddWithValue("@unit", unitName)
                        rs2 = unitCmd.ExecuteReader
                        If rs2.Read Then
                            unitId = CInt(rs2("int_no"))
                            rs2.Close()
                        Else
                            rs2.Close()
                            ' A new unit gets an int_no one above the current maximum for
                            ' article_unit, or 1 when none exists. The number is computed inside
                            ' the same insert statement.
                            query = New SqlClient.SqlCommand("insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon) values ((select id from object_property where str_name = 'article_unit'), (select isnull(max(int_no), 0) + 1 from object_value where int_property = (select id from object_property where str_name = 'article_unit')), @unit, " & _
                                        "'', " & _
                                        "0, " & _
                                        "'0,1', " & _
                                        "'', " & _
                                        "getdate(), " & _
                                        "''" & _
                                        ")", conn2)
                            query.Parameters.AddWithValue("@unit", unitName)
                            query.ExecuteNonQuery()
                            ' The new unit is read back by name because the insert does not return
                            ' its int_no. If that read finds nothing, unitId stays 0.
                            query = New SqlClient.SqlCommand("select int_no from object_value where int_property = (select id from object_property where str_name = 'article_unit') and str_name like @unit", conn2)
                            query.Parameters.AddWithValue("@unit", unitName)
                            rs2 = query.ExecuteReader
                            If rs2.Read Then
                                unitId = CInt(rs2("int_no"))
                            End If
                            rs2.Close()

                        End If

                        Dim articleId As Integer = 0
                        Dim insertedRows As Integer = 0

                        ' Articles are matched on str_no alone, with no company filter, using the
                        ' last 16 characters of the trimmed number. An 18-digit number therefore
                        ' keeps only its final 16 digits. The name is cut to 50 characters on
                        ' update but not on insert.
                        Dim articleQuery = "update article set str_name = '" & Left(toSQLstr(row.Item("namn")), 50) & "', int_unit = " & toSQLint(unitId) & " " & _
                                "where str_no = '" & Left(toSQLstr(Right(number, 16)), 50) & "'"
                        insertedRows = New SqlClient.SqlCommand(articleQuery, conn2).ExecuteNonQuery()
                        ' When the update matched rows, the id of one of them is read so the link
                        ' below can be written. With duplicates, "top 1" without an order returns
                        ' whichever row the server picks.
                        If insertedRows > 0 Then
                            rs2 = New SqlClient.SqlCommand("select top 1 id from article with(nolock) where str_no = '" & Left(toSQLstr(Right(number, 16)), 50) & "'", conn2).ExecuteReader
                            If rs2.Read Then
                                articleId = CInt(rs2("id"))
                            End If
                            rs2.Close()
                        Else
                            ' A new article gets the category whose article_category parameter
                            ' lists "group" after "briljant=". For a str_parameter such as
                            ' "a=1&briljant=group,tools&b=2", splitting after "briljant=" gives
                            ' "group,tools&b=2". Cutting at "&" gives "group,tools", and the comma
                            ' split yields "group" and "tools", which matches.
                            Dim searchFor As String = "group"
                            Dim categoryId As Integer = 0
                            Dim searchArticleCategory As String = searchFor
                            rs2 = New SqlClient.SqlCommand("select int_no, str_parameter from object_value where int_property = (select id from object_property where str_name = 'article_category') and str_parameter like '%briljant=%'", conn2).ExecuteReader
                            While rs2.Read
                                ' The SQL filter guarantees "briljant=" is present, so index 1 of
                                ' the first split always exists. The first matching category ends
                                ' the scan.
                                If Split(Split(Split(rs2("str_parameter"), "briljant=")(1), "&")(0), ",").Contains(searchArticleCategory) Then
                                    categoryId = CInt(rs2("int_no"))
                                    Exit While
                                End If
                            End While
                            rs2.Close()
                            ' With no matching category, the default_article_category setting is
                            ' used. CInt throws on a non-numeric value there, which the outer
                            ' Catch logs, and the import ends.
                            If categoryId = 0 Then
                                rs2 = New SqlClient.SqlCommand("select str_value from meta_setting where str_property = 'default_article_category'", conn2).ExecuteReader
                                If rs2.Read Then
                                    categoryId = CInt(rs2("str_value"))
                                End If
                                rs2.Close()
                            End If
                            Dim type_id As Integer = 0
                            ' type_id stays 0 when default_article_type is not set.
                            rs2 = New SqlClient.SqlCommand("select str_value from meta_setting where str_property = 'default_article_type'", conn2).ExecuteReader
                            If rs2.Read Then
                                type_id = CInt(rs2("str_value"))
                            End If
                            rs2.Close()
                            ' The insert uses int_producttype 2, zero buy and sell prices, int_no
                            ' and flags of 0, int_deleted 0 and getdate() as the creation time.
                            articleQuery = "insert into article (" & _
                                        "str_no, str_name, int_unit, dec_pricebuy, dec_price, int_no, int_category, int_producttype, time_created, int_deleted, int_type, int_flags" & _
                                    ") values (" & _
                                        "'" & Left(toSQLstr(Right(number, 16)), 50) & "', " & _
                                        "'" & toSQLstr(row.Item("namn")) & "', " & _
                                        toSQLint(unitId) & ", " & _
                                        "0, " & _
                                        "0, " & _
                                        "0, " & _
                                        toSQLint(categoryId) & ", " & _
                                        2 & ", " & _
                                        "getdate(), " & _
                                        "0, " & _
                                        toSQLint(type_id) & ", " & _
                                        "0" & _
                                    ")"
                            ' scope_identity() runs in the same batch as the insert, so it returns
                            ' the id of this statement's row rather than one inserted by another
                            ' session or by a trigger.
                            query = New SqlClient.SqlCommand(articleQuery & "; select scope_identity()", conn2)
                            'select id of article
                            rs2 = query.ExecuteReader
                            If rs2.Read Then
                                articleId = CInt(rs2(0))
                            End If
                            rs2.Close()
                        End If
                        ' insertedRows is only set by the update, so this warning fires only when
                        ' an update matched more than one article.
                        If insertedRows > 1 Then
                            Log.Information("WARNING! externalSyncImportBriljantMelroroArticle: updatedRows = " & insertedRows & " on " & articleQuery)
                        End If

                        If articleId > 0 Then
                            ' The link is keyed by company, the full trimmed number (not its last
                            ' 16 characters) and the article id. It is inserted only when that
                            ' exact triple is absent, so reruns do not duplicate it.
                            rs2 = New SqlClient.SqlCommand("select top 1 id from article_imported_link with(nolock) where int_company = " & externalSyncConfig.Company & " and str_imported_articleno = '" & toSQLstr(number) & "' and int_article = " & toSQLint(articleId), conn2).ExecuteReader
                            Dim linkFound As Boolean = rs2.Read
                            rs2.Close()
                            If Not linkFound Then 'not found
                                Dim cmdLink As New SqlClient.SqlCommand("insert into article_imported_link (int_company, str_imported_articleno, int_article) values (" & externalSyncConfig.Company & ", '" & toSQLstr(number) & "', " & toSQLint(articleId) & ")", conn2)
                                cmdLink.ExecuteNonQuery()
                            End If

                        End If

                    End If

                    ' Every row that passed the regex filter is counted and time-stamped here,
                    ' whether or not the SyncKey test skipped its write.
                    rowCount = rowCount + 1

                    Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                    cmdTime.ExecuteNonQuery()
                End If
            Next row

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantMelroroArticle: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Ledger rows from rtr that carry a project are imported into imported_voucher. Parameter3 to
    ''' Parameter6 give endpoint, user, password and client number. Parameter2 is a comma-separated
    ''' list of accounts to leave out.
    ''' </summary>
    Private Sub ImportBriljantASPVoucher()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter3
            Dim username As String = externalSyncConfig.Parameter4
            Dim password As String = externalSyncConfig.Parameter5
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter6)

            Dim bindings() As String
            ' Split keeps any spaces, so an entry written as " 3001" after a comma does not match
            ' "3001".
            bindings = Split(externalSyncConfig.Parameter2, ",")

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_voucher where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0
            Dim documentInfo As Dictionary(Of String, String)
            documentInfo = New Dictionary(Of String, String)
            ' startOfYear is the first day of system_first_year in yyyyMMdd form and is the oldest
            ' date this routine fetches.
            Dim startOfYear = system_first_year & "0101"

            Dim compareFrom As String
            ' A resync reads from startOfYear. A normal run reads the last twelve months but never
            ' goes earlier than startOfYear. Both values are fixed-width yyyyMMdd digit strings,
            ' so comparing them as strings orders them like dates.
            If (int_status = 2) Then
                compareFrom = startOfYear
            Else
                Dim dateFrom = DateTime.Now
                dateFrom = dateFrom.AddYears(-1)
                compareFrom = dateFrom.ToString("yyyyMMdd")
                If compareFrom < startOfYear Then
                    compareFrom = startOfYear
                End If
            End If

            ' Three queries are run, keyed by the str_type they produce. "" takes rows that belong
            ' to no rlf or rkf document and are not vtyp 32, 33 or 41. "L" takes vtyp 33 rows
            ' joined to rlf, and "F" takes vtyp 32 rows joined to rkf. All three keep only rows
            ' whose project is neither "0" nor empty and whose trdat is after compareFrom.
            documentInfo.Add("", "select trdat, text, rtr.bel as bel, rtr.kto as konto, proj, ver, rtr.lnr as lnr, null as invnr from rtr where not exists (select top 1 * from rlf where rlf.fnr = rtr.ver) and not exists (select top 1 * from rkf where rkf.fnr = rtr.ver) and rtr.vtyp <> 32 and rtr.vtyp <> 33 and rtr.vtyp <> 41 and proj <> '0' and proj <> '' and rtr.trdat > " & compareFrom & "")
            documentInfo.Add("L", "select trdat, text, rtr.bel as bel, rtr.kto as konto, proj, ver, rtr.lnr as lnr, rlf.fnr as invnr from rtr, rlf where rtr.vtyp = 33 and rlf.fnr = rtr.ver and proj <> '0' and proj <> '' and rtr.trdat > " & compareFrom & " order by rlf.fnr asc, ver desc")
            documentInfo.Add("F", "select trdat, text, rtr.bel as bel, rtr.kto as konto, proj, ver, rtr.lnr as lnr, rkf.fnr as invnr from rtr, rkf where rtr.vtyp = 32 and  rkf.fnr = rtr.ver and proj <> '0' and proj <> '' and rtr.trdat > " & compareFrom & " order by rkf.fnr asc, ver desc")

            For Each info In documentInfo
                Dim query = info.Value
                ' Each query gets a new client. A Nothing table skips that key without logging.
                Dim data As DataTable = GetBriljantSoapClient(clientPath, username, password).GetData("dr", clientId, query)

                If Not data Is Nothing Then
                    Dim invno As String = Nothing

                    For Each row In data.Rows
                        Dim k = 0
                        ' The account is the first four characters of konto, the same rule the
                        ' account import uses, so voucher and account numbers line up.
                        Dim konto As String = Left(row("konto").ToString, 4)
                        Dim cComp As String = externalSyncConfig.Company
                        Dim trdat As String = row("trdat")
                        Dim info_txt As String = row("text")
                        Dim sum As String = row("bel")
                        Dim proj As String = CStr(row.Item("proj"))
                        ' getProjectSegments splits the project code into three segments. They are
                        ' stored both as the three int_project columns and as the string
                        ' getProjectString builds from them.
                        Dim p0 As String = getProjectSegments(proj, 0)
                        Dim p1 As String = getProjectSegments(proj, 1)
                        Dim p2 As String = getProjectSegments(proj, 2)
                        Dim ver As String = row("ver")
                        Dim lnr As String = row("lnr")
                        ' For the "" key there is no document, so fnrS holds the text "null" as a
                        ' marker. For "L" and "F" the verification number serves as document
                        ' number, because the join requires rlf.fnr or rkf.fnr to equal ver.
                        Dim fnrS As String
                        If info.Key = "" Then
                            fnrS = "null"
                        Else
                            fnrS = CStr(row.Item("ver"))
                        End If
                        ' The "" query selects null as invnr, so its rows get an empty str_type.
                        ' Joined rows carry a document number and get "L" or "F".
                        If IsDBNull((row.Item("invnr"))) Then
                            invno = ""
                        Else
                            invno = info.Key
                        End If
                        ' Accounts listed in Parameter2 are skipped with no write, no count and no
                        ' time_sync update.
                        If bindings.Contains(konto) = False Then
                            ' trdat is turned from yyyyMMdd into yyyy-MM-dd, so "12345678" becomes
                            ' "1234-56-78". A value shorter than eight characters throws and ends
                            ' the whole import through the outer Catch.
                            trdat = trdat.Substring(0, 4) & "-" & trdat.Substring(4, 2) & "-" & trdat.Substring(6, 2)
                            Dim queryS = ""
                                Dim [operator] = "="
                                ' In SQL, "= null" never matches, so rows without a document are
                                ' looked up with "is null". No @int_documentno parameter is added
                                ' in that case.
                                If fnrS = "null" Then [operator] = "is"
                                ' A voucher row is identified by document number, str_type,
                                ' company, int_row (lnr) and int_verification (ver). Every other
                                ' column is overwritten, and int_deleted is reset to 0.
                                queryS = "update imported_voucher set time_date = '" & Left(toSQLstr(trdat), 50) & "', " & _
                                        "str_info = '" & Left(toSQLstr(info_txt), 500) & "', " & _
                                        "dec_sum = '" & toSQLdec(sum) & "', " & _
                                        "str_account_number = @str_account_number, " & _
                                        "int_project0 = '" & toSQLint(p0) & "', " & _
                                        "int_project1 = '" & toSQLint(p1) & "', " & _
                                        "int_project2 = '" & toSQLint(p2) & "', " & _
                                        "str_project = '" & toSQLstr(getProjectString(p0, p1, p2)) & "', " & _
                                        "str_yearid = '" & "" & "', " & _
                                        "int_deleted = '" & "0" & "' " & _
                                        "where int_documentno " & [operator] & " " & If(fnrS = "null", "null", "@int_documentno") & " " & _
                                        "and str_type = '" & Left(toSQLstr(invno), 60) & "' " & _
                                        "and int_company = " & cComp & " " & _
                                        "and int_row = @int_row " & _
                                        "and int_verification = '" & toSQLdec(ver) & "' "

                                Dim cmdUpdate As New SqlClient.SqlCommand(queryS, conn2)
                                cmdUpdate.Parameters.AddWithValue("@str_account_number", konto)
                                ' The parameter is added only when the statement text contains
                                ' @int_documentno. Adding it otherwise would be harmless but has
                                ' no effect.
                                If fnrS <> "null" Then cmdUpdate.Parameters.AddWithValue("@int_documentno", fnrS)
                                cmdUpdate.Parameters.AddWithValue("@int_row", lnr)
                                k = cmdUpdate.ExecuteNonQuery()

                            If k = 0 Then
                                ' The insert stores DBNull when there is no document, so the "is
                                ' null" lookup finds the row on the next run.
                                queryS = "insert into imported_voucher (int_documentno, str_type, int_company, time_date, str_info, dec_sum, str_account_number, int_project0, int_project1, int_project2, str_project, str_yearid, int_deleted, int_verification, int_row) values (@int_documentno, '" & Left(toSQLstr(invno), 60) & "', " & cComp & ", '" & Left(toSQLstr(trdat), 50) & "', '" & Left(toSQLstr(info_txt), 500) & "', '" & toSQLdec(sum) & "', @str_account_number, " & toSQLint(p0) & ", " & toSQLint(p1) & ", " & toSQLint(p2) & ", '" & toSQLstr(getProjectString(p0, p1, p2)) & "', '', '0', " & toSQLdec(ver) & ", @int_row)"
                                Dim cmdInsert As New SqlClient.SqlCommand(queryS, conn2)
                                cmdInsert.Parameters.AddWithValue("@int_documentno", If(fnrS = "null", CObj(DBNull.Value), CObj(fnrS)))
                                cmdInsert.Parameters.AddWithValue("@str_account_number", konto)
                                cmdInsert.Parameters.AddWithValue("@int_row", lnr)
                                k = cmdInsert.ExecuteNonQuery()
                            End If

                            If k > 1 Then
                                Log.Information("WARNING! externalSyncImportBriljantVoucher: updatedRows = " & k & " on " & queryS)
                            End If

                            rowCount = rowCount + 1

                            Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                            cmdTime.ExecuteNonQuery()
                        End If
                    Next row
                End If
            Next info
        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantVoucher: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Paid supplier invoices from rlf are recorded in imported_supplierinvoice_payment, one row
    ''' per company and document number. Unpaid invoices are skipped, and an existing payment row is
    ''' left in place when its invoice is no longer paid.
    ''' </summary>
    Private Sub ImportBriljantASPSupplierinvoicePayment()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_supplierinvoice_payment where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(clientPath, username, password)
            Dim data As DataTable = svc.GetData("dr", clientId, "select * from rlf left join rle on rlf.lnr = rle.lnr")

            For Each row In data.Rows
                ' These implicit conversions from the row throw on DBNull in fnr, bel or rest,
                ' which ends the import through the Catch.
                Dim fnr As String = row("fnr")
                Dim invsum As Decimal = row("bel")
                Dim restsum As Decimal = row("rest")
                ' hdat becomes yyyy-MM-dd only when it is exactly eight characters long. Any other
                ' value is stored as given.
                Dim timePaymentDate As String = toSQLstr(row.Item("hdat"))
                If timePaymentDate.Length = 8 Then
                    timePaymentDate = timePaymentDate.Substring(0, 4) & "-" & timePaymentDate.Substring(4, 2) & "-" & timePaymentDate.Substring(6, 2)
                End If

                ' A remaining amount of 0 counts as fully paid. The whole bel is recorded as the
                ' payment sum and hdat as its date, since only one payment per invoice is kept.
                If restsum = 0 Then
                    ' This is a payment, and we've only got one of thoose in Briljant
                    Dim k = 0
                    Dim query As String

                        ' The update is keyed on company and document number only, so a rerun
                        ' replaces the sum and date of the existing payment.
                        query = "update imported_supplierinvoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_company = @int_company and int_documentno = @int_documentno"

                        Dim cmd = New SqlClient.SqlCommand(query, conn2)
                        cmd.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                        cmd.Parameters.AddWithValue("@dec_sum", invsum)
                        cmd.Parameters.AddWithValue("@int_documentno", fnr)
                        cmd.Parameters.AddWithValue("@time_payment_date", timePaymentDate)
                        k = cmd.ExecuteNonQuery()

                    If k = 0 Then
                        query = "insert into imported_supplierinvoice_payment (int_company, dec_sum, int_documentno, time_payment_date) values (@int_company, @dec_sum, @int_documentno, @time_payment_date)"
                        cmd = New SqlClient.SqlCommand(query, conn2)
                        cmd.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                        cmd.Parameters.AddWithValue("@dec_sum", invsum)
                        cmd.Parameters.AddWithValue("@int_documentno", fnr)
                        cmd.Parameters.AddWithValue("@time_payment_date", timePaymentDate)
                        k = cmd.ExecuteNonQuery()
                    End If

                    rowCount = rowCount + 1
                    ' Only paid invoices are counted and time-stamped. Rows skipped by the rest
                    ' test leave time_sync untouched.
                    Dim cmdTime = New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                    cmdTime.ExecuteNonQuery()

                End If
            Next

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantSupplierinvoicePayment: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Supplier invoices from rlf are imported when their vtyp 33 ledger rows carry a project. Each
    ''' is written as one imported_supplierinvoice row per company, document number and project.
    ''' </summary>
    Private Sub ImportBriljantASPSupplierinvoice()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_supplierinvoice where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(clientPath, username, password)
            Dim data As DataTable = svc.GetData("dr", clientId, "select * from rlf left join rle on rlf.lnr = rle.lnr")
            For Each row In data.Rows
                Dim k = 0
                Dim invoiceNumber As String = row("fnr")
                Dim invoiceDate As String = row("dat")
                ' A missing supplier from the left join gives DBNull in namn, which is replaced by
                ' an empty name.
                Dim supplierName As String = If(IsDBNull(row("namn")), "", row("namn"))
                Dim invoiceTotalIncVAT As Decimal = row("bel")
                Dim invoiceTotalVAT As Decimal = row("moms")
                Dim invoiceTotalExVAT As Decimal = row("rest")
                ' A negative bel marks a credit ("K"), otherwise "F". Amounts are stored as
                ' absolute values, so the sign survives only in this type.
                Dim invoiceType As String = If(invoiceTotalIncVAT < 0, "K", "F")
                Dim supplierinvoiceNo As String = row("rlf.ref")
                Dim project As String = ""

                ' dec_invoice_total is bel plus moms, so bel 1000 and moms 250 give 1250.
                Dim invoiceTotalFromHeader As Decimal = invoiceTotalIncVAT + invoiceTotalVAT


                ' The date is reformatted only when it has exactly eight characters. Otherwise it
                ' is stored as given, cut to 20 characters.
                If (invoiceDate.Length = 8) Then
                    invoiceDate = invoiceDate.Substring(0, 4) & "-" & invoiceDate.Substring(4, 2) & "-" & invoiceDate.Substring(6, 2)
                End If

                ' The project comes from the invoice's own ledger rows: vtyp 33 with ver equal to
                ' fnr. Each row whose project is neither "" nor "0" overwrites the previous value,
                ' so with several projects only the last one returned is kept.
                Dim query2 As String = "select * from rtr where vtyp = 33 and ver = " & invoiceNumber
                Dim data2 As DataTable = svc.GetData("dr", clientId, query2)
                For Each row2 In data2.Rows
                    If row2.Item("proj") <> "" And row2.Item("proj") <> "0" Then
                        project = row2.Item("proj")
                    End If
                Next row2

                ' Invoices without a project are skipped entirely, with no write, no count and no
                ' time_sync update.
                If project.Trim = "" Or project.Trim = "0" Then
                    Continue For
                End If

                Dim query = ""

                    ' The key includes the three project segments. If an invoice's project changes
                    ' between runs, a new row is inserted and the old one stays until a resync.
                    query = "update imported_supplierinvoice set time_supplierinvoicedate = '" & Left(toSQLstr(invoiceDate), 20) & "', " &
                        "str_suppliername = '" & Left(toSQLstr(supplierName), 50) & "', " &
                        "str_supplierinvoicetype = '" & Left(toSQLstr(invoiceType), 10) & "', " &
                        "dec_sum = '" & toSQLdec(Math.Abs(invoiceTotalIncVAT)) & "', " &
                        "str_supplierinvoiceno = '" & Left(toSQLstr(supplierinvoiceNo), 50) & "', " &
                        "dec_invoice_total = '" & toSQLdec(Math.Abs(invoiceTotalFromHeader)) & "' " &
                        "where int_documentno = '" & Left(toSQLstr(invoiceNumber), 50) & "' " &
                        "and int_company = " & externalSyncConfig.Company & " " &
                        "and int_project0 = " & toSQLint(getProjectSegments(project, 0)) & " " &
                        "and int_project1 = " & toSQLint(getProjectSegments(project, 1)) & " " &
                        "and int_project2 = " & toSQLint(getProjectSegments(project, 2))

                    k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()

                If k = 0 Then
                    ' The insert also stores the full project string next to its segments. The
                    ' update never changes that string because it is part of the key.
                    query = "insert into imported_supplierinvoice (int_project0, int_project1, int_project2, str_project, int_documentno, int_company, time_supplierinvoicedate, str_suppliername, str_supplierinvoicetype, dec_sum, dec_invoice_total, str_supplierinvoiceno) values (" & toSQLint(getProjectSegments(project, 0)) & ", " & toSQLint(getProjectSegments(project, 1)) & ", " & toSQLint(getProjectSegments(project, 2)) & ", '" & toSQLstr(project) & "', '" & Left(toSQLstr(invoiceNumber), 50) & "', " & externalSyncConfig.Company & ", '" & Left(toSQLstr(invoiceDate), 20) & "', '" & Left(toSQLstr(supplierName), 50) & "', '" & Left(toSQLstr(invoiceType), 10) & "', '" & toSQLdec(Math.Abs(invoiceTotalIncVAT)) & "', '" & toSQLdec(Math.Abs(invoiceTotalFromHeader)) & "', '" & Left(toSQLstr(supplierinvoiceNo), 50) & "')"
                    k = New SqlClient.SqlCommand(query, conn2).ExecuteNonQuery()
                End If

                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantSupplierinvoice: updatedRows = " & k & " on " & query)
                End If

                rowCount = rowCount + 1

                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()
            Next row

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantSupplierinvoice: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Price lists come from rna rows with kod 66. id becomes str_no, and the name is stored as "id
    ''' - namn", so id 5 with namn "Bas" gives "5 - Bas".
    ''' </summary>
    Private Sub ImportBriljantASPPricelist()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_pricelist where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim query_pricelist = "select * from rna where kod = 66"

            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(clientPath, username, password)
            Dim data As DataTable = svc.GetData("dr", clientId, query_pricelist)

            Dim query2 = ""

            ' Unlike the other importers, this loop does not update time_sync.
            For Each row In data.Rows
                Dim plnr As Object = row.Item("id")
                Dim ben As Object = row.Item("namn")

                Dim k = 0

                    query2 = "update imported_pricelist set str_name = @str_name " &
                            "where str_no = @str_no " &
                            "and int_company = " & externalSyncConfig.Company

                    Dim cmd As New SqlClient.SqlCommand(query2, conn2)
                    ' The name and number are passed as parameters. The company is concatenated
                    ' into the statement text.
                    cmd.Parameters.AddWithValue("@str_name", CStr(plnr & " - " & ben))
                    cmd.Parameters.AddWithValue("@str_no", Convert.ToString(plnr))
                    k = cmd.ExecuteNonQuery()

                If k = 0 Then
                    query2 = "insert into imported_pricelist (str_no, str_name, int_company) values (@str_no, @str_name, " & externalSyncConfig.Company & ")"
                    cmd = New SqlClient.SqlCommand(query2, conn2)
                    cmd.Parameters.AddWithValue("@str_no", Convert.ToString(plnr))
                    cmd.Parameters.AddWithValue("@str_name", CStr(plnr & " - " & ben))
                    k = cmd.ExecuteNonQuery()
                End If

                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantPricelist: updatedRows = " & k & " on " & query2)
                End If

            Next row

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantPricelist: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This chooses between one combined query and a slower two-pass path. Parameter2 to Parameter5
    ''' give endpoint, user, password and client number.
    ''' </summary>
    Private Sub ImportBriljantASPPrice()
        Try
            Dim endpoint = externalSyncConfig.Parameter2
            Dim username = externalSyncConfig.Parameter3
            Dim password = externalSyncConfig.Parameter4
            Dim clientNumber = Integer.Parse(externalSyncConfig.Parameter5)

            If int_status = 2 Then
                Log.Information("Resync")

                Dim query = "delete from imported_price where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim client As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)
            Dim dataTable As DataTable = Nothing

            ' The combined query is preferred because it writes each final price once. The
            ' fallback first writes default prices and corrects them afterwards, so list prices
            ' are wrong while it runs, as the warning states.
            Dim success = TryGetPricesSingleOperation(client, clientNumber, dataTable)
            If success And dataTable IsNot Nothing Then
                ImportBriljantASPPriceSingleOperation(dataTable)
            Else
                Log.Warning("Unable to get Briljant articles in one operation, articles might get wrong price while this is running")
                ImportBriljantASPPriceMultipleOperations(client, clientNumber)
            End If

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantPrice: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The price-list price is used unless it is DBNull or toSQLstr turns it into an empty string.
    ''' In those cases the article's default price is used. Either value goes through toSQLdec.
    ''' </summary>
    Private Function GetPrice(ByVal pricelistPrice As Object, ByVal defaultPrice As Object) As Object
        If (IsDBNull(pricelistPrice)) Then
            Return toSQLdec(defaultPrice)
        ElseIf (String.IsNullOrEmpty(toSQLstr(pricelistPrice))) Then
            Return toSQLdec(defaultPrice)
        Else
            Return toSQLdec(pricelistPrice)
        End If
    End Function

    ''' <summary>
    ''' Each article/price-list pair produced by the combined query is written here. The key is
    ''' price list, article number and company.
    ''' </summary>
    Private Sub ImportBriljantASPPriceSingleOperation(ByVal prices As DataTable)
        For Each price In prices.Rows
            Dim pricelistPrice As Object = price("pricelistPrice")
            Dim defaultPrice As Object = price("defaultPrice")

            ' The article number passes through Convert.ToInt32, so "0012" is stored as "12", and
            ' a non-numeric anr throws. That exception is caught by ImportBriljantASPPrice, which
            ' ends the import.
            Dim no = Left(toSQLstr(Convert.ToInt32(price("articleNumber"))), 50)
            Dim pricelist As Object = price("pricelist")

            Dim price2 As Object = GetPrice(pricelistPrice, defaultPrice)

            Dim k = 0
                Dim query = "update imported_price set dec_price = @dec_price " &
                             "where str_pricelist = @str_pricelist " &
                             "and str_no = @str_no " &
                             "and int_company = " & externalSyncConfig.Company

                Dim cmdUpdate As New SqlClient.SqlCommand(query, conn2)
                cmdUpdate.Parameters.AddWithValue("@dec_price", price2)
                cmdUpdate.Parameters.AddWithValue("@str_pricelist", Convert.ToString(pricelist))
                cmdUpdate.Parameters.AddWithValue("@str_no", no)
                k = cmdUpdate.ExecuteNonQuery()
                ' In this method the duplicate warning is logged right after the update, before
                ' the insert check.
                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantPrice: updatedRows = " & k & " on " & query)
                End If

            If k = 0 Then
                Dim cmdInsert As New SqlClient.SqlCommand("insert into imported_price (str_pricelist, str_no, dec_price, int_company) values (@str_pricelist, @str_no, @dec_price, " & externalSyncConfig.Company & ")", conn2)
                cmdInsert.Parameters.AddWithValue("@str_pricelist", Convert.ToString(pricelist))
                cmdInsert.Parameters.AddWithValue("@str_no", no)
                cmdInsert.Parameters.AddWithValue("@dec_price", price2)
                k = cmdInsert.ExecuteNonQuery()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The combined price query is tried up to three times with no pause between attempts. The
    ''' function returns True on the first call that does not throw, even if the table is Nothing,
    ''' which the caller checks. After three failures only the last exception is logged, and prices
    ''' keeps whatever the caller passed in.
    ''' </summary>
    Private Function TryGetPricesSingleOperation(ByVal client As BriljantASP.BriljantASPSoapClient, ByVal clientId As Integer, ByRef prices As DataTable) As Boolean
        Dim tries = 0
        Dim lastException As Exception = Nothing
        While tries < 3
            Try
                ' The derived table pairs every far article with every price-list number found in
                ' fpl plus list 1; the union also removes duplicate numbers. The left join fills
                ' pricelistPrice only where fpl has a row for that pair. An article without its
                ' own price in a list therefore gets a null pricelistPrice, and GetPrice falls
                ' back to pris1.
                Dim query = "select article.anr as articleNumber, article.pris1 as defaultPrice, fpl.pris as pricelistPrice, article.plnr as pricelist from (select far.anr, far.pris1, pricelists.plnr from far, (select distinct plnr from fpl union select 1 from far) as pricelists) as article left join fpl on article.anr = fpl.anr and article.plnr = fpl.plnr order by article.anr, article.plnr"
                prices = client.GetData("df", clientId, query)
                Return True
            Catch ex As Exception
                lastException = ex
                ' Just clearing here since we're retrying
            End Try

            tries = tries + 1
        End While
        If lastException IsNot Nothing Then
            Log.Error(lastException, lastException.Message)
        End If
        Return False
    End Function

    ''' <summary>
    ''' This fallback runs in two passes. First, every far article is written with its pris1 into
    ''' list 1 and into every list found in fpl. Then the specific fpl prices overwrite those rows.
    ''' </summary>
    Private Sub ImportBriljantASPPriceMultipleOperations(ByVal client As BriljantASP.BriljantASPSoapClient, ByVal clientId As Integer)
        Dim query_plnr = "select distinct plnr from fpl"
        Dim data_plnr As DataTable = client.GetData("df", clientId, query_plnr)

        Dim pricelist As List(Of String) = New List(Of String)
        ' List 1 is always included. If fpl also contains plnr 1, that list appears twice and its
        ' rows are written twice with the same value.
        pricelist.Add("1")
        For Each row In data_plnr.Rows
            pricelist.Add(CStr(row.Item("plnr")))
        Next
        Dim query = "select * from far"

        Dim data As DataTable = client.GetData("df", clientId, query)
        For Each row In data.Rows
            ' anr is converted to Integer, so leading zeros are dropped just as in the
            ' single-operation path, and both paths produce the same str_no.
            Dim article_no As Integer = row.Item("anr")
            Dim description As String = row.Item("namn")
            Dim query2 = ""

            For Each plnr1 In pricelist
                Dim k = 0
                    query2 = "update imported_price set dec_price = '" & toSQLdec(row.Item("pris1")) & "' " & _
                             "where str_pricelist = @str_pricelist " & _
                             "and str_no = '" & Left(toSQLstr(article_no), 50) & "' " & _
                             "and int_company = " & externalSyncConfig.Company

                    Dim cmdUpdate As New SqlClient.SqlCommand(query2, conn2)
                    cmdUpdate.Parameters.AddWithValue("@str_pricelist", plnr1)
                    k = cmdUpdate.ExecuteNonQuery()
                If k = 0 Then
                    query2 = "insert into imported_price (str_pricelist, str_no, dec_price, int_company) values (@str_pricelist, '" & Left(toSQLstr(article_no), 50) & "', '" & toSQLdec(row.Item("pris1")) & "', " & externalSyncConfig.Company & ")"
                    Dim cmdInsert As New SqlClient.SqlCommand(query2, conn2)
                    cmdInsert.Parameters.AddWithValue("@str_pricelist", plnr1)
                    k = cmdInsert.ExecuteNonQuery()
                End If
                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantPrice: updatedRows = " & k & " on " & query2)
                End If
            Next
        Next

        Dim query_fpl = "select * from fpl"
        Dim data3 As DataTable = client.GetData("df", clientId, query_fpl)

        ' The first pass inserted every article/list pair, so an update is enough here. An fpl row
        ' for an article missing from far changes nothing.
        For Each row In data3.Rows
            Dim k = 0
            Dim query3 = ""
            Dim article_no As Integer
            Dim plnr As Integer

            Try
                article_no = row.Item("anr")
                plnr = row.Item("plnr")

                ' A "-" is placed before the value when the raw pris text contains a minus sign,
                ' and the value goes into the statement unquoted.
                query3 = "update imported_price set dec_price = " &
                          IIf(InStr(row.Item("pris"), "-") > 0, "-", "") &
                          toSQLdec(row.Item("pris")) &
                          " where str_pricelist = '" & plnr & "'" &
                          " and str_no = '" & article_no & "'" &
                          " and int_company = " & externalSyncConfig.Company
                k = New SqlClient.SqlCommand(query3, conn2).ExecuteNonQuery()

            Catch ex As Exception
                ' Each fpl row has its own Try. A bad row logs only its stack trace, k stays 0 and
                ' the loop continues with the next row.
                Log.Error(ex.StackTrace)
            End Try
            If k > 1 Then
                Log.Information("WARNING! externalSyncImportBriljantPrice: updatedRows = " & k & " on " & query3)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Paid customer invoices (rkf with rest = 0) are recorded in imported_invoice_payment, one row
    ''' per company and document number. The net amount bel minus moms is stored as the payment sum.
    ''' </summary>
    Private Sub ImportBriljantASPInvoicePayment()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_invoice_payment where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)
            ' The query already limits rows to rest = 0. The left join to rku only adds the
            ' customer name, which this routine does not write.
            Dim data As DataTable = svc.GetData("dr", clientId, "select rkf.fnr as documentno, rkf.dat as invdate, rkf.knr as customerid, rku.knamn as customername, rkf.moms as invmoms, rkf.bel as invsum, rkf.bel - rkf.moms as invxmoms, rkf.rest as invrest, rkf.hdat as timepaid from rkf left join rku on rkf.knr = rku.knr where rkf.rest = 0")

            Dim documentno As String
            Dim timepaid As String
            Dim netto As Decimal
            For Each row In data.Rows
                ' The document number goes through toSQLint and ToString, so it takes the same
                ' numeric form the invoice import uses for int_documentno.
                documentno = toSQLint(row("documentno")).ToString
                netto = row("invxmoms")

                timepaid = toSQLstr(row.Item("timepaid"))

                Dim invrest As Decimal = row("invrest")
                ' When timepaid has at least eight characters, the first eight are reformatted as
                ' yyyy-MM-dd and any further characters are dropped.
                If timepaid.Length >= 8 Then
                    timepaid = timepaid.Substring(0, 4) & "-" & timepaid.Substring(4, 2) & "-" & timepaid.Substring(6, 2)
                End If

                ' This repeats the query's rest = 0 filter, so every returned row normally passes.
                If invrest = 0 Then
                    ' This is a payment. we've only got one of thoose in briljant
                    Dim k = 0
                    Dim query As String

                        query = "update imported_invoice_payment set dec_sum = @dec_sum, time_payment_date = @time_payment_date where int_company = @int_company and int_documentno = @int_documentno"

                        Dim cmd = New SqlClient.SqlCommand(query, conn2)
                        cmd.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                        cmd.Parameters.AddWithValue("@dec_sum", netto)
                        cmd.Parameters.AddWithValue("@int_documentno", documentno)
                        cmd.Parameters.AddWithValue("@time_payment_date", timepaid)
                        k = cmd.ExecuteNonQuery()

                    If k = 0 Then
                        query = "insert into imported_invoice_payment (int_company, dec_sum, int_documentno, time_payment_date) values (@int_company, @dec_sum, @int_documentno, @time_payment_date)"
                        cmd = New SqlClient.SqlCommand(query, conn2)
                        cmd.Parameters.AddWithValue("@int_company", externalSyncConfig.Company)
                        cmd.Parameters.AddWithValue("@dec_sum", netto)
                        cmd.Parameters.AddWithValue("@int_documentno", documentno)
                        cmd.Parameters.AddWithValue("@time_payment_date", timepaid)
                        k = cmd.ExecuteNonQuery()
                    End If

                    rowCount = rowCount + 1
                    Dim cmdTime = New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                    cmdTime.ExecuteNonQuery()

                End If
            Next

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantInvoicePayment: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' For each rkf invoice, this sums its vtyp 32 ledger rows per project and writes one
    ''' imported_invoice row per project. Parameter3 to Parameter6 give endpoint, user, password and
    ''' client number.
    ''' </summary>
    Private Sub ImportBriljantASPInvoice()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter3
            Dim username As String = externalSyncConfig.Parameter4
            Dim password As String = externalSyncConfig.Parameter5
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter6)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_invoice where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)

            Dim data As DataTable = svc.GetData("dr", clientId, "select rkf.fnr as documentno, rkf.dat as invdate, rkf.knr as customerid, rku.knamn as customername, rkf.moms as invmoms, rkf.bel as invsum, rkf.bel as invincmoms, rkf.bel - rkf.moms as invxmoms, rkf.rest as invrest, rkf.hdat as timepaid from rkf left join rku on rkf.knr = rku.knr")

            Dim i As Integer = 0

            Dim documentno As String
            Dim customername As String
            Dim netto As Decimal
            Dim restnetto As Decimal
            Dim brutto As Decimal
            Dim invoicetype As String
            For Each row In data.Rows
                documentno = toSQLint(row("documentno")).ToString
                Dim invdate As String = toSQLstr(row("invdate"))
                Dim customerid As String = toSQLstr(row("customerid"))
                customername = toSQLstr(row("customername"))
                netto = row("invxmoms")
                restnetto = row("invrest")
                brutto = row("invincmoms")

                ' The type comes from the header net amount (bel minus moms): zero or more gives
                ' "F", negative gives "K". It is decided before netto is reused for the project
                ' sums.
                invoicetype = If(netto >= 0, "F", "K")
                Dim isCancelled As Integer = 0

                ' invdate has to have at least eight characters. A shorter value throws and ends
                ' the import.
                invdate = invdate.Substring(0, 4) & "-" & invdate.Substring(4, 2) & "-" & invdate.Substring(6, 2)

                Dim query2 As String = "select * from rtr where vtyp = 32 and ver = " & documentno
                ' Each invoice costs two more SOAP calls, each through a new client: one for its
                ' ledger rows and one for the pfa lookup.
                Dim data2 As DataTable = GetBriljantSoapClient(endpoint, username, password).GetData("dr", clientId, query2)

                'We get the invoice rows and summarizes alla the invoices "rows"
                Dim rowData As Dictionary(Of String, Dictionary(Of String, Double))
                ' rowData maps each project code to its running totals, "sum" over bel and "vat"
                ' over vbel. Rows with project "0" or empty are left out.
                rowData = New Dictionary(Of String, Dictionary(Of String, Double))
                Dim rowProj As String
                For Each row2 In data2.Rows
                    rowProj = toSQLstr(row2.Item("proj"))
                    If rowProj = "0" Or rowProj = "" Then
                        Continue For
                    End If

                    Dim rowBel As Object = row2.Item("bel")
                    Dim rowVat As Object = row2.Item("vbel")
                    If Not rowData.ContainsKey(rowProj) Then
                        ' Amounts are parsed after "." is replaced by ",", so parsing relies on a
                        ' current culture with a comma decimal separator. For example, two rows
                        ' for project "100" with bel "250.50" / vbel "50.10" and bel "100" / vbel
                        ' "20" give sum 350.5 and vat 70.1.
                        rowData.Add(rowProj, New Dictionary(Of String, Double) From {{"sum", Double.Parse(Replace(rowBel, ".", ","))}, {"vat", Double.Parse(Replace(rowVat, ".", ","))}})
                    Else
                        ' Only the adding step is wrapped in "Summation error". A parse failure on
                        ' a project's first row escapes unwrapped. Either way the import ends at
                        ' this invoice.
                        Try
                            rowData(rowProj)("sum") += Double.Parse(Replace(rowBel, ".", ","))
                            rowData(rowProj)("vat") += Double.Parse(Replace(rowVat, ".", ","))
                        Catch ex As Exception
                            Throw New Exception("Summation error", ex)
                        End Try
                    End If
                Next
                Dim query3 = "select knamn from pfa where fnr = " & documentno
                Dim data3 As DataTable = GetBriljantSoapClient(endpoint, username, password).GetData("dp", clientId, query3)

                Dim rowObj As Object
                For Each rowObj In data3.Rows
                    ' The invoice counts as cancelled when any pfa row with the same fnr, from the
                    ' "dp" source, has a knamn containing "makulerad" in any letter case.
                    If CStr(rowObj("knamn")).ToLower.Contains("makulerad") Then
                        isCancelled = 1
                        Exit For
                    End If
                Next

                For Each pro In rowData
                    ' Use pro.value["sum"] - pro.value["vat"]
                    Dim proj = pro.Key
                    ' The net amount per project is sum minus vat, so the example above gives
                    ' 350.5 − 70.1 = 280.4. A cancelled invoice writes 0 here, while its invoice
                    ' total stays the header bel.
                    netto = pro.Value("sum") - pro.Value("vat")
                    If isCancelled = 1 Then
                        netto = 0
                    End If
                    Dim k = 0

                    Dim query4 As String = ""
                        ' dec_invoice_total is the whole invoice's bel on every project row.
                        ' Adding it over one document's rows therefore counts it once per project.
                        query4 = "update imported_invoice set time_invoicedate = '" & Left(toSQLstr(invdate), 20) & "', " &
                                "str_customername = '" & Left(toSQLstr(customername), 50) & "', " &
                                "str_invoicetype = '" & Left(toSQLstr(invoicetype), 10) & "', " &
                                "dec_sum = '" & toSQLdec(Math.Abs(netto)) & "', " &
                                "int_canceled = '" & toSQLint(isCancelled) & "', " &
                                "dec_invoice_total = '" & toSQLdec(Math.Abs(brutto)) & "' " &
                                "where int_documentno = '" & toSQLstr(documentno) & "' " &
                                "and int_company = " & externalSyncConfig.Company & " " &
                                "and int_project0 = " & toSQLint(getProjectSegments(proj, 0)) & " " &
                                "and int_project1 = " & toSQLint(getProjectSegments(proj, 1)) & " " &
                                "and int_project2 = " & toSQLint(getProjectSegments(proj, 2))

                        k = New SqlClient.SqlCommand(query4, conn2).ExecuteNonQuery()

                    If k = 0 Then
                        ' The document number is stored quoted here, and the update matches it
                        ' quoted, so both statements compare the same text form.
                        query4 = "insert into imported_invoice (int_documentno, int_company, time_invoicedate, str_customername, str_invoicetype, dec_sum, dec_invoice_total, int_canceled, int_project0, int_project1, int_project2, str_project) " & _
                                 "values ('" & toSQLstr(documentno) & "', " & externalSyncConfig.Company & ", '" & Left(toSQLstr(invdate), 20) & "', '" & Left(toSQLstr(customername), 50) & "', '" & Left(toSQLstr(invoicetype), 10) & "', '" & toSQLdec(Math.Abs(netto)) & "', '" & toSQLdec(Math.Abs(brutto)) & "', '" & toSQLint(isCancelled) & "', " & toSQLint(getProjectSegments(proj, 0)) & ", " & toSQLint(getProjectSegments(proj, 1)) & ", " & toSQLint(getProjectSegments(proj, 2)) & ", '" & toSQLstr(proj) & "')"
                        k = New SqlClient.SqlCommand(query4, conn2).ExecuteNonQuery()
                    End If

                    If k > 1 Then
                        Log.Information("WARNING! externalSyncImportBriljantInvoice: updatedRows = " & k & " on " & query4)
                    End If
                Next
                ' Invoices with no project rows write nothing, but they are still counted and
                ' time-stamped.
                rowCount = rowCount + 1

                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()
                i = i + 1
            Next

        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantInvoice: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Customers from rku are written to imported_customer, keyed by the converted knr plus
    ''' company. Parameter6 names the rku column that holds the price list and defaults to "pkod"
    ''' when empty.
    ''' </summary>
    Private Sub ImportBriljantASPCustomer()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)
            Dim customerNumbering As String = If(String.IsNullOrEmpty(externalSyncConfig.Parameter6), "pkod", externalSyncConfig.Parameter6)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_customer where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)

            Dim data As DataTable = svc.GetData("dr", clientId, "select * from rku")

            Dim priceListNumber As String
            Dim zipCode As String
            Dim city As String
            For Each row In data.Rows
                ' Each pair of spaces in kadr3 is replaced once, so three spaces become two rather
                ' than one.
                Dim address3 = If(row.Item("kadr3") = "", "", Replace(CStr(row.Item("kadr3")), "  ", " "))
                ' The postcode is the first run of three digits, an optional whitespace character
                ' and two digits, so "123 45 Town" gives "123 45". With no such run it is empty.
                zipCode = Regex.Match(address3, "\d{3}\s?\d{2}").Value
                ' The city is the last whitespace-separated token when it contains a word
                ' character, so "123 45 Town" gives "Town". A trailing space leaves an empty last
                ' token and an empty city.
                Dim parts() As String = Regex.Split(address3, "\s")
                city = If(Regex.IsMatch(parts.Last, "\w+"), parts.Last, "")
                ' CStr throws on DBNull in the chosen column, which ends the import through the
                ' Catch.
                priceListNumber = CStr(row.Item(customerNumbering))
                If String.IsNullOrEmpty(priceListNumber) Then
                    ' When the column is empty, knr itself becomes the price list if
                    ' imported_pricelist has that str_no for this company. Otherwise
                    ' customer_default_pricelist is used. A new context is opened for each such
                    ' customer.
                    Using context As ZalsaLio.Data.Models.MelroroContext = New ZalsaLio.Data.Models.MelroroContext(dsn)
                        Dim customerid As String = CStr(row.Item("knr"))
                        Dim companyId As Integer = externalSyncConfig.Company
                        If context.imported_pricelist.Where(Function(x) x.str_no = customerid And x.int_company = companyId).Any() Then
                            priceListNumber = CStr(row.Item("knr"))
                        Else
                            priceListNumber = customer_default_pricelist
                        End If
                    End Using
                End If

                Dim orgnumber = CStr(row.Item("knr"))
                ' The customer number is scaled like project numbers, so "12,5" becomes "125000"
                ' under a comma-decimal culture.
                orgnumber = ConvertCustomerNumber(orgnumber)
                Dim k = 0
                Dim query2 = ""

                    ' int_buildservice is set to 0 and str_discount_agreement to an empty string
                    ' on every run, overwriting any other value.
                    query2 = "update imported_customer set str_corporateno = '" & Left(toSQLstr(row.Item("orgnr")), 15) & "', " &
                            "str_assigner = '" & Left(toSQLstr(row.Item("knamn")), 50) & "', " &
                            "str_invoice_name = '" & Left(toSQLstr(row.Item("ref1")), 100) & "', " &
                            "str_invoice_address1 = '" & Left(toSQLstr(row.Item("kadr1")), 50) & "', " &
                            "str_invoice_address2 = '" & Left(toSQLstr(row.Item("kadr2")), 50) & "', " &
                            "str_invoice_postcode = '" & Left(toSQLstr(zipCode), 20) & "', " &
                            "str_invoice_city = '" & Left(toSQLstr(city), 50) & "', " &
                            "str_invoice_phone = '" & Left(toSQLstr(row.Item("tel")), 50) & "', " &
                            "str_pricelist = '" & Left(toSQLstr(priceListNumber), 50) & "', " &
                            "str_invoice_mobile = '" & Left(toSQLstr(row.Item("mobil")), 50) & "', " &
                            "str_invoice_fax = '" & Left(toSQLstr(row.Item("fax")), 50) & "', " &
                            "str_invoice_email = '" & Left(toSQLstr(row.Item("email")), 80) & "', " &
                            "int_buildservice = '0', " &
                            "str_discount_agreement = '', " &
                            "str_paycond = '" & Left(toSQLstr(row.Item("bvkod")), 50) & "' " &
                            "where str_no = '" & Left(toSQLstr(orgnumber), 50) & "' " &
                            "and int_company = " & externalSyncConfig.Company
                    k = New SqlClient.SqlCommand(query2, conn2).ExecuteNonQuery()

                If k = 0 Then
                    query2 = "insert into imported_customer (int_company, str_no, str_corporateno, str_assigner, str_invoice_name, str_invoice_address1, str_invoice_address2, str_invoice_postcode, str_invoice_city, str_invoice_phone, str_pricelist, str_invoice_mobile, str_invoice_fax, str_invoice_email, int_buildservice, str_discount_agreement, str_paycond " &
                             ") values (" & externalSyncConfig.Company &
                             ", '" & Left(toSQLstr(orgnumber), 50) & "', '" & Left(toSQLstr(row.Item("orgnr")), 15) & "', '" & Left(toSQLstr(row.Item("knamn")), 50) & "', '" & Left(toSQLstr(row.Item("ref1")), 100) & "', '" & Left(toSQLstr(row.Item("kadr1")), 50) & "', '" & Left(toSQLstr(row.Item("kadr2")), 50) & "', '" & Left(toSQLstr(zipCode), 20) & "', '" & Left(toSQLstr(city), 50) & "', '" & Left(toSQLstr(row.Item("tel")), 50) & "', '" & Left(toSQLstr(priceListNumber), 50) & "', '" & Left(toSQLstr(row.Item("mobil")), 50) & "', '" & Left(toSQLstr(row.Item("fax")), 50) & "', '" & Left(toSQLstr(row.Item("email")), 80) & "', '0', '', '" & Left(toSQLstr(row.Item("bvkod")), 50) & "'" &
                             ")"
                    k = New SqlClient.SqlCommand(query2, conn2).ExecuteNonQuery()
                End If
                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantCustomer: updatedRows = " & k & " on " & query2)
                End If

                rowCount = rowCount + 1

                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()

            Next
        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantCustomer: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Articles from far are written to imported_article with their purchase price inpris and name.
    ''' The key is the last 16 characters of the trimmed anr plus the company.
    ''' </summary>
    Private Sub ImportBriljantASPArticle()
        Try
            Dim clientPath As String = externalSyncConfig.Parameter2
            Dim username As String = externalSyncConfig.Parameter3
            Dim password As String = externalSyncConfig.Parameter4
            Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter5)

            If int_status = 2 Then
                Log.Information("Resync")
                Dim query = "delete from imported_article where isnull(int_nodelete, 0) = 0 and int_company = " & externalSyncConfig.Company
                Dim cmd As New SqlClient.SqlCommand(query, conn2)
                cmd.ExecuteNonQuery()
            End If

            Dim rowCount = 0

            Dim endpoint As String = clientPath
            Dim svc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(endpoint, username, password)

            Dim data As DataTable = svc.GetData("df", clientId, "select * from far")
            For Each row In data.Rows
                Dim k = 0
                Dim number As String = CStr(row.Item("anr"))
                ' Leading zeros are removed, so "000123" becomes "123", matching the article
                ' number used by ImportBriljantASPMelroroArticle.
                number = number.TrimStart(CChar("0"))
                Dim query2 = ""

                    query2 = "update imported_article set dec_pricebuy = '" & toSQLdec(row.Item("inpris")) & "', " & _
                        "str_name = '" & Left(toSQLstr(row.Item("namn")), 50) & "' " & _
                        "where str_no = '" & Left(toSQLstr(Right(number, 16)), 50) & "' " & _
                        "and int_company = " & externalSyncConfig.Company
                    k = New SqlClient.SqlCommand(query2, conn2).ExecuteNonQuery()

                If k = 0 Then
                    query2 = "insert into imported_article (str_no, dec_pricebuy, str_name, int_company) values ('" & Left(toSQLstr(Right(number, 16)), 50) & "', '" & toSQLdec(row.Item("inpris")) & "', '" & Left(toSQLstr(row.Item("namn")), 50) & "', " & externalSyncConfig.Company & ")"
                    k = New SqlClient.SqlCommand(query2, conn2).ExecuteNonQuery()
                End If

                If k > 1 Then
                    Log.Information("WARNING! externalSyncImportBriljantArticle: updatedRows = " & k & " on " & query2)
                End If

                rowCount = rowCount + 1

                Dim cmdTime As New SqlClient.SqlCommand("update external_sync_config set time_sync = getdate() where id = " & externalSyncConfig.Id, conn3)
                cmdTime.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Log.Error(ex, "ERROR externalSyncImportBriljantArticle: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Document numbers assigned in Briljant are written back to local records listed in
    ''' external_sync. Each record's flag is cleared only after its type has been handled.
    ''' Parameter3 to Parameter6 give endpoint, user, password and client number.
    ''' </summary>
    Private Sub ImportBriljantASPReadbackId()
        Dim clientPath As String = externalSyncConfig.Parameter3
        Dim username As String = externalSyncConfig.Parameter4
        Dim password As String = externalSyncConfig.Parameter5
        Dim clientId As Integer = Integer.Parse(externalSyncConfig.Parameter6)
        ' conn1 holds the open reader for the whole loop, and a SqlConnection without MARS cannot
        ' run other commands while a reader is open on it. The updates therefore go through the
        ' other connections.
        Dim conn1 As New SqlClient.SqlConnection(dsn)
        Dim conn2 As New SqlClient.SqlConnection(dsn)
        Dim eConn As New SqlClient.SqlConnection(dsn)
        Dim pConn As New SqlClient.SqlConnection(dsn)
        Dim uConn As New SqlClient.SqlConnection(dsn)

        conn1.Open()
        ' Only rows flagged int_readback = 1 for this company are processed.
        Dim strSQL As String = "select id, int_objecttype, int_writebackid from external_sync where int_readback = 1 and int_company = " & externalSyncConfig.Company
        Dim rs3 As SqlClient.SqlDataReader = New SqlClient.SqlCommand(strSQL, conn1).ExecuteReader
        Dim objectId As Object
        Dim valueQuery As String

        While rs3.Read
            Dim doExternalUpdate As Boolean = False
            Try

                objectId = rs3.Item("int_objecttype")

                ' Types 0, 1 and 4 are cleared straight away. Types 2 and 3 are cleared only when
                ' Briljant returns at least one match. Any other type keeps its flag.
                If objectId = 0 Then
                    doExternalUpdate = True
                ElseIf objectId = 1 Then
                    doExternalUpdate = True
                ElseIf objectId = 2 Then '2 = invoice
                    ' The external_sync id is searched inside fih as "(id:N)", so id 42 matches
                    ' text containing "(id:42)". The doubled quotes become literal double quotes
                    ' around the LIKE pattern in the query sent to Briljant.
                    valueQuery = String.Format("select fnr as r from ffa where fih LIKE ""%(id:{0})%""", rs3.Item("id"))
                    Dim invoiceSvc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(clientPath, username, password)
                    Dim data As DataTable = invoiceSvc.GetData("df", clientId, valueQuery)
                    If data Is Nothing Then
                        Throw New BriljantEmptyResponseException(String.Format("{0} is null", NameOf(data)))
                    End If
                    ' conn2 is opened and closed per record. The Catch closes it after an error so
                    ' that the next record's Open does not throw on an already open connection.
                    conn2.Open()
                    Dim invoiceReturnValue As Object
                    ' Every returned row updates the same preinvoice, identified by
                    ' int_writebackid. With several matches the last fnr wins.
                    For Each invoice In data.Rows
                        invoiceReturnValue = invoice("r")
                        strSQL = "update preinvoice set int_documentno = @int_documentno where id = @id"
                        query = New SqlClient.SqlCommand(strSQL, conn2)
                        query.Parameters.AddWithValue("@int_documentno", invoiceReturnValue)
                        query.Parameters.AddWithValue("@id", rs3.Item("int_writebackid"))
                        query.ExecuteNonQuery()
                        doExternalUpdate = True
                    Next
                    conn2.Close()
                ElseIf objectId = 3 Then 'payment -> supplierinvoice
                    ' The supplier invoice is found in Briljant by ref4 holding the external_sync
                    ' id. The local row is set to status 3 with the returned fnr.
                    valueQuery = "select fnr as r from rlf where ref4 = '" & rs3.Item("id") & "'"
                    Dim paymentSvc As BriljantASP.BriljantASPSoapClient = GetBriljantSoapClient(clientPath, username, password)
                    Dim paymentData As DataTable = paymentSvc.GetData("dr", clientId, valueQuery)
                    Dim retVal As Object
                    conn2.Open()
                    eConn.Open()
                    pConn.Open()
                    For Each row In paymentData.Rows
                        retVal = row.Item("r")
                        strSQL = "update supplierinvoice set int_status = " & 3 & ", int_documentno = @int_documentno where id = @id"
                        query = New SqlClient.SqlCommand(strSQL, conn2)
                        query.Parameters.AddWithValue("@int_documentno", retVal)
                        query.Parameters.AddWithValue("@id", rs3.Item("int_writebackid"))
                        query.ExecuteNonQuery()
                        doExternalUpdate = True
                    Next
                    conn2.Close()
                    eConn.Close()
                    pConn.Close()
                ElseIf objectId = 4 Then 'payment -> invoice
                    doExternalUpdate = True
                End If
                ' The flag is cleared through its own connection, opened and closed for each
                ' record.
                If doExternalUpdate Then
                    uConn.Open()
                    strSQL = "update external_sync set int_readback = 0 where id = " & rs3.Item("id")
                    query = New SqlClient.SqlCommand(strSQL, uConn)
                    query.ExecuteNonQuery()
                    uConn.Close()
                End If
            Catch ex As Exception
                ' The error is logged, open connections are closed, and the loop continues with
                ' the next record, which keeps its flag for a later run.
                Log.Error(ex, "ERROR externalSyncImportBriljantReadbackId: " & ex.Message)
                If conn2.State = ConnectionState.Open Then conn2.Close()
                If eConn.State = ConnectionState.Open Then eConn.Close()
                If pConn.State = ConnectionState.Open Then pConn.Close()
                If uConn.State = ConnectionState.Open Then uConn.Close()
            End Try
        End While
        ' Errors outside the per-record Try, such as opening conn1 or running the first query,
        ' reach the caller.
        rs3.Close()
        conn1.Close()
    End Sub

    ''' <summary>
    ''' A value containing "." has it replaced by "," and is parsed with the current culture. A
    ''' value containing "," is parsed directly. The result is multiplied by 10000, so "1.5" becomes
    ''' "15000" under a comma-decimal culture. Values with neither character are returned unchanged.
    ''' </summary>
    Function ConvertProjectNumber(ByVal projectNumber As String) As String
        If projectNumber.Contains(".") Then
            Return (Convert.ToDouble(projectNumber.Replace(".", ",")) * 10000).ToString
        ElseIf projectNumber.Contains(",") Then
            Return (Convert.ToDouble(projectNumber) * 10000).ToString
        End If
        Return projectNumber
    End Function

    ''' <summary>
    ''' Customer numbers follow the same rule as project numbers, so "2,5" becomes "25000" under a
    ''' comma-decimal culture.
    ''' </summary>
    Function ConvertCustomerNumber(ByVal custumerNumber As String) As String
        If custumerNumber.Contains(".") Then
            Return (Convert.ToDouble(custumerNumber.Replace(".", ",")) * 10000).ToString
        ElseIf custumerNumber.Contains(",") Then
            Return (Convert.ToDouble(custumerNumber) * 10000).ToString
        End If
        Return custumerNumber
    End Function

End Module
