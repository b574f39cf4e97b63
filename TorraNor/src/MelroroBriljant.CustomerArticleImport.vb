' Copies customers and articles from a Briljant source, read over OLE DB, into the
' imported_customer and imported_article tables on a SQL Server connection, scoped to the
' configured company. Each import opens the source with Parameter1, clears rows without
' int_nodelete when int_status is 2, then handles each source row with a parameterised update
' keyed on number and company, inserting only when that update touched nothing. Shared helpers
' bind the row values, passing each through ColumnText so nulls become empty text and values are
' cut to fixed lengths. After each row the sync config's time_sync is stamped on a separate
' connection, and any exception is logged and ends that import after closing the source.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text
Imports System.Reflection
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports System.ServiceModel
Imports Serilog
Imports System.Windows.Forms
Imports ZalsaLio.InvokeSync
Imports System.Linq
Imports Listener
Imports ADKNET
Imports ZalsaLio.Core.Services
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Win32
Imports ZalsaLio.Container
Imports ZalsaLio.Core.SharedKernel
Imports ZalsaLio.Core.Infrastructure
Imports ZalsaLio.Infrastructure
Imports ZalsaLio.ExternalSync.Fortnox.APILibrary
Imports ZalsaLio.ExternalSync.Fortnox.SyncExtension
Imports ZalsaLio.ExternalSync.Edi
Imports ZalsaLio.ExternalSync.Upsales
Imports ZalsaLio.ExternalSync.Agresso
Imports ZalsaLio.ExternalSync.Also

