' Imports supplier price lists into the article table, with one handler per supplier file format
' chosen by syncHandlerPriceImport from the configured resource type. Each handler reads file
' paths and options from __global__externalSyncConfig, looks up the article_unit and
' article_supplier property ids, resolves the supplier value, and can create a matching imported
' price list. It then turns each row into an article number, name, unit, sales price and buy
' price, often using a second discount file, and updates the article found for prefix plus number
' and supplier or inserts a new one. The handlers share the connection variable conn: GetArticleId
' opens it for each row, AddArticle or UpdateArticle run on it, and the handler closes it
' afterwards, while AddUnitToCash opens and closes it around its own queries.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Serilog
Imports Sheet = OfficeOpenXml
Imports ZalsaLio.Core.Types.Extensions.String.ToDouble
Imports ZalsaLio.ExternalSync.Edi.Suppliers.Solar.ArticlePrice
Imports ZalsaLio.Integration.Price.Carpings
Imports ZalsaLio.Integration.Price.Elektroskandia
Imports ZalsaLio.Integration.Price.Eio
Imports ZalsaLio.Integration.Price.Onninen
Imports ZalsaLio.Integration.Price.Selga
Imports ZalsaLio.Integration.Price.Solar
Imports EioArticle = ZalsaLio.Integration.Price.Eio.Article
Imports LundagrossistenArticle = ZalsaLio.Integration.Price.Lundagrossisten.Article
Imports ExternalSyncType = ZalsaLio.Core.Types.Enums.ExternalSyncType