Partial Module MelroroBriljant

	''' <summary>
	''' Reads every rku row as a customer; an exception on any row stops the loop, and rows already
	''' written stay in place.
	''' </summary>
	Private Sub ImportBriljantCustomer()
		Try
		CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter1)
		OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter1)
		' Parameter6 names the source column holding the price list, and an empty setting falls
		' back to pkod.
		Dim strNoCol = If(String.IsNullOrEmpty(__global__externalSyncConfig.Parameter6), "pkod", __global__externalSyncConfig.Parameter6)

		' Status 2 is a full resync: unprotected rows are deleted first, so the upsert below
		' recreates them from the source.
		If int_status = 2 Then
			Log.Information("Resync")
			Dim command3 As SqlCommand = New SqlCommand("delete from imported_customer where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
			command3.ExecuteNonQuery()
		End If

		Dim count = 0

		Dim reader = New OleDbCommand("select * from rku", connBriljant).ExecuteReader()
		Dim fieldNames = Enumerable.Range(0, reader.FieldCount).ToArray().Select(Function(x) reader.GetName(x)).ToList()
		Dim c = 0

		While reader.Read()

			' Each pair of spaces becomes one before parsing, so "123 45  Town" becomes "123 45
			' Town"; a null or empty kadr3 becomes "".
			Dim kadr3 As String = If(IsDBNull(reader("kadr3")) OrElse reader("kadr3") = "", "", Replace(reader("kadr3"), "  ", " "))
			' The postcode is the first run of three digits, an optional whitespace character and
			' two digits, so "123 45 Town" gives "123 45", and text without such a run gives "".
			Dim invoice_postcode As String = System.Text.RegularExpressions.Regex.Match(kadr3, "\d{3}\s?\d{2}").Value
			Dim invoice_city As String

			' The city is the last whitespace-separated token, so "123 45 Town" gives "Town"; an
			' empty kadr3, or one ending in whitespace, leaves a last token of "" that fails the
			' \w+ test and yields an empty city.
			Dim kadr3split As String() = System.Text.RegularExpressions.Regex.Split(kadr3, "\s")
			If System.Text.RegularExpressions.Regex.IsMatch(kadr3split.Last, "\w+") Then
				invoice_city = kadr3split.Last
			Else
				invoice_city = ""
			End If

			' pricelist
			Dim str_pricelist As String = If(IsDBNull(reader(strNoCol)), "", CStr(reader(strNoCol)))

			' The customer-specific lookup uses the raw knr value, not the converted number later
			' stored as str_no.
			If String.IsNullOrEmpty(str_pricelist) Then
				' the pricelist value has not been found in previous step, check in imported_pricelist if customer has a separate price list
				' if not found use standard pricelist
				Using dbRekyl = New ZalsaLio.Data.Models.RekylContext(dsn)
					Dim knr As String = reader("knr")
					Dim company As Integer = __global__externalSyncConfig.Company.Value

					' Any() only tests existence, so a customer with several imported_pricelist
					' rows still gets one price list named after knr.
					Dim pricelists = dbRekyl.imported_pricelist.Where(Function(x) x.str_no = knr And x.int_company = company).Any()

					If pricelists Then
						str_pricelist = reader("knr")
					Else
						str_pricelist = customer_default_pricelist
					End If
				End Using
			End If

			Dim columns = fieldNames.Aggregate("", Function(current, col) current & String.Format("'{0}',", reader(col)))

			Dim str_no = CStr(reader("knr"))
			' The converted number is both the update's match key and the value an insert stores,
			' so both statements receive the same str_no.
			str_no = ConvertCustomerNumber(str_no)

			Dim updatedRows = 0
			Dim sql_query = ""
			' The update also runs during a resync, where only rows kept by int_nodelete can
			' match.
				sql_query =
					"update imported_customer set str_corporateno = @corporateno, str_assigner = @assigner, " &
					"str_invoice_name = @invoice_name, str_invoice_address1 = @invoice_address1, str_invoice_address2 = @invoice_address2, " &
					"str_invoice_postcode = @invoice_postcode, str_invoice_city = @invoice_city, str_invoice_phone = @invoice_phone, " &
					"str_pricelist = @pricelist, str_invoice_mobile = @invoice_mobile, str_invoice_fax = @invoice_fax, " &
					"str_invoice_email = @invoice_email, int_buildservice = '0', str_discount_agreement = '', str_paycond = @paycond " &
					"where str_no = @no and int_company = " & __global__externalSyncConfig.Company
				Dim updateCommand As New SqlCommand(sql_query, conn2)
				' One helper binds both the update and the insert, so every parameter named in
				' either SQL text must be added there.
				AddCustomerParameters(updateCommand, reader, str_no, invoice_postcode, invoice_city, str_pricelist)
				updatedRows = updateCommand.ExecuteNonQuery()

			' Zero rows means no customer matched str_no and company, so the row is inserted.
			If updatedRows = 0 Then
				' int_buildservice and str_discount_agreement are fixed to '0' and '' here,
				' matching what the update writes.
				sql_query =
					"insert into imported_customer (int_company, str_no, str_corporateno, str_assigner, " &
					"str_invoice_name, str_invoice_address1, str_invoice_address2, str_invoice_postcode, str_invoice_city, " &
					"str_invoice_phone, str_pricelist, str_invoice_mobile, str_invoice_fax, str_invoice_email, " &
					"int_buildservice, str_discount_agreement, str_paycond " &
					") values (" &
					__global__externalSyncConfig.Company & ", " &
					"@no, @corporateno, @assigner, @invoice_name, @invoice_address1, @invoice_address2, " &
					"@invoice_postcode, @invoice_city, @invoice_phone, @pricelist, @invoice_mobile, @invoice_fax, " &
					"@invoice_email, '0', '', @paycond)"
				Dim insertCommand As New SqlCommand(sql_query, conn2)
				AddCustomerParameters(insertCommand, reader, str_no, invoice_postcode, invoice_city, str_pricelist)
				updatedRows = insertCommand.ExecuteNonQuery()
			End If

			' More than one affected row means several imported_customer rows share this number
			' and company; all were updated and only this log line records it.
			If updatedRows > 1 Then
				Log.Information("WARNING! externalSyncImportBriljantCustomer: updatedRows = " & updatedRows & " on " & sql_query)
			End If
			count += 1

			' time_sync is stamped after every row on conn3, so after an exception it reflects the
			' last row finished before it.
			Dim command3 As SqlCommand = New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
			command3.ExecuteNonQuery()

			c = c + 1
		End While

		reader.Close()

		CloseBriljantConnection(connBriljant)
	Catch ex As Exception
		' The source connection is closed on this path too, so it is released whether the loop
		' ends normally or fails.
		Log.[Error](ex, "ERROR externalSyncImportBriljantCustomer: " & ex.Message)
		CloseBriljantConnection(connBriljant)
	End Try
	End Sub

	''' <summary>
	''' Mirrors the customer import for far rows, matching articles on the trimmed number and
	''' company and writing only purchase price and name.
	''' </summary>
	Private Sub ImportBriljantArticle()
		Try
		CreateTempDatabaseWhenRunningInGroup1(__global__externalSyncConfig.Parameter1)
		OpenBriljantConnection(connBriljant, __global__externalSyncConfig.Parameter1)

		If int_status = 2 Then
			Log.Information("Resync")
			Dim command3 As SqlCommand = New SqlCommand("delete from imported_article where isnull(int_nodelete, 0) = 0 and int_company = " & __global__externalSyncConfig.Company, conn2)
			command3.ExecuteNonQuery()
		End If

		Dim count = 0


		Dim reader = New OleDbCommand("select * from far", connBriljant).ExecuteReader()
		Dim fieldNames = Enumerable.Range(0, reader.FieldCount).ToArray().Select(Function(x) reader.GetName(x)).ToList()
		Dim c = 0

		While reader.Read()

			Dim updatedRows = 0

			' as we will be loading all articles for all subsidaries
			' it is possible that the same article number exists in several subsidaries
			' but they will still be different articles with different prices

			' SO -> an article is uniquely identified by artno, subno and company

			Dim str_no As String = reader("anr")
			' remove leading zeroes before each article number
			str_no = str_no.TrimStart(New Char() {"0"c})

			Dim sql_query = ""

				' Matching uses the zero-trimmed number, so source numbers "00123" and "123"
				' update the same row.
				sql_query = "update imported_article set dec_pricebuy = @pricebuy, " &
							"str_name = @name " &
							"where str_no = @no " &
							"and int_company = " & __global__externalSyncConfig.Company
				Dim updateCommand As New SqlCommand(sql_query, conn2)
				AddArticleParameters(updateCommand, reader, str_no)
				updatedRows = updateCommand.ExecuteNonQuery()

			' No article matched this number and company, so a new row is inserted with the same
			' bound values.
			If updatedRows = 0 Then
				sql_query = "insert into imported_article (str_no, dec_pricebuy, str_name, int_company) " &
							"values (@no, @pricebuy, @name, " &
							"" & __global__externalSyncConfig.Company & ")"
				Dim insertCommand As New SqlCommand(sql_query, conn2)
				AddArticleParameters(insertCommand, reader, str_no)
				updatedRows = insertCommand.ExecuteNonQuery()
			End If
			' Several matches mean duplicate article rows for this number and company; all were
			' updated and the duplication is only logged.
			If updatedRows > 1 Then
				Log.Information("WARNING! externalSyncImportBriljantArticle: updatedRows = " & updatedRows & " on " & sql_query)
			End If

			c = c + 1
			count += 1

			' As in the customer import, the stamp after each row means an exception leaves
			' time_sync at the last finished article.
			Dim command3 As SqlCommand = New SqlCommand("update external_sync_config set time_sync = getdate() where id = " & __global__externalSyncConfig.Id, conn3)
			command3.ExecuteNonQuery()
		End While

		reader.Close()

		CloseBriljantConnection(connBriljant)

	Catch ex As Exception
		Log.[Error](ex, "ERROR externalSyncImportBriljantArticle: " & ex.Message)
		CloseBriljantConnection(connBriljant)
	End Try
	End Sub

	''' <summary>
	''' Nothing and DBNull become "", anything else goes through CStr, and Left keeps at most length
	''' characters, so ("ABCDEFG", 3) gives "ABC" while shorter text is returned whole.
	''' </summary>
	Private Function ColumnText(value As Object, length As Integer) As String
		Dim text As String = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
		Return Left(text, length)
	End Function

	''' <summary>
	''' Each length cuts the value before binding, so longer source text is stored truncated instead
	''' of being passed at full length.
	''' </summary>
	Private Sub AddCustomerParameters(command As SqlCommand, reader As OleDbDataReader, str_no As String, invoice_postcode As String, invoice_city As String, str_pricelist As String)
		command.Parameters.AddWithValue("@no", ColumnText(str_no, 50))
		command.Parameters.AddWithValue("@corporateno", ColumnText(reader("orgnr"), 15))
		command.Parameters.AddWithValue("@assigner", ColumnText(reader("knamn"), 50))
		command.Parameters.AddWithValue("@invoice_name", ColumnText(reader("ref1"), 100))
		command.Parameters.AddWithValue("@invoice_address1", ColumnText(reader("kadr1"), 50))
		command.Parameters.AddWithValue("@invoice_address2", ColumnText(reader("kadr2"), 50))
		command.Parameters.AddWithValue("@invoice_postcode", ColumnText(invoice_postcode, 20))
		command.Parameters.AddWithValue("@invoice_city", ColumnText(invoice_city, 50))
		command.Parameters.AddWithValue("@invoice_phone", ColumnText(reader("tel"), 50))
		command.Parameters.AddWithValue("@pricelist", ColumnText(str_pricelist, 50))
		command.Parameters.AddWithValue("@invoice_mobile", ColumnText(reader("mobil"), 50))
		command.Parameters.AddWithValue("@invoice_fax", ColumnText(reader("fax"), 50))
		command.Parameters.AddWithValue("@invoice_email", ColumnText(reader("email"), 80))
		command.Parameters.AddWithValue("@paycond", ColumnText(reader("bvkod"), 50))
	End Sub

	Private Sub AddArticleParameters(command As SqlCommand, reader As OleDbDataReader, str_no As String)
		' Right keeps the last 16 characters, so a 20-character number loses its first four, and
		' the 50-character cap from ColumnText never shortens it further.
		command.Parameters.AddWithValue("@no", ColumnText(Right(str_no, 16), 50))
		' The purchase price goes through toSQLdec instead of ColumnText, so no length cut applies
		' to it.
		command.Parameters.AddWithValue("@pricebuy", toSQLdec(reader("inpris")))
		command.Parameters.AddWithValue("@name", ColumnText(reader("namn"), 50))
	End Sub

End Module