Module RekylPriceImport

    ''' <summary>
    ''' Picks the handler from the configured resource type. A type that is not listed here matches
    ''' no Case, so the Select does nothing and no file is read.
    ''' </summary>
    Public Sub syncHandlerPriceImport()
        Select Case __global__externalSyncConfig.ResourceType
            Case ExternalSyncType.ImportPriceElectroscandia : syncHandlerElectroscandia()
            Case ExternalSyncType.ImportPriceFagerhult : syncHandlerFagerhult()
            Case ExternalSyncType.ImportPriceMalmbergs : syncHandlerMalmbergs()
            Case ExternalSyncType.ImportPriceSelga : syncHandlerSelga()
            Case ExternalSyncType.ImportPriceSolar : syncHandlerSolar()
            Case ExternalSyncType.ImportPriceCopiax : syncHandlerCopiax()
            Case ExternalSyncType.ImportPriceDahl : syncHandlerDahl()
            Case ExternalSyncType.ImportPriceStorel : syncHandlerStorel()
            Case ExternalSyncType.ImportPriceCarpings : syncHandlerCarpings()
            Case ExternalSyncType.ImportPriceOnninen : syncHandlerOnninen()
            Case ExternalSyncType.ImportPriceLundagrossisten : syncHandlerLundagrossisten()
            Case ExternalSyncType.ImportPriceBeijer : syncHandlerBeijer()
            Case ExternalSyncType.ImportPriceBevego : syncHandlerBevego()
        End Select
    End Sub
    ''' <summary>
    ''' Imports either an EIO file or a semicolon file with a header row. Unlike the other handlers,
    ''' the prefix comes from Parameter2 and the supplier name from Parameter3. The local artnr is
    ''' passed in the slot UpdateArticle and AddArticle use for str_badge, and it stays "", so the
    ''' badge is written empty.
    ''' </summary>
    Public Sub syncHandlerLundagrossisten()

        '*** Define variables
        Dim unitcash As New Dictionary(Of String, String)
        ' Parameter1 is the price file path, used both for EIO detection and for reading the
        ' lines.
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter2)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter3)
        ' When no supplier name is configured, the handler's default name is used.
        ' GetArticleSupplierValue looks that name up as an article_supplier value or creates it.
        If articleSupplierName = "" Then articleSupplierName = "Lundagrossisten"
        Dim articleCategory As Integer
        ' A blank or non-numeric Parameter9 falls back to default_article_category. The category
        ' is only written when an article is inserted; UpdateArticle does not change it.
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        ' The shared connection is opened for the two property lookups and for
        ' GetArticleSupplierValue, which closes it again. From then on each row reopens it through
        ' GetArticleId.
        conn = New SqlConnection(dsn)
        conn.Open()
        ' Id of the property whose values are units. AddUnitToCash uses it to find or create a
        ' unit value for each distinct unit name.
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        ' Resolves the supplier name to its int_no, creating the value if it is missing. That
        ' number filters the article lookups, is stored as int_supplier on new articles, and gives
        ' the price list number 1000 + value.
        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        ' With Parameter5 = "1" the price list row is ensured here, and AddArticle and
        ' UpdateArticle also copy each sales price into imported_price.
        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        ' The format check chooses between the two parsers below. Both produce the same article
        ' type, so the loop after them is shared.
        Dim isEio As Boolean = EioParser.IsEioFile(priceFile)
        Dim articles = Nothing
        Dim totalSyncItems As Integer = 0

        If isEio Then
            Dim eioPosts = New EioParser(priceFile).Parse()
            ' Header posts are dropped so that only article records become articles.
            Dim articleLines = eioPosts.Where(Function(post As EioPost) post.Posttype <> FileSectionTypes.Header)

            Dim allLines As List(Of String) = IO.File.ReadAllLines(priceFile, Encoding.Default).ToList
            ' An EIO record has the article number (the RSK number, an integer), name, unit and
            ' gross price, and no net price, so the net price is the gross price too.
            articles = articleLines.Select(Function(post As EioPost) As LundagrossistenArticle
                                               Dim record = New EioArticle(post.Line)
                                               ' CInt throws on a non-numeric article number.
                                               ' Because ToList runs the whole projection here,
                                               ' such a value stops the handler before any row is
                                               ' written.
                                               Return New LundagrossistenArticle() With {.Rsk = CInt(record.ArticleNo),
                                                            .Artikelbenamning = record.Name,
                                                            .Nettopris = record.Price,
                                                            .Bruttopris = record.Price,
                                                            .ForpEnh = record.Unit}
                                           End Function).ToList
            ' The total counts every line of the file, header posts included, so it can be larger
            ' than the number of articles the loop handles.
            totalSyncItems = allLines.Count
        Else
            Dim allLines As List(Of String) = IO.File.ReadAllLines(priceFile, Encoding.Default).ToList
            ' The first line is a header and is skipped.
            Dim dataLines = allLines.Skip(1)
            articles = dataLines.Select(Function(line As String) As LundagrossistenArticle
                                            Dim lineParts = line.Split(";"c)
                                            ' Semicolon fields are: RSK number, name, three prices
                                            ' in hundredths, unit, and two more fields. For
                                            ' example, "4567;Kabel;12350;9900;12350;m;..." gives
                                            ' Mangdpris 123.5, Nettopris 99 and Bruttopris 123.5.
                                            ' Only the name, unit, RSK number and the net and
                                            ' gross prices reach the database.
                                            Return New LundagrossistenArticle() With {.Rsk = CInt(lineParts(0)),
                                                            .Artikelbenamning = lineParts(1),
                                                            .Mangdpris = Integer.Parse(lineParts(2)) / 100,
                                                            .Nettopris = Integer.Parse(lineParts(3)) / 100,
                                                            .Bruttopris = Integer.Parse(lineParts(4)) / 100,
                                                            .ForpEnh = lineParts(5),
                                                            .Lundanr = lineParts(6),
                                                            .ForpStl = lineParts(7)}
                                        End Function).ToList
            ' This count includes the header line.
            totalSyncItems = allLines.Count
        End If

        '*** Loop through the updated or inserted articles
        Dim artnr As String = ""
        Dim currentSyncItem As Integer = 0
        Dim articleExists As Boolean
        ' For each article: make sure its unit is cached, look up the existing article, update it
        ' or insert it, then close the connection that GetArticleId opened.
        For Each row In articles
            ' The unit cache maps a unit name to its object_value int_no, so each distinct unit
            ' hits the database once per run.
            If Not unitcash.ContainsKey(row.ForpEnh) Then
                AddUnitToCash(unitcash, row.ForpEnh, articleUnitPropperty)
            End If

            ' GetArticleId opens the shared connection and leaves it open for UpdateArticle or
            ' AddArticle. articleId is still 0 when it is passed, so a failed lookup returns 0
            ' with articleExists False and the row goes to the insert branch.
            Dim articleId As Integer = GetArticleId(row.Rsk, articleNumberPrefix, articleSupplierValue, articleId, articleExists)

            If articleExists Then
                ' The gross price becomes dec_price and the net price becomes dec_pricebuy.
                UpdateArticle(row.Bruttopris, unitcash, row.ForpEnh, articleId, row.Artikelbenamning, row.Nettopris, artnr, articleSupplierValue, row.rsk)
            Else
                AddArticle(row.Bruttopris, row.Rsk, unitcash, row.ForpEnh, articleNumberPrefix, articleSupplierValue, row.Artikelbenamning, row.Nettopris, artnr, articleCategory)
            End If

            ' This close has to happen every row. The next GetArticleId calls conn.Open again, and
            ' opening a connection that is already open throws, which would be caught there as a
            ' failed search.
            conn.Close()
            currentSyncItem += 1
            ' Sync time is touched after every row, while statistics are written once, after the
            ' loop.
            UpdateSyncTime(__global__externalSyncConfig.Id)
        Next

        '*** Update total sync items and current counter
        UpdateSyncStatistics(totalSyncItems, currentSyncItem, __global__externalSyncConfig.Id)

    End Sub
    ''' <summary>
    ''' Imports a headerless semicolon price file and derives buy prices from a second file that
    ''' maps a discount code to a discount. Price columns are: 0 article number, 1 name, 2 unit, 3
    ''' discount code, 4 sales price. Parameter6 controls whether leading zeros are removed from the
    ''' article number.
    ''' </summary>
    Private Sub syncHandlerStorel()

        '*** Define variables
        Dim unitcash As New Dictionary(Of String, String)
        Dim discounts As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        ' Any value other than "0", including an empty Parameter6, strips leading zeros. "000123"
        ' becomes "123", while "000" becomes "", and that row is then not written.
        Dim removeZeroes As Boolean = (__global__externalSyncConfig.Parameter6 <> "0")
        If articleSupplierName = "" Then articleSupplierName = "Storel"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        ' Both files are read in full before the loop, and the discount file is read even when
        ' Parameter2 is blank.
        Dim filerows As List(Of String) = IO.File.ReadAllLines(priceFile, Encoding.Default).ToList()
        Dim discounts_ As List(Of String) = IO.File.ReadAllLines(discountFile, Encoding.Default).ToList()

        ' The total includes empty lines, and those are counted as processed below, so rowCount
        ' reaches totalRows.
        Dim totalRows As Integer = filerows.Count
        Dim rowCount As Integer = 0

        '*** Loop through the updated or inserted articles
        For Each rowstring In filerows
            ' The line is split before the empty check. An empty line is only counted and never
            ' reaches the database.
            Dim row As String() = rowstring.Split(";")
            If rowstring = "" Then
                rowCount += 1
                Continue For
            End If

            '*** Check field values
            Dim artnr As String = If(removeZeroes, row(0).TrimStart("0"c), row(0))
            Dim benamning As String = row(1)
            Dim ean As String = row(2)
            Dim forpadning As String = ""
            ' Double.Parse uses the current culture, so the decimal separator in column 4 has to
            ' match it.
            Dim utpris As Double = Double.Parse(row(4))
            Dim inpris As Double = 0
            Dim reskod As String = row(3)

            Try
                ' Each discount code is resolved once and cached. The whole discount file is
                ' scanned, and a later matching line overwrites an earlier one, so the last match
                ' wins. A code with no match is cached as 0.
                If Not discounts.ContainsKey(reskod) Then
                    discounts(reskod) = ""
                    For Each discountrow As String In discounts_
                        If discountrow <> "" Then
                            Dim rowdiscounts As String() = discountrow.Split(";")
                            If rowdiscounts(0) = reskod Then
                                discounts(reskod) = rowdiscounts(1)
                            End If
                        End If
                    Next
                    If discounts(reskod) = "" Then
                        discounts(reskod) = 0
                    End If
                End If
                If Not utpris.Equals(0) Then
                    ' The discount is in tenths of a percent: 250 gives 250 / 10 / 100 = 0.25, so
                    ' a sales price of 200 yields a buy price of 150. The cached string is
                    ' converted for the arithmetic; a non-numeric value throws, is logged, and
                    ' leaves inpris at 0. A sales price of 0 also leaves inpris at 0.
                    inpris = Math.Round(utpris * (1 - discounts(reskod) / 10 / 100), 2)
                End If

            Catch ex As Exception
                Log.Error(ex, "discountcash")
            End Try

            '*** Continue with known supplier
            If artnr <> "" Then

                ' Column 2, held in ean, is what keys the unit cache and fills the unit slot of
                ' UpdateArticle and AddArticle. forpadning, which stays "", is written as
                ' str_badge.
                If Not unitcash.ContainsKey(ean) Then
                    AddUnitToCash(unitcash, ean, articleUnitPropperty)
                End If

                Dim articleId As Integer
                Dim articleExists As Boolean
                articleId = GetArticleId(artnr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)

                If articleExists Then
                    UpdateArticle(utpris, unitcash, ean, articleId, benamning, inpris, forpadning, articleSupplierValue, artnr)
                Else
                    AddArticle(utpris, artnr, unitcash, ean, articleNumberPrefix, articleSupplierValue, benamning, inpris, forpadning, articleCategory)
                End If

                ' Closes the connection that GetArticleId opened. It is reached only when the
                ' article number is not empty, which is also the only case where GetArticleId ran.
                conn.Close()

            End If

            rowCount += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)

        Next

        '*** Update total sync items and current counter
        UpdateSyncStatistics(totalRows, rowCount, __global__externalSyncConfig.Id)

    End Sub
    ''' <summary>
    ''' Reads articles from an EIO file or from raw lines parsed by ElektroskandiaArticle. Buy
    ''' prices come from a fixed-width discount file keyed by material class. An optional net price
    ''' file named in Parameter10 can then override the buy price for each article number.
    ''' </summary>
    Public Sub syncHandlerElectroscandia()

        '*** Define variables
        Dim unitcash As New Dictionary(Of String, String)
        Dim discounts As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Electroscandia"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category
        ' This is optional: when Parameter10 is empty, no net prices are loaded and the discount
        ' result stands.
        Dim netPriceFile As String = __global__externalSyncConfig.Parameter10

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim isEio As Boolean = EioParser.IsEioFile(priceFile)
        ' Declared up front because the EIO branch fills it item by item inside a Try.
        Dim articles As New List(Of ElektroskandiaArticle)()

        If isEio Then
            ' IMPORTANT NOTE: ALWAYS SET CODE PAGE TO 1 FOR ELECTROSKANDIA EIO PRICE FILES !!!
            Dim eioItems = New EioParser(priceFile).GetArticleItterator(VendorCode.EScandia)
            ' A parse error ends the EIO reading but keeps the articles already added, so the part
            ' of the file read before the error is still imported.
            Try
                Dim eioArticles As New List(Of EioArticle)
                For Each articleItem In eioItems
                    articles.Add(New ElektroskandiaArticle(articleItem))
                    eioArticles.Add(articleItem)
                Next

            Catch ex As Exception
                Log.Error(ex, $"Error on parsing eio price list {ex.Message} - {ex.StackTrace}")
            End Try
        Else
            Dim allLines As List(Of String) = IO.File.ReadAllLines(priceFile, Encoding.Default).ToList
            Dim priceLines = IO.File.ReadAllLines(priceFile, Encoding.Default)
            ' Every raw line is handed to ElektroskandiaArticle; no header line is skipped on this
            ' path.
            articles = priceLines.Select(Function(s) New ElektroskandiaArticle(s)).ToList
        End If

        Dim discounts_ As List(Of String) = IO.File.ReadAllLines(discountFile, Encoding.Default).ToList()
        ' The total is the article count, so the progress figures match the loop below.
        Dim totalRows As Integer = articles.Count
        Dim currentRows As Integer = 0

        Dim netPriceFileLines As New Dictionary(Of String, Nullable(Of Double))()

        If Not String.IsNullOrEmpty(netPriceFile) Then
            Try
                Dim netPriceFileLinesAll As List(Of String) = IO.File.ReadAllLines(netPriceFile, Encoding.Default).ToList
                ' The net price file has a header, which is skipped. Column 0 is the article
                ' number and column 2 the price. The first line for an article number wins.
                For Each nline In netPriceFileLinesAll.Skip(1)
                    Dim nlines As String() = nline.Split(";")
                    If Not netPriceFileLines.ContainsKey(nlines(0)) Then
                        ' The comma becomes a point before ToNullableDouble, and a price that does
                        ' not convert is stored as an entry without a value. A read or split error
                        ' is logged and keeps whatever entries were already loaded.
                        netPriceFileLines.Add(nlines(0), nlines(2).Replace(",", ".").ToNullableDouble(Nothing))
                    End If
                Next
            Catch ex As Exception
                Log.Error(ex, "Netto price")
            End Try
        End If

        '*** Loop through the updated or inserted articles
        For Each row In articles
            ' Statistics are written before the row is handled, so they show the rows finished
            ' before this one.
            UpdateSyncStatistics(totalRows, currentRows, __global__externalSyncConfig.Id)

            Try
                ' Each material class is resolved once and cached. The whole discount file is
                ' scanned, so the last matching line wins, and a class with no match is cached as
                ' 0.
                If Not discounts.ContainsKey(row.Materialklass) Then
                    discounts(row.Materialklass) = ""
                    For Each discountrow As String In discounts_
                        If discountrow <> "" Then
                            ' Discount lines are fixed width: characters 4 to 6 hold the material
                            ' class and characters 10 to 14 the percentage. The point is replaced
                            ' by a comma, so the conversion expects a comma-decimal culture. For
                            ' example, "12.5" becomes "12,5", and a sales price of 80 then yields
                            ' 80 × 0.875 = 70.
                            If Mid(discountrow, 4, 3) = row.Materialklass Then
                                discounts(row.Materialklass) = Replace(Mid(discountrow, 10, 5), ".", ",")
                            End If
                        End If
                    Next
                    If discounts(row.Materialklass) = "" Then
                        discounts(row.Materialklass) = 0
                    End If
                End If
                ' With a sales price of 0, Inpris is not recomputed and keeps the value the
                ' article object already holds.
                If Not row.Utpris.Equals(0) Then
                    row.Inpris = Math.Round(row.Utpris * (1 - discounts(row.Materialklass) / 100), 2)
                End If

            Catch ex As Exception
                Log.Error(ex, "discountcash")
            End Try

            '*** Continue with known supplier
            If row.ArtNr <> "" Then

                If Not unitcash.ContainsKey(row.Enhet) Then
                    AddUnitToCash(unitcash, row.Enhet, articleUnitPropperty)
                End If

                ' A net price for this article number replaces the buy price derived from the
                ' discount. An entry without a value keeps the discount result.
                If netPriceFileLines.ContainsKey(row.ArtNr) Then
                    Dim price = netPriceFileLines(row.ArtNr)
                    row.Inpris = If(price.HasValue, price.Value, row.Inpris)
                End If

                Dim articleId As Integer
                Dim articleExists As Boolean
                articleId = GetArticleId(row.ArtNr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)

                If articleExists Then
                    ' row.Ean fills the str_badge slot. Inpris here already reflects any net price
                    ' override.
                    UpdateArticle(row.Utpris, unitcash, row.Enhet, articleId, row.Benamning, row.Inpris, row.Ean, articleSupplierValue, row.ArtNr)
                Else
                    AddArticle(row.Utpris, row.ArtNr, unitcash, row.Enhet, articleNumberPrefix, articleSupplierValue, row.Benamning, row.Inpris, row.Ean, articleCategory)
                End If

                conn.Close()

            End If

            currentRows += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)
        Next

    End Sub
    ''' <summary>
    ''' Imports a fixed-width price file with no header, taking discounts from a semicolon file that
    ''' maps a discount code to a percentage. Part numbers are joined onto article numbers, and
    ''' every article is given the empty unit name.
    ''' </summary>
    Public Sub syncHandlerFagerhult()

        '*** Define variables
        Dim unitcash As New Dictionary(Of String, String)
        Dim discounts As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Fagerhult"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim priceFile_ As List(Of String) = IO.File.ReadAllLines(priceFile, Encoding.Default).ToList()
        Dim discounts_ As List(Of String) = IO.File.ReadAllLines(discountFile, Encoding.Default).ToList()

        Dim totalRows As Integer = priceFile_.Count
        Dim rowCount As Integer = 0

        '*** Loop through the updated or inserted articles
        For Each row As String In priceFile_

            ' Statistics are written before each row. Empty rows skip the increment below, so
            ' rowCount can end below totalRows.
            UpdateSyncStatistics(totalRows, rowCount, __global__externalSyncConfig.Id)

            '*** Check field values
            If row = "" Then
                Continue For
            End If

            ' Fixed positions: characters 4 to 5 hold the discount code, 6 to 13 the article
            ' number, 14 to 19 the part number, 20 to 44 the name, and 45 to 54 the sales price.
            Dim artnr = Trim(Mid(row, 6, 8))
            Dim delnummer = Mid(row, 14, 6)
            If CDbl(delnummer) <> 0 Then
                ' A non-zero part number is appended after a dash. Trim removes only spaces, so
                ' "12345" with part "000002" becomes "12345-000002".
                artnr = artnr & "-" & Trim(delnummer)
            End If
            Dim benamning = Trim(Mid(row, 20, 25))
            Dim ean = ""
            Dim forpadning = ""
            ' CDbl follows the current culture, so the price field's decimal separator has to
            ' match it.
            Dim utpris = CDbl(Trim(Mid(row, 45, 10)))
            Dim inpris As Double = 0
            Dim reskod = Trim(Mid(row, 4, 2))

            Try
                ' Each discount code is resolved once and cached. The last matching line in the
                ' discount file wins, and a code with no match is cached as 0.
                If Not discounts.ContainsKey(reskod) Then
                    discounts(reskod) = ""
                    For Each discountrow In discounts_
                        If discountrow <> "" Then
                            Dim rowdiscounts = Split(discountrow, ";")
                            If rowdiscounts(0) = reskod Then
                                discounts(reskod) = rowdiscounts(1)
                            End If
                        End If
                    Next
                    If discounts(reskod) = "" Then
                        discounts(reskod) = 0
                    End If
                End If
                If Not utpris.Equals(0) Then
                    ' The percentage is taken off the sales price: a discount of 20 turns 100 into
                    ' 80. A zero sales price leaves the buy price at 0.
                    inpris = Math.Round(utpris * (1 - (discounts(reskod) / 100)), 2)
                End If

            Catch ex As Exception
                Log.Error(ex, "discountcash")
            End Try

            '*** Continue with known supplier
            If artnr <> "" Then

                ' forpadning stays "", so every article from this file shares the single unit
                ' value found or created under the empty name.
                If Not unitcash.ContainsKey(forpadning) Then
                    AddUnitToCash(unitcash, forpadning, articleUnitPropperty)
                End If

                Dim articleId As Integer
                Dim articleExists As Boolean
                articleId = GetArticleId(artnr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)

                If articleExists Then
                    UpdateArticle(utpris, unitcash, forpadning, articleId, benamning, inpris, ean, articleSupplierValue, artnr)
                Else
                    AddArticle(utpris, artnr, unitcash, forpadning, articleNumberPrefix, articleSupplierValue, benamning, inpris, ean, articleCategory)
                End If

                conn.Close()
            End If

            rowCount += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)

        Next

    End Sub
    ''' <summary>
    ''' Imports a semicolon price file with a header and no discount file. Parameter2 is a
    ''' percentage used to mark up the file price. The dictionary named discounts serves as the unit
    ''' cache, keyed by column 4.
    ''' </summary>
    Public Sub syncHandlerMalmbergs()
        '*** Define variables
        Dim discounts As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim updateDiscount As String = Trim(__global__externalSyncConfig.Parameter2)
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Malmbergs"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim files = IO.File.ReadAllLines(priceFile, Encoding.Default).ToList()
        Dim totalLinesCount = files.Count
        Dim currentLineCount = 0
        Dim lineCount = 0

        For Each priceRow As String In files

            UpdateSyncStatistics(totalLinesCount, currentLineCount, __global__externalSyncConfig.Id)

            Dim strArray As String() = Split(priceRow, ";")
            ' The first line is skipped as a header, and only rows with at least six fields are
            ' used, because column 5 holds the price.
            If (lineCount > 0 And UBound(strArray) >= 5) Then
                ' *********** Add article
                Dim artnr As String = strArray(1)
                Dim benamning As String = strArray(2)
                Dim reskod As String = strArray(4)
                Dim forpadning As String = strArray(3)

                ' Dots are removed before the conversion, so "1.250" becomes 1250. This value is
                ' passed below in the buy price position.
                Dim utpris As Double = Replace(strArray(5), ".", "")
                ' Marks the column 5 price up by Parameter2 percent: a price of 100 with
                ' Parameter2 "20" gives 120.
                Dim inpris As Double = Math.Round(strArray(5) * (1 + (updateDiscount / 100)), 2)

                Dim articleExists As Boolean

                If artnr <> "" Then

                    ' Column 4, held in reskod, is the unit name here. Column 3, held in
                    ' forpadning, is written as str_badge.
                    If Not discounts.ContainsKey(reskod) Then
                        AddUnitToCash(discounts, reskod, articleUnitPropperty)
                    End If

                    Dim articleId As Integer
                    articleId = GetArticleId(artnr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)
                    If (articleExists) Then
                        ' Because of the argument order, the marked-up inpris becomes dec_price
                        ' and utpris becomes dec_pricebuy. With Parameter5 = "1" the marked-up
                        ' value also goes to the price list.
                        UpdateArticle(inpris, discounts, reskod, articleId, benamning, utpris, forpadning, articleSupplierValue, artnr)
                    Else
                        AddArticle(inpris, artnr, discounts, reskod, articleNumberPrefix, articleSupplierValue, benamning, utpris, forpadning, articleCategory)
                    End If

                    conn.Close()


                End If

            End If

            lineCount += 1
            currentLineCount += +1
            UpdateSyncTime(__global__externalSyncConfig.Id)
        Next

    End Sub
    ''' <summary>
    ''' Reads articles from an EIO file or from lines parsed by SelgaArticle. Buy prices come from a
    ''' semicolon discount file keyed by material class, with discounts given in tenths of a
    ''' percent.
    ''' </summary>
    Public Sub syncHandlerSelga()

        '*** Define variables
        Dim unitcash As New Dictionary(Of String, String)
        Dim discounts As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Selga"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            Call insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim isEio As Boolean = EioParser.IsEioFile(priceFile)
        Dim articles As New List(Of SelgaArticle)

        If isEio Then
            ' IMPORTANT NOTE: ALWAYS SET CODE PAGE TO 1 FOR SELGA EIO PRICE FILES !!!
            Dim eioItems = New EioParser(priceFile).GetArticleItterator(VendorCode.Selga)
            Try
                Dim eioArticles As New List(Of EioArticle)
                For Each articleItem In eioItems
                    articles.Add(New SelgaArticle(articleItem))
                    eioArticles.Add(articleItem)
                Next

            Catch ex As Exception
                Log.Error(ex, $"Error on parsing eio price list {ex.Message} - {ex.StackTrace}")
            End Try
        Else
            ' No header is skipped; every line of the price file is handed to SelgaArticle.
            Dim priceLines = GetFilePriceLines(priceFile)
            articles = priceLines.Select(Function(s) New SelgaArticle(s)).ToList
        End If

        ' Returns an empty list when Parameter2 is blank. Every class then caches a discount of 0,
        ' and the buy price equals the sales price.
        Dim discounts_ As List(Of String) = GetFileDiscountLines(discountFile)
        Dim totalRows As Integer = articles.Count
        Dim currentRows As Integer = 0

        '*** Loop through the updated or inserted articles
        For Each row In articles
            UpdateSyncStatistics(totalRows, currentRows, __global__externalSyncConfig.Id)

            Try
                ' Each material class is resolved once and cached. The last matching discount line
                ' wins.
                If Not discounts.ContainsKey(row.Materialklass) Then
                    discounts(row.Materialklass) = ""
                    For Each discountrow As String In discounts_
                        If discountrow <> "" Then
                            Dim rowdiscounts As String() = Split(discountrow, ";")
                            If rowdiscounts(0) = row.Materialklass Then
                                discounts(row.Materialklass) = rowdiscounts(1)
                            End If
                        End If
                    Next
                    If discounts(row.Materialklass) = "" Then
                        discounts(row.Materialklass) = 0
                    End If
                End If
                If Not row.Utpris.Equals(0) Then
                    ' The discount is divided by 1000, so a file value of 125 means 12.5%: a sales
                    ' price of 200 gives a buy price of 175.
                    row.Inpris = Math.Round(row.Utpris * (1 - (discounts(row.Materialklass) / 1000)), 2)
                End If

            Catch ex As Exception
                Log.Error(ex, "discountcash")
            End Try

            '*** Continue with known supplier
            If row.ArtNr <> "" Then

                If Not unitcash.ContainsKey(row.Enhet) Then
                    AddUnitToCash(unitcash, row.Enhet, articleUnitPropperty)
                End If

                Dim articleId As Integer
                Dim articleExists As Boolean
                articleId = GetArticleId(row.ArtNr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)

                If articleExists Then
                    UpdateArticle(row.Utpris, unitcash, row.Enhet, articleId, row.Benamning, row.Inpris, row.Ean, articleSupplierValue, row.ArtNr)
                Else
                    AddArticle(row.Utpris, row.ArtNr, unitcash, row.Enhet, articleNumberPrefix, articleSupplierValue, row.Benamning, row.Inpris, row.Ean, articleCategory)
                End If

                conn.Close()

            End If

            currentRows += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)
        Next

    End Sub
    ''' <summary>
    ''' Reads articles from an EIO file, or from a semicolon file with a header, into SolarArticle
    ''' objects. Every buy price is computed by SolarDiscountCalculator from the article number,
    ''' material class and sales price. Errors while setting up the price file stop the handler,
    ''' while errors in the discount file only fall back to an empty calculator.
    ''' </summary>
    Public Sub syncHandlerSolar()

        '*** Define variables
        Dim discounts As New Dictionary(Of String, String)
        Dim unitcash As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Solar"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            Call insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim isEio As Boolean = EioParser.IsEioFile(priceFile)
        Dim articles As New List(Of SolarArticle)
        Dim priceFilerows As New List(Of String)

        If isEio Then
            ' IMPORTANT NOTE: ALWAYS SET CODE PAGE TO 1 FOR SOLAR EIO PRICE FILES !!!
            Try
                ' The raw lines are read only for the row total. The EIO parser reads the file on
                ' its own.
                priceFilerows = GetFilePriceLines(priceFile)
                Dim eioItems = New EioParser(priceFile).GetArticleItterator(VendorCode.Solar)
                Try
                    Dim eioArticles As New List(Of EioArticle)
                    For Each articleItem In eioItems
                        articles.Add(New SolarArticle(articleItem))
                        eioArticles.Add(articleItem)
                    Next

                Catch ex As Exception
                    Log.Error(ex, $"Error on parsing eio price list {ex.Message} - {ex.StackTrace}")
                End Try
            Catch ex As Exception
                ' Setup failures are wrapped with the inner exception's message and rethrown,
                ' which ends the handler before any article is written.
                Throw New Exception($"Error on setting up eio parser {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            End Try
        Else
            Try
                priceFilerows = GetFilePriceLines(priceFile)
                ' The file is read a second time here, and its first line is skipped as a header.
                articles = GetFilePriceLines(priceFile).Skip(1).Select(Function(s) New SolarArticle(s)).ToList
            Catch ex As Exception
                Throw New Exception($"Error on setting up and parsing Solar price file {ex.Message} - {ex.InnerException?.Message} - {ex.StackTrace}", ex)
            End Try
        End If

        Dim solarDiscountFile As SolarDiscountCalculator
        Try
            ' A missing or unreadable discount file is logged and replaced by an empty calculator,
            ' so the import still runs. What GetPriceBuy returns in that case is decided by that
            ' class.
            solarDiscountFile = SolarDiscountCalculator.ParseFile(discountFile, Nothing)
        Catch ex As Exception
            Log.Error(ex, $"An error occured while parsing the discounts file '{discountFile}'")
            solarDiscountFile = New SolarDiscountCalculator()
        End Try

        ' The total is the raw line count, which includes the header line on the semicolon path.
        Dim totalRows As Integer = priceFilerows.Count
        Dim currentRows As Integer = 0

        Dim articlecount As Integer = 0

        For Each row In articles
            UpdateSyncStatistics(totalRows, currentRows, __global__externalSyncConfig.Id)

            ' The buy price is recomputed for every article and rounded to two decimals. This
            ' happens before the empty article number check, so it also runs for rows that are not
            ' written.
            row.Inpris = Convert.ToDouble(Math.Round(solarDiscountFile.GetPriceBuy(row.ArtNr, row.Materialklass, row.Utpris), 2))
            '*** Continue with known supplier
            If row.ArtNr <> "" Then

                If Not unitcash.ContainsKey(row.Enhet) Then
                    AddUnitToCash(unitcash, row.Enhet, articleUnitPropperty)
                End If

                Dim articleId As Integer
                Dim articleExists As Boolean
                articleId = GetArticleId(row.ArtNr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)

                If articleExists Then
                    UpdateArticle(row.Utpris, unitcash, row.Enhet, articleId, row.Benamning, row.Inpris, row.Ean, articleSupplierValue, row.ArtNr)
                Else
                    AddArticle(row.Utpris, row.ArtNr, unitcash, row.Enhet, articleNumberPrefix, articleSupplierValue, row.Benamning, row.Inpris, row.Ean, articleCategory)
                End If

                conn.Close()

            End If

            currentRows += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)
            articlecount += 1
        Next
    End Sub
    ''' <summary>
    ''' Imports a semicolon price file with a header, plus an optional discount file keyed by
    ''' discount code. The quantity price becomes the sales price, and the buy price is either
    ''' column 20 or the quantity price reduced by the discount.
    ''' </summary>
    Public Sub syncHandlerCopiax()

        '*** Define variables
        Dim unitcash As New Dictionary(Of String, String)
        Dim discounts As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Copiax"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            Call insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim priceFile_ As List(Of String) = GetFilePriceLines(priceFile)
        Dim discounts_ As List(Of String) = GetFileDiscountLines(discountFile)

        Dim totalRows As Integer = priceFile_.Count
        Dim rowCount As Integer = 0

        Dim articleCount As Integer = 0

        '*** Loop through the updated or inserted articles
        For Each row As String In priceFile_
            UpdateSyncStatistics(totalRows, rowCount, __global__externalSyncConfig.Id)

            ' The first line is a header; articleCount is used only to detect it.
            If articleCount > 0 Then
                '*** Get attributes from row
                Dim attributes As String() = Split(row, ";")
                ' Price file columns used: 0 article number, 1 name, 5 discount code, 7 product
                ' group, 11 unit, 18 quantity price, 20 price.
                Dim artnr As String = attributes(0)
                Dim benamning As String = attributes(1)
                Dim forpadning As String = attributes(11)
                Dim varugrupp As String = attributes(7)
                ' The strings are converted to Double implicitly, using the current culture. This
                ' code is outside any Try, so a non-numeric price ends the handler.
                Dim mangdpris As Double = attributes(18)
                Dim utpris As Double = attributes(20)
                Dim reskod As String = attributes(5)

                '*** Fetch discount
                If discountFile <> "" Then
                    Try
                        If Not discounts.ContainsKey(reskod) Then
                            discounts(reskod) = ""
                            For Each discountrow As String In discounts_
                                If Trim(discountrow) <> "" Then
                                    Dim rowdiscounts As String() = Split(discountrow, ";")
                                    If rowdiscounts(0) = reskod Then
                                        discounts(reskod) = rowdiscounts(2)
                                    End If
                                End If
                            Next
                            If discounts(reskod) = "" Then
                                discounts(reskod) = 0
                            End If
                        End If
                        If Not mangdpris.Equals(0) Then
                            ' The discount turns the quantity price into the buy price: a quantity
                            ' price of 200 with discount 15 gives 170. With a quantity price of 0,
                            ' utpris keeps its column 20 value.
                            utpris = Math.Round(mangdpris * (1 - (discounts(reskod) / 100)), 2)
                        End If
                    Catch ex As Exception
                        Log.Error(ex, "discountcash")
                    End Try
                End If

                '*** Add article
                If Not unitcash.ContainsKey(forpadning) Then
                    AddUnitToCash(unitcash, forpadning, articleUnitPropperty)
                End If

                Dim articleId As Integer
                Dim articleExists As Boolean
                articleId = GetArticleId(artnr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)
                If articleExists Then
                    ' mangdpris becomes dec_price, utpris becomes dec_pricebuy, and the product
                    ' group is written as str_badge.
                    UpdateArticle(mangdpris, unitcash, forpadning, articleId, benamning, utpris, varugrupp, articleSupplierValue, artnr)
                Else
                    AddArticle(mangdpris, artnr, unitcash, forpadning, articleNumberPrefix, articleSupplierValue, benamning, utpris, varugrupp, articleCategory)
                End If

                conn.Close()

            End If
            articleCount += 1

            rowCount += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)

        Next

    End Sub
    ''' <summary>
    ''' Imports a UTF-8 price file in which each line is parsed by OnninenBasePrice. It also loads a
    ''' discount file with a header into OnninenArticleDiscount objects. The buy price starts as the
    ''' base price and is replaced by a matching group discount, then by a matching article
    ''' discount.
    ''' </summary>
    Public Sub syncHandlerOnninen()

        '*** Define variables
        Dim discounts As New Dictionary(Of String, String)
        Dim unitcash As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Onninen"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        ' This handler reads the price file as UTF-8; the discount file uses the default encoding.
        Dim priceFilerows As List(Of String) = GetFilePriceLines(priceFile, Encoding.UTF8)
        Dim discountFilerows As List(Of String) = GetFileDiscountLines(discountFile)

        Dim totalRows As Integer = priceFilerows.Count
        Dim currentItem As Integer = 0

        Dim discounts_ As New List(Of OnninenArticleDiscount)

        ' Instansiera alla discounts och lägg upp i listan discounts_
        For Each discount_ As String In discountFilerows.Skip(1)
            Dim cp As New OnninenArticleDiscount(discount_)
            discounts_.Add(cp)
        Next

        For Each line As String In priceFilerows
            UpdateSyncStatistics(totalRows, currentItem, __global__externalSyncConfig.Id)

            Dim priceobj As New OnninenBasePrice(line)
            ' The buy price defaults to the base price and keeps it when the price is 0 or no
            ' discount matches.
            Dim buyprice = priceobj.Price
            If Not priceobj.Price = 0 Then
                ' Lets search for possible discounts
                Dim artdisc = discounts_.Find(Function(s) s.ArticleNumber = priceobj.ArticleNumber)
                ' The article discount is applied after the group discount, so when both match,
                ' the article discount wins. Find returns the first match in file order.
                Dim artgsdisc = discounts_.Find(Function(s) s.DiscountGroup = priceobj.DiscountGroup)
                If artgsdisc IsNot Nothing Then
                    buyprice = artgsdisc.CalculateDiscount(priceobj)
                End If
                If artdisc IsNot Nothing Then
                    buyprice = artdisc.CalculateDiscount(priceobj)
                End If
            End If

            ' Lines with an empty article number are not written but still count toward progress.
            If priceobj.ArticleNumber <> "" Then
                If Not unitcash.ContainsKey(priceobj.Unit) Then
                    AddUnitToCash(unitcash, priceobj.Unit, articleUnitPropperty)
                End If

                '*** Add article
                Dim articleId As Integer
                Dim articleExists As Boolean
                articleId = GetArticleId(priceobj.ArticleNumber, articleNumberPrefix, articleSupplierValue, articleId, articleExists)

                If articleExists Then
                    ' The base price becomes dec_price, the discounted price dec_pricebuy, and the
                    ' EAN code str_badge.
                    UpdateArticle(priceobj.Price, unitcash, priceobj.Unit, articleId, priceobj.Name, buyprice, priceobj.EanCode, articleSupplierValue, priceobj.ArticleNumber)
                Else
                    AddArticle(priceobj.Price, priceobj.ArticleNumber, unitcash, priceobj.Unit, articleNumberPrefix, articleSupplierValue, priceobj.Name, buyprice, priceobj.EanCode, articleCategory)
                End If

                conn.Close()
            End If

            currentItem += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)
        Next
    End Sub
    ''' <summary>
    ''' Imports a price file whose lines are parsed by CarpingsBasePrice, with prices in hundredths.
    ''' Buy prices come either from a group percentage or from a fixed net price per article number
    ''' in the discount file. With no match, the buy price is 0.
    ''' </summary>
    Public Sub syncHandlerCarpings()
        '*** Define variables
        Dim discounts As New Dictionary(Of String, String)
        Dim discounts2 As New Dictionary(Of String, String)
        Dim unitcash As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Carpings"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim priceFilerows As List(Of String) = GetFilePriceLines(priceFile)
        Dim discountFilerows As List(Of String) = GetFileDiscountLines(discountFile)
        Dim totalRows As Integer

        Dim discounts_ As New List(Of CarpingsArticleDiscount)

        ' Instansiera alla discounts och lägg upp i listan discounts_
        For Each discount_ As String In discountFilerows
            Dim cp As New CarpingsArticleDiscount(discount_)
            discounts_.Add(cp)
        Next
        totalRows = priceFilerows.Count
        Dim currentItem As Integer = 0

        For Each line As String In priceFilerows
            ' Statistics are written before the length check, and lines skipped by that check do
            ' not advance currentItem.
            UpdateSyncStatistics(totalRows, currentItem, __global__externalSyncConfig.Id)

            If line.Count < 5 Then Continue For 'Skiping a row if it is an empty row or a header with less than 5 characters

            Dim priceobj As New CarpingsBasePrice(line)
            ' Stays 0 unless one of the discounts below matches, so an article with no discount is
            ' written with a buy price of 0.
            Dim buyprice As Double = 0

            ' Check if any price raise exist and make calculations
            If priceobj.Price Then
                ' Lets search for possible discounts
                Dim artdisc = discounts_.Find(Function(s) s.ArticleGroup = priceobj.ArticleGroup)
                ' The group lookup feeds the percentage discount and the article number lookup
                ' feeds a fixed net price. The net price is applied second, so it wins when both
                ' match.
                Dim artgsdisc = discounts_.Find(Function(s) s.ArticleNumber = priceobj.ArticleNumber)
                If Not IsNothing(artdisc) Then
                    ' Prices are in hundredths and group discounts in tenths of a percent. A Price
                    ' of 10000 with Discount 125 gives 100 × (1 − 0.125) = 87.5.
                    buyprice = Math.Round(priceobj.Price / 100 * (1 - (artdisc.Discount / 1000)), 2)
                End If
                If Not IsNothing(artgsdisc) Then
                    ' NetPrice is also in hundredths, so 8450 becomes 84.5.
                    buyprice = artgsdisc.NetPrice / 100
                End If
            End If

            ' EAN-kod 
            Dim ean As String = ""

            If Not priceobj.ArticleNumber = "" Then
                If Not unitcash.ContainsKey(priceobj.Unit) Then
                    AddUnitToCash(unitcash, priceobj.Unit, articleUnitPropperty)
                End If

                '*** Add article
                Dim articleId As Integer
                Dim articleExists As Boolean
                articleId = GetArticleId(priceobj.ArticleNumber, articleNumberPrefix, articleSupplierValue, articleId, articleExists)
                If articleExists Then
                    ' Price / 100 becomes dec_price. ean stays "", so str_badge is written empty.
                    UpdateArticle(priceobj.Price / 100, unitcash, priceobj.Unit, articleId, priceobj.ArticleName, buyprice, ean, articleSupplierValue, priceobj.ArticleNumber)
                Else
                    AddArticle(priceobj.Price / 100, priceobj.ArticleNumber, unitcash, priceobj.Unit, articleNumberPrefix, articleSupplierValue, priceobj.ArticleName, buyprice, ean, articleCategory)
                End If

                conn.Close()
            End If

            currentItem += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)

        Next

    End Sub
    ''' <summary>
    ''' Imports a fixed-width price file in which the first character gives the record type, and
    ''' only type 2 records are articles. A fixed-width discount file supplies percentages keyed by
    ''' a six-character code that is matched against characters 51 to 56 of each article record.
    ''' </summary>
    Public Sub syncHandlerDahl()

        '*** Define variables
        Dim discounts As New Dictionary(Of String, String)
        Dim unitcash As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile As String = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Dahl"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim priceFilerows As List(Of String) = GetFilePriceLines(priceFile)
        Dim discountFilerows As List(Of String) = GetFileDiscountLines(discountFile)

        Dim totalRows As Integer = priceFilerows.Count
        Dim rowCount As Integer = 0

        ' The discounts are loaded before the loop. Each non-blank line is keyed by characters 1
        ' to 6, and a later line with the same key overwrites an earlier one.
        For Each discountstr As String In discountFilerows
            If Trim(discountstr) <> "" Then
                Try
                    Dim reskod As String = Mid(discountstr, 1, 6)
                    Dim rabatt As Double
                    ' Characters 40 to 43 hold the percentage, and the point becomes a comma, so
                    ' "12.5" is read as 12.5 in a comma-decimal culture. Values that do not parse
                    ' are left out of the dictionary.
                    If Double.TryParse(Replace(Mid(discountstr, 40, 4), ".", ","), rabatt) Then
                        discounts(reskod) = CStr(rabatt)
                    End If

                Catch ex As Exception
                    Log.Error(ex, ex.Message)

                End Try
            End If
        Next

        '*** Loop through the updated or inserted articles
        For Each row As String In priceFilerows
            UpdateSyncStatistics(totalRows, rowCount, __global__externalSyncConfig.Id)

            ' The record type is the first character. Only rows of type 2 are imported, and all
            ' rows still count toward progress.
            Dim linefrom As Double = CDbl(Mid(row, 1, 1))
            If linefrom = 2 Then

                '*** Check field values
                Dim artnr As String = Trim(Mid(row, 2, 15))
                Dim benamning As String = Trim(Mid(row, 17, 30))
                Dim reskod As String = Trim(Mid(row, 47, 4))
                Dim ean As String = Trim(Mid(row, 51, 6))
                Dim fraktklass As String = Trim(Mid(row, 57, 1))
                Dim valuta As String = Trim(Mid(row, 58, 1))
                Dim utpris As Double = CDbl(Replace(Trim(Mid(row, 59, 10)), ".", ","))
                Dim varugrupp As String = Trim(Mid(row, 69, 9))
                Dim returbar1 As String = Trim(Mid(row, 78, 1))
                Dim returbar2 As String = Trim(Mid(row, 79, 1))
                Dim forpadning As String = Trim(Mid(row, 80, 13))
                ' The buy price starts equal to the sales price and keeps that value when no
                ' discount applies.
                Dim inpris As Double = CDbl(Replace(Trim(Mid(row, 59, 10)), ".", ","))
                ' Both conditions are evaluated. A sales price of 250 with a discount of 10 under
                ' the key in ean gives a buy price of 225.
                If Not utpris.Equals(0) And discounts.ContainsKey(ean) Then
                    inpris = Math.Round(utpris * (1 - (discounts(ean) / 100)), 2)
                End If

                '*** Continue with known supplier
                If artnr <> "" Then

                    ' The unit cache and the unit slot use reskod, which holds characters 47 to
                    ' 50.
                    If Not unitcash.ContainsKey(reskod) Then
                        AddUnitToCash(unitcash, reskod, articleUnitPropperty)
                    End If

                    Dim articleId As Integer
                    Dim articleExists As Boolean
                    articleId = GetArticleId(artnr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)
                    If articleExists Then
                        UpdateArticle(utpris, unitcash, reskod, articleId, benamning, inpris, forpadning, articleSupplierValue, artnr)
                    Else
                        AddArticle(utpris, artnr, unitcash, reskod, articleNumberPrefix, articleSupplierValue, benamning, inpris, forpadning, articleCategory)

                    End If

                    conn.Close()
                End If

            End If

            rowCount += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)

        Next

    End Sub
    ''' <summary>
    ''' Imports an Excel workbook through OfficeOpenXml. Data is read from every worksheet, with
    ''' columns located by header name in row 1, and the rows are collected into dictionaries before
    ''' any database write. The discount file path is read but never opened.
    ''' </summary>
    Public Sub syncHandlerBeijer()

        '*** Define variables
        Dim discounts As New Dictionary(Of String, String)
        Dim unitcash As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Beijer"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        ' Header names are matched case-insensitively against row 1 of each sheet.
        Dim requiredFileColumns As New List(Of String)
        requiredFileColumns.Add("Benämning")
        requiredFileColumns.Add("Artikelnummer")
        requiredFileColumns.Add("Enhet")
        requiredFileColumns.Add("Beijerpris")
        requiredFileColumns.Add("Avtalspris")

        Dim articleList As New List(Of Dictionary(Of String, String))
        Using package As New Sheet.ExcelPackage(New FileInfo(priceFile))
            ' Rows from all worksheets are appended to one list and imported together.
            For Each workSheet As Sheet.ExcelWorksheet In package.Workbook.Worksheets
                ' Get column header indexes
                Dim columnIndexes = New Dictionary(Of String, Integer?)
                For Each tempRequiredColumn In requiredFileColumns
                    ' Scans row 1 up to the sheet's last used column and takes the first cell
                    ' whose text equals the required name.
                    Dim columnHeader As Sheet.ExcelRangeBase = workSheet.Cells(1, 1, 1, workSheet.Dimension.End.Column).FirstOrDefault(Function(x) tempRequiredColumn.Equals(x.Value?.ToString(), StringComparison.OrdinalIgnoreCase))
                    If columnHeader IsNot Nothing Then
                        ' When a header is not found, the Else branch's Continue For moves on to
                        ' the next required column, leaving this one out of columnIndexes.
                        columnIndexes.Add(tempRequiredColumn, columnHeader.Start.Column)
                    Else
                        ' Column header does not exist
                        Continue For
                    End If
                Next

                ' Data starts at row 2 and runs to the last used row.
                For i = 2 To workSheet.Dimension.End.Row

                    Dim articleData = New Dictionary(Of String, String)()
                    For Each tempRequiredColumn In requiredFileColumns
                        ' Missing column gets an empty value
                        If Not columnIndexes.Keys.Any(Function(x) x = tempRequiredColumn) Then
                            ' A column missing from this sheet gets an empty value for every row.
                            articleData.Add(tempRequiredColumn, String.Empty)
                            Continue For
                        End If

                        Dim columnIndex As Integer = columnIndexes(tempRequiredColumn)
                        articleData.Add(tempRequiredColumn, workSheet.Cells(i, columnIndex, i, columnIndex).Value.ToString())
                    Next

                    articleList.Add(articleData)

                Next
            Next
        End Using
        Dim totalRows As Integer = articleList.Count
        Dim currentItem As Integer = 0

        For Each articleData In articleList

            UpdateSyncStatistics(totalRows, currentItem, __global__externalSyncConfig.Id)
            Dim artnr As String = articleData("Artikelnummer")
            Dim benamning As String = articleData("Benämning")
            Dim forpadning As String = articleData("Enhet")
            Dim ean As String = String.Empty
            ' Double.Parse follows the current culture. Because of the argument order below, the
            ' Beijerpris column becomes dec_price and the Avtalspris column becomes dec_pricebuy.
            Dim utpris As Double = Double.Parse(articleData("Avtalspris"))
            Dim inpris As Double = Double.Parse(articleData("Beijerpris"))
            Dim articleExists As Boolean

            '*** Continue with known supplier
            If artnr <> "" Then

                If Not unitcash.ContainsKey(forpadning) Then
                    AddUnitToCash(unitcash, forpadning, articleUnitPropperty)
                End If

                Dim articleId As Integer
                articleId = GetArticleId(artnr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)
                If (articleExists) Then
                    UpdateArticle(inpris, unitcash, forpadning, articleId, benamning, utpris, ean, articleSupplierValue, artnr)
                Else
                    AddArticle(inpris, artnr, unitcash, forpadning, articleNumberPrefix, articleSupplierValue, benamning, utpris, ean, articleCategory)
                End If

                conn.Close()

            End If

            currentItem += 1
            UpdateSyncTime(__global__externalSyncConfig.Id)

        Next

    End Sub
    ''' <summary>
    ''' Imports a semicolon price file whose first line is a header. Fields are taken by fixed index
    ''' and mapped to names, and a closing EOF row is skipped. The gross price becomes the sales
    ''' price and the net price the buy price.
    ''' </summary>
    Public Sub syncHandlerBevego()

        '*** Define variables
        Dim discounts As New Dictionary(Of String, String)
        Dim unitcash As New Dictionary(Of String, String)
        Dim priceFile As String = __global__externalSyncConfig.Parameter1
        Dim discountFile = __global__externalSyncConfig.Parameter2
        Dim articleNumberPrefix As String = Trim(__global__externalSyncConfig.Parameter3)
        Dim articleSupplierName As String = Trim(__global__externalSyncConfig.Parameter4)
        If articleSupplierName = "" Then articleSupplierName = "Bevego"
        Dim articleCategory As Integer
        If Not Integer.TryParse(Trim(__global__externalSyncConfig.Parameter9), articleCategory) Then articleCategory = default_article_category

        conn = New SqlConnection(dsn)
        conn.Open()
        Dim articleUnitPropperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_unit'", conn).ExecuteScalar()
        Dim articleSupplierProperty = New SqlCommand("select top 1 id from object_property where str_name = 'article_supplier'", conn).ExecuteScalar()

        Dim articleSupplierValue As Object = GetArticleSupplierValue(articleSupplierProperty, articleSupplierName)

        If __global__externalSyncConfig.Parameter5 = "1" Then
            insertPricelistIfNotExists(articleSupplierValue)
        End If

        Dim articleList As New List(Of Dictionary(Of String, String))

        Dim priceFile_ As List(Of String) = IO.File.ReadAllLines(priceFile, Encoding.Default).ToList()
        ' The header only has to exist; its column names are never compared, and the fields are
        ' taken by position.
        Dim header As String() = priceFile_.FirstOrDefault()?.Split(";"c)

        If header Is Nothing Then
            Throw New Exception("File does not have a header row")
        End If

        ' Maps a field index to the name used below: 0 article, 1 description, 2 gross price, 4
        ' unit, 6 net price.
        Dim splitColumns As New Dictionary(Of Integer, String) From {
            {0, "ARTIKEL"},
            {1, "BESKRIVNING"},
            {4, "ENHET"},
            {2, "BRUTTOPRIS"},
            {6, "NETTOPRIS"}
        }

        Try
            For i = 1 To priceFile_.Count - 1

                Dim articleData = New Dictionary(Of String, String)

                Dim row = priceFile_(i).Split(";"c)
                For Each col In splitColumns.Keys
                    ' Short rows get an empty value for each missing field instead of failing.
                    If col < row.Length Then
                        articleData.Add(splitColumns(col), row(col))
                    Else
                        articleData.Add(splitColumns(col), String.Empty)
                    End If

                Next

                articleList.Add(articleData)

            Next
        Catch ex As Exception
            ' Any error while splitting ends the handler without logging, before any article is
            ' written.
            Exit Sub
        End Try

        Dim totalRows As Integer = articleList.Count
        Dim currentItem As Integer = 0
        Try
            For Each articleData In articleList

                UpdateSyncStatistics(totalRows, currentItem, __global__externalSyncConfig.Id)

                Dim artnr As String = articleData("ARTIKEL")
                Dim benamning As String = articleData("BESKRIVNING")
                Dim forpadning As String = articleData("ENHET")
                Dim ean As String = String.Empty
                ' Points become commas before Double.Parse, so "12.50" is read as 12.5 only under
                ' a comma-decimal culture.
                Dim nettopris As Double = Double.Parse(articleData("NETTOPRIS").Replace(".", ","))
                Dim utpris As Double = Double.Parse(articleData("BRUTTOPRIS").Replace(".", ","))
                Dim articleExists As Boolean

                ' Skips the EOF trailer row, which has an empty unit and name and zero prices. All
                ' the conditions are evaluated.
                If (artnr = "EOF" And String.IsNullOrEmpty(forpadning) And String.IsNullOrEmpty(benamning) And nettopris = 0 And utpris = 0) Then
                    Continue For
                End If

                '*** Continue with known supplier
                If artnr <> "" Then

                    If Not unitcash.ContainsKey(forpadning) Then
                        AddUnitToCash(unitcash, forpadning, articleUnitPropperty)
                    End If

                    Dim articleId As Integer
                    articleId = GetArticleId(artnr, articleNumberPrefix, articleSupplierValue, articleId, articleExists)
                    If (articleExists) Then
                        UpdateArticle(utpris, unitcash, forpadning, articleId, benamning, nettopris, ean, articleSupplierValue, artnr)
                    Else
                        AddArticle(utpris, artnr, unitcash, forpadning, articleNumberPrefix, articleSupplierValue, benamning, nettopris, ean, articleCategory)
                    End If

                    conn.Close()

                End If

                currentItem += 1
                UpdateSyncTime(__global__externalSyncConfig.Id)

            Next
        Catch ex As Exception
            ' Errors during the write loop are rethrown to the caller after any rows already
            ' written.
            Throw ex
        End Try

    End Sub

    '*** Helper functions
    Private Function GetFileDiscountLines(discountFile As Object, Optional fileEncoding As Encoding = Nothing) As List(Of String)
        ' The blank check reads Parameter2 from the configuration, not the discountFile argument,
        ' and returns an empty list when it is blank. The default encoding is used when none is
        ' given.
        If fileEncoding Is Nothing Then fileEncoding = Encoding.Default
        Dim discountFilerows As New List(Of String)
        If __global__externalSyncConfig.Parameter2 <> "" Then
            discountFilerows = IO.File.ReadAllLines(discountFile, fileEncoding).ToList()
        End If

        Return discountFilerows
    End Function

    ''' <summary>
    ''' Returns the price file lines, or an empty list when Parameter1 is blank; that check reads
    ''' the configuration, not the priceFile argument. The default encoding is used unless another
    ''' is passed.
    ''' </summary>
    Private Function GetFilePriceLines(priceFile As Object, Optional fileEncoding As Encoding = Nothing) As List(Of String)
        If fileEncoding Is Nothing Then fileEncoding = Encoding.Default
        Dim priceFilerows As New List(Of String)
        If __global__externalSyncConfig.Parameter1 <> "" Then
            priceFilerows = IO.File.ReadAllLines(priceFile, fileEncoding).ToList
        End If

        Return priceFilerows
    End Function

    ''' <summary>
    ''' Looks up the article by prefix plus number and supplier, and reports through articleExists
    ''' whether it was found. The articleId argument is only a fallback for the return value.
    ''' </summary>
    Private Function GetArticleId(artnr As String, articleNumberPrefix As String, articleSupplierValue As Object, articleId As Integer, ByRef articleExists As Boolean) As Integer
        articleExists = False
        Try
            Dim searchFromArticle As String = "select id from article where str_no = @str_no and int_supplier = @int_supplier"
            ' Opens the shared connection and leaves it open. The caller's UpdateArticle or
            ' AddArticle run on it, and the caller closes it, so conn has to be closed on entry.
            conn.Open()
            Dim searchCommand As New SqlCommand(searchFromArticle, conn)
            searchCommand.Parameters.AddWithValue("@str_no", articleNumberPrefix & artnr)
            searchCommand.Parameters.AddWithValue("@int_supplier", articleSupplierValue)
            ' When no row matches, ExecuteScalar returns Nothing, which converts to 0, and that
            ' makes articleExists False.
            articleId = searchCommand.ExecuteScalar()

            articleExists = (articleId <> 0)

        Catch ex As Exception
            ' On failure the error is logged, articleExists stays False, and the articleId
            ' argument is returned unchanged.
            Log.Error(ex, "search article")

        End Try

        Return articleId

    End Function
    ''' <summary>
    ''' Writes the sales price into imported_price for price list 1000 + supplier value and the
    ''' company, updating the existing row or inserting one.
    ''' </summary>
    Private Sub updatePricelistPrice(utpris As Double, artnr As String, articleSupplierValue As Object)
        ' For a supplier value of 7 the price list number is 1007, stored as the string "1007".
        Dim idPricelist = 1000 + articleSupplierValue

        ' Uses its own connection, so the shared conn, which is open during AddArticle and
        ' UpdateArticle, is left alone.
        Using conn = New SqlConnection(dsn)
            conn.Open()
            Dim searchCommand As New SqlCommand("select top 1 id from imported_price where str_no = @str_no and str_pricelist = @str_pricelist and int_company = @int_company", conn)
            ' The article number is stored without the prefix that the article table uses.
            searchCommand.Parameters.AddWithValue("@str_no", artnr)
            searchCommand.Parameters.AddWithValue("@str_pricelist", CStr(idPricelist))
            searchCommand.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
            id = searchCommand.ExecuteScalar()
            If id Is Nothing Then
                Dim insertCommand As New SqlCommand("insert into imported_price (str_pricelist, str_no, dec_price, int_company, int_nodelete) values (@str_pricelist, @str_no, @dec_price, @int_company, 1)", conn)
                insertCommand.Parameters.AddWithValue("@str_pricelist", CStr(idPricelist))
                insertCommand.Parameters.AddWithValue("@str_no", artnr)
                insertCommand.Parameters.AddWithValue("@dec_price", toSQLdec(utpris))
                insertCommand.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                insertCommand.ExecuteNonQuery()
            Else
                Dim updateCommand As New SqlCommand("update imported_price set dec_price = @dec_price where id = @id", conn)
                updateCommand.Parameters.AddWithValue("@dec_price", toSQLdec(utpris))
                updateCommand.Parameters.AddWithValue("@id", toSQLint(id))
                updateCommand.ExecuteNonQuery()
            End If

            conn.Close()
        End Using

    End Sub
    ''' <summary>
    ''' Creates the imported_pricelist row for this supplier and company when it does not exist,
    ''' named after the supplier value. An existing row is left unchanged.
    ''' </summary>
    Private Sub insertPricelistIfNotExists(articleSupplierValue As Object)
        ' For a supplier value of 7 this gives the string "1007", the same number
        ' updatePricelistPrice uses.
        Dim idPricelist As String = 1000 + articleSupplierValue

        Using conn = New SqlConnection(dsn)
            conn.Open()
            Dim searchCommand As New SqlCommand("select top 1 id from imported_pricelist where str_no = @str_no and int_company = @int_company", conn)
            searchCommand.Parameters.AddWithValue("@str_no", idPricelist)
            searchCommand.Parameters.AddWithValue("@int_company", __global__externalSyncConfig.Company)
            id = searchCommand.ExecuteScalar()
            If id Is Nothing Then
                ' Fetches the supplier's display name from object_value. If none is found, the
                ' list is created with an empty name.
                Dim nameCommand As New SqlCommand("select top 1 object_value.str_name from object_value, object_property where int_no = @int_no and int_property = object_property.id and object_property.str_name = 'article_supplier'", conn)
                nameCommand.Parameters.AddWithValue("@int_no", toSQLint(articleSupplierValue))
                Dim name = nameCommand.ExecuteScalar()

                Dim insertCommand As New SqlCommand("insert into imported_pricelist (int_company, str_no, str_name, int_nodelete) values (@int_company, @str_no, @str_name, 1)", conn)
                insertCommand.Parameters.AddWithValue("@int_company", toSQLint(__global__externalSyncConfig.Company))
                insertCommand.Parameters.AddWithValue("@str_no", idPricelist)
                insertCommand.Parameters.AddWithValue("@str_name", If(name, ""))
                insertCommand.ExecuteNonQuery()
            End If

            conn.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Inserts a new article on the shared connection that GetArticleId left open, then mirrors the
    ''' sales price into the price list when Parameter5 is "1". Any failure is logged and the row is
    ''' skipped.
    ''' </summary>
    Private Sub AddArticle(utpris As Double, artnr As String, unitcash As Dictionary(Of String, String), enhet As String, articleNumberPrefix As String, articleSupplierValue As Object, benamning As String, inpris As Double, ean As String, articleCategory As Integer)
        Try
            Dim insertIntoArticle As String = "insert into article (str_no, str_name, int_unit, dec_pricebuy, dec_price, str_badge, int_producttype, time_created, int_deleted, int_type, int_category, int_flags, int_supplier) values (@str_no, @str_name, @int_unit, @dec_pricebuy, @dec_price, @str_badge, @int_producttype, @time_created, @int_deleted, @int_type, @int_category, @int_flags, @int_supplier)"
            Dim commandInsertIntoArticle = New SqlCommand(insertIntoArticle, conn)
            commandInsertIntoArticle.Parameters.AddWithValue("@str_no", articleNumberPrefix & artnr)
            commandInsertIntoArticle.Parameters.AddWithValue("@str_name", benamning)
            ' If AddUnitToCash failed for this unit, the name is not in the cache, so this lookup
            ' throws and the insert is logged and skipped.
            commandInsertIntoArticle.Parameters.AddWithValue("@int_unit", toSQLint(unitcash(enhet)))
            commandInsertIntoArticle.Parameters.AddWithValue("@dec_pricebuy", toSQLdec(inpris))
            commandInsertIntoArticle.Parameters.AddWithValue("@dec_price", toSQLdec(utpris))
            commandInsertIntoArticle.Parameters.AddWithValue("@str_badge", ean)
            ' The product type, deleted flag and flags are fixed values, and the type comes from
            ' default_article_type.
            commandInsertIntoArticle.Parameters.AddWithValue("@int_producttype", 2)
            commandInsertIntoArticle.Parameters.AddWithValue("@time_created", Now())
            commandInsertIntoArticle.Parameters.AddWithValue("@int_deleted", 0)
            commandInsertIntoArticle.Parameters.AddWithValue("@int_type", default_article_type)
            commandInsertIntoArticle.Parameters.AddWithValue("@int_category", articleCategory)
            commandInsertIntoArticle.Parameters.AddWithValue("@int_flags", 0)
            commandInsertIntoArticle.Parameters.AddWithValue("@int_supplier", articleSupplierValue)
            commandInsertIntoArticle.ExecuteNonQuery()

            If (__global__externalSyncConfig.Parameter5 = "1") Then
                updatePricelistPrice(utpris, artnr, articleSupplierValue)
            End If


        Catch ex As Exception
            Log.Error(ex, "insert article")

        End Try

    End Sub

    ''' <summary>
    ''' Overwrites name, unit, both prices, badge and modified time. Article number, category, type
    ''' and supplier are left as they are.
    ''' </summary>
    Private Sub UpdateArticle(utpris As Double, unitcash As Dictionary(Of String, String), enhet As String, articleId As Integer, benamning As String, inpris As Double, ean As String, articleSupplierValue As Object, artnr As String)
        Try
            Dim updateArticleSql As String = "update article set str_name = @str_name, " _
                                & " int_unit = @int_unit, " _
                                & " dec_pricebuy = @dec_pricebuy, " _
                                & " dec_price = @dec_price, " _
                                & " str_badge = @str_badge, " _
                                & "time_modified = @time_modified " _
                                & "where id = @id"
            Dim commandUpdateArticle = New SqlCommand(updateArticleSql, conn)
            commandUpdateArticle.Parameters.AddWithValue("@str_name", benamning)
            commandUpdateArticle.Parameters.AddWithValue("@int_unit", toSQLint(unitcash(enhet)))
            commandUpdateArticle.Parameters.AddWithValue("@dec_pricebuy", toSQLdec(inpris))
            commandUpdateArticle.Parameters.AddWithValue("@dec_price", toSQLdec(utpris))
            commandUpdateArticle.Parameters.AddWithValue("@str_badge", ean)
            commandUpdateArticle.Parameters.AddWithValue("@time_modified", Now())
            commandUpdateArticle.Parameters.AddWithValue("@id", articleId)
            commandUpdateArticle.ExecuteNonQuery()

            ' The price list gets the sales price keyed by the unprefixed article number.
            If (__global__externalSyncConfig.Parameter5 = "1") Then
                updatePricelistPrice(utpris, artnr, articleSupplierValue)
            End If

        Catch ex As Exception
            Log.Error(ex, "update article")

        End Try

    End Sub
    ''' <summary>
    ''' Finds the unit value by name, or creates one, and stores its int_no in the cache. Any
    ''' failure is logged and leaves the name out of the cache.
    ''' </summary>
    Private Sub AddUnitToCash(unitcash As Dictionary(Of String, String), enhet As String, articleUnitPropperty As Object)
        Try
            ' The name is matched with LIKE, so % or _ in a unit name act as wildcards, and the
            ' first hit is taken.
            Dim searchFromUnit As String = "select top 1 int_no from object_value where int_property = @int_property and str_name like @str_name"
            ' Opens the shared connection itself, so it has to be called while conn is closed,
            ' which is before GetArticleId in each row.
            conn.Open()
            Dim searchCommand As New SqlCommand(searchFromUnit, conn)
            searchCommand.Parameters.AddWithValue("@int_property", toSQLint(articleUnitPropperty))
            searchCommand.Parameters.AddWithValue("@str_name", enhet)
            Dim getUnitValue As Object = searchCommand.ExecuteScalar()
            conn.Close()

            If getUnitValue Is Nothing Then
                conn.Open()
                ' The new value gets the next int_no for this property: with existing numbers 1 to
                ' 4, it gets 5. SELECT @@IDENTITY returns the new row's id.
                Dim insertIntoValue As String = "insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon, str_xmldata) values " _
               & "(@int_property, " _
               & "(select isnull(max(int_no), 0) + 1 as int_no from object_value where int_property = @int_property), @str_name, @str_cssclass, @int_sort, @str_parameter, @str_access, @time_created, @str_icon, @str_xmldata); " _
                & "SELECT @@IDENTITY FROM object_value"

                Dim commandInsertIntoValue = New SqlCommand(insertIntoValue, conn)
                commandInsertIntoValue.Parameters.AddWithValue("@int_property", toSQLint(articleUnitPropperty))
                commandInsertIntoValue.Parameters.AddWithValue("@str_name", enhet)
                commandInsertIntoValue.Parameters.AddWithValue("@str_cssclass", "")
                commandInsertIntoValue.Parameters.AddWithValue("@int_sort", 0)
                commandInsertIntoValue.Parameters.AddWithValue("@str_parameter", "")
                commandInsertIntoValue.Parameters.AddWithValue("@str_access", "")
                commandInsertIntoValue.Parameters.AddWithValue("@time_created", Now())
                commandInsertIntoValue.Parameters.AddWithValue("@str_icon", "")
                commandInsertIntoValue.Parameters.AddWithValue("@str_xmldata", "")

                Dim insertedValueId As Integer = commandInsertIntoValue.ExecuteScalar()

                ' Reads back the int_no of the inserted row by its identity id, because the cache
                ' stores int_no, not id.
                unitcash(enhet) = New SqlCommand("select int_no from object_value where id = " & insertedValueId, conn).ExecuteScalar()

                conn.Close()
            Else
                unitcash(enhet) = getUnitValue
            End If

        Catch ex As Exception
            Log.Error(ex, "unit")

        End Try

    End Sub

    ''' <summary>
    ''' Finds the supplier value by name on the already open shared connection, or creates it with
    ''' the next int_no. It then closes that connection and returns the number as an Integer.
    ''' </summary>
    Private Function GetArticleSupplierValue(articleSupplierProperty As Object, articleSupplierName As String) As Object
        Dim searchFromSupplier As String = "select int_no from object_value where str_name like @str_name and int_property = @int_property"
        ' Runs on the connection the handler opened just before, which is still open for this
        ' query.
        Dim command As New SqlCommand(searchFromSupplier, conn)
        command.Parameters.AddWithValue("@str_name", articleSupplierName)
        command.Parameters.AddWithValue("@int_property", articleSupplierProperty)

        Dim articleSupplierValue As Object = command.ExecuteScalar()

        If articleSupplierValue Is Nothing Then
            Dim insertIntoValue As String = "insert into object_value (int_property, int_no, str_name, str_cssclass, int_sort, str_parameter, str_access, time_created, str_icon, str_xmldata) values " _
            & "(@int_property, " _
            & "(select isnull(max(int_no), 0) + 1 as int_no from object_value where int_property = @int_property), @str_name, @str_cssclass, @int_sort, @str_parameter, @str_access, @time_created, @str_icon, @str_xmldata); " _
                & "SELECT @@IDENTITY FROM object_value"
            Dim commandInsertIntoValue = New SqlCommand(insertIntoValue, conn)
            commandInsertIntoValue.Parameters.AddWithValue("@int_property", toSQLint(articleSupplierProperty))
            commandInsertIntoValue.Parameters.AddWithValue("@str_name", articleSupplierName)
            commandInsertIntoValue.Parameters.AddWithValue("@str_cssclass", "")
            commandInsertIntoValue.Parameters.AddWithValue("@int_sort", 0)
            commandInsertIntoValue.Parameters.AddWithValue("@str_parameter", "")
            commandInsertIntoValue.Parameters.AddWithValue("@str_access", "")
            commandInsertIntoValue.Parameters.AddWithValue("@time_created", Now())
            commandInsertIntoValue.Parameters.AddWithValue("@str_icon", "")
            commandInsertIntoValue.Parameters.AddWithValue("@str_xmldata", "")
            Dim commandtext As String = commandInsertIntoValue.CommandText

            Dim insertedValueId As Integer = commandInsertIntoValue.ExecuteScalar()
            ' Reads back the int_no of the new row by its identity id. With existing numbers 1 to
            ' 4, the new supplier gets 5.
            articleSupplierValue = New SqlCommand("select int_no from object_value where id = " & insertedValueId, conn).ExecuteScalar()
        End If

        ' Closes the shared connection. insertPricelistIfNotExists uses its own connection, and
        ' each row reopens conn.
        conn.Close()
        ' Converts to Integer so that 1000 + value gives the price list number.
        articleSupplierValue = CInt(articleSupplierValue)

        Return articleSupplierValue

    End Function

End Module
