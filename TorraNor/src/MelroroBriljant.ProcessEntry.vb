' Exports one queued sync record, read through rs2 and its str_data XML fragment, as a
' semicolon-separated text file in the export folder, with a layout chosen by int_objecttype: a
' project in one of two layouts, a customer invoice with item rows and optional attachment lines,
' a supplier invoice with accounting and payment lines, or a supplier. Every branch first appends
' its lines to a uniquely named .temp file and then renames it to .txt. On success the
' external_sync row is marked completed, with the file text as debug data and a readback flag. On
' failure the error is stored there instead, and for invoice and supplier invoice records the
' source row in preinvoice or supplierinvoice also gets the error text. Settings come from
' __global__externalSyncConfig Parameter5 to Parameter17. The code also relies on rs2 being
' positioned on the record and on conn3 and conn4 being open before the call.
Imports System.Data.SqlClient
Imports System.Globalization
Imports Serilog

Partial Module MelroroBriljant

  Sub ProcessEntryBriljant()
    ' Parameter5 is the folder every file and attachment is written to. It is created when
    ' missing. This runs before the Try, so a failure here reaches the caller without the
    ' external_sync row being updated.
    Dim exportFolder As String = __global__externalSyncConfig.Parameter5
    If Not System.IO.Directory.Exists(exportFolder) Then
      System.IO.Directory.CreateDirectory(exportFolder)
    End If

    ' Number of leading digits after which a comma is put into project numbers longer than four
    ' characters. An empty Parameter9 gives 0, which turns the comma off. Integer.Parse runs
    ' outside the Try, so a non-numeric value throws to the caller.
    Dim intProjectnumberdigits As Integer
    If __global__externalSyncConfig.Parameter9 = "" Then
      intProjectnumberdigits = 0
    Else
      intProjectnumberdigits = Integer.Parse(__global__externalSyncConfig.Parameter9)
    End If

    Log.Information("Enter processEntryBriljant")

    ' Collects the exact text of the file that was written. It is stored in str_debugdata on
    ' success and on failure alike. Each branch appends to it only after its file is renamed, so
    ' after an error it is usually still empty.
    Dim logmsg As String = ""
    Try

      'create fileObject
      Dim intreadback As Integer = 0

      ' Type 0 returns at once, so neither the completion update nor the syncStatus assignment at
      ' the end runs for it. A type with no Case here writes no file, but the row is still
      ' completed with an empty logmsg and readback 0.
      Select Case rs2("int_objecttype")
        Case 0 ' maximment
          Exit Sub
        Case 1 ' ett projekt
          Try
            Dim tmpxcm As Object = rs2("str_data")
            Dim xcm As XDocument = XDocument.Parse($"<syncdata>{tmpxcm}</syncdata>")
          Catch ex As Exception
            'ignore
          End Try

          ' Parameter10 = "1" selects the DfTableFog layout (an order line of file type 5);
          ' anything else keeps DtTableTpr (a project line of file type 9).
          Dim storageOption As ProjectStorageOption = ProjectStorageOption.DtTableTpr

          If __global__externalSyncConfig.Parameter10 = "1" Then
            storageOption = ProjectStorageOption.DfTableFog
          End If


          Log.Information("externalSyncObjecttypeProject")

          ' A project record is exported only when its data carries a non-empty int_company.
          ' Without it the row is completed with just the "Ignorerar statusupdatering" note in
          ' logmsg and readback 0.
          If Not nodeContent(rs2("str_data"), "int_company", "") = "" Then
            'Regel 1
            '1	"First"	8	FortsättningPåIntern!$A11	
            If storageOption = ProjectStorageOption.DfTableFog Then


              'Regel 2
              Dim sPath As String = String.Format("project-{0}-{1}.temp", nodeContent(rs2("str_data"), "id", "xxx"), System.Guid.NewGuid().ToString())
              ' The GUID makes each name unique. The writer below opens in append mode, so a
              ' second export of the same project id can never add to an earlier file. When the
              ' data has no id node, the name uses "xxx" in its place.
              Dim fullPath As String = exportFolder & "\" & sPath

              'we create the files in order.
              'tested import with the following format but only got partial import (they only read 2000 first rows)
              'filetyp;4
              'fieldseparator;;
              'decseparator;.
              'os;W
              'Regel 3
              'First(8)
              '3	"Projektnr"	(100)
              'Benämning(100)
              'Beskrivning(100)
              'GruppAvd(100)
              '19"Kund"(100)
              '18"Projekttyp"(100)
              'Kategori(100)
              '15"Priskod"(100)
              'Momskod(100)
              'Påläggsmall(100)
              'Fakturamall(100)
              '17"Avslutat"(100)
              'Notering(100)
              'Statistik1(100)
              'Statistik2(100)
              'Statistik3(100)
              'Statistik4(100)
              'Statistik5(100)
              'Statistik6(100)
              'Notering2(100)
              'FrittAlfa1(100)
              '
              'FrittAlfa10()
              'Erreferens()
              'Vårreferens()
              'Övertidsmall()
              'Frittbelopp1()
              'Frittbelopp2()
              'Frittbelopp3()
              'Avtal()
              Dim projectFieldNames() As String = Split("First;Projektnr;Benämning;Beskrivning;GruppAvd;Kund;Projekttyp;Kategori;Priskod;Momskod;Påläggsmall;Fakturamall;Avslutat;Notering;Statistik1;Statistik2;Statistik3;Statistik4;Statistik5;Statistik6;Notering2;Frittalfa1;Frittalfa2;Frittalfa3;Frittalfa4;Frittalfa5;Frittalfa6;Frittalfa7;Frittalfa8;Frittalfa9;Frittalfa10;Erreferens;Vårreferens;Övertidsmall;Frittbelopp1;Frittbelopp2;Frittbelopp3;Avtal", ";")


              Dim projectcustomernumber() As String = Split("Ordernummer:Projektnr;Kundnummer:Kundnr;", ";")

              'Regel 4
              'First;
              'Posttyp;
              'Ordernummer;
              '(blank:"Fakturanummer");
              '(automatiskt:"OrderFakturadatum");
              'Kundnummer;
              'Kundnamn;
              'Kundadress1;
              'Kundadress2;
              'Kundadress3;
              '(blank:"Kundreferens");
              'Betalningsvillkorkod(60);
              'Betalningsvillkortext();
              'Förfallodatum();
              'Egenreferens;
              'Frittfält(ord_markning);
              'Leveransadress1;
              'Leveransadress2;
              'Leveransadress3;
              'Referens3;
              'Referens4;
              'Telefonnr;
              '(blank:"Rabattbrev");
              'Limit;
              'Land;
              'Filial;
              'Distrikt;
              'Representant;
              'Leveransdatum;
              '(blank:"Startmånad");
              '(blank:"Periodlängd");
              'Orderkategori;
              'VAT-nr;
              'Valutakod(1);
              'Valutafaktor(1);
              'Köpkurs(1);
              'Språkkod(av kund);
              'Kundadress4;
              'Leveransadress4;
              'Prislista;
              'Rabatt1;
              'Rabatt2;
              'Momskod;
              '(Om 10% moms dvs per 2022-01-01: "Konto 2":"3533")
              '(konton måste finnas i förhand hänger ihop med momskonto. kan hittas i menyn eNostalgi, felmedelande, fel i pk kod. adm/kontoplan: 3534, 3533, 3532)
              'Konto1(3001);
              'Konto2(3532);
              'Underkonto;
              'Avdelningsnr;
              'Produktnr;
              'Projektnr(prefix "P"+8 siffror);
              'Period;
              'Frittfält2;
              'Frittfält3;
              'Frittfält4;
              'Frittfält5;
              'Frittfält6;
              'Avslutsdatum;
              'Påläggsmall;
              'Övertidsmall;
              'e-mailadress;
              'Frittbelopp1;
              'Frittbelopp2;
              'Frittbelopp3;
              'Lagerplats
              Dim customerFieldNames() As String = Split("First;Posttyp;Ordernummer;Fakturanummer;OrderFakturadatum;Kundnummer;Kundnamn;Kundadress1;Kundadress2;Kundadress3;Kundreferens;BetalningsvillkorKod;BetalningsvillkorText;Förfallodatum;EgenReferens;FrittFält;Leveransadress1;Leveransadress2;Leveransadress3;Referens3;Referens4;Telefonnr;Rabattbrev;Limit;Land;Filial;Distrikt;Representant;LeveransDatum;Startmånad;Periodlängd;Orderkategori;VAT-nr;Valutakod;Valutafaktor;Köpkurs;Språkkod;Kundadress4;Leveransadress4;Prislista;Rabatt1;Rabatt2;Momskod;Konto1;Konto2;Underkonto;Avdelningsnr;Produktnr;Projektnr;Period;Frittfält2;Frittfält3;Frittfält4;Frittfält5;Frittfält6;Avslutsdatum;Påläggsmall;Övertidsmall;e-mailadress;Frittbelopp1;Frittbelopp2;Frittbelopp3;Lagerplats", ";")

              Dim ordermarking() As String = Split("First;Text", ";")


              'Payload med radstruktur:
              '70	"First"	8	FortsättningPåIntern!$A59	
              '60	"Posttyp"	"Artikelnummer"	"ArtikelbenämningFriText"	"Kvantitet"	"A-pris"	"Rabatt i Procent"	"Inköpspris"	"FrittFält"	
              '"BeställtAntal"	"Enhet"	"Prislista"	"Bruttobelopp"	"Varugrupp"	"Rabatt2"	"Nettopris"	"BeloppRad"	"Momskod"	"MomsbeloppRad"	"NettobeloppRad"	"VarukostnadRad"	"Konto1"	"Konto2"	"Underkonto"	"Avdelningsnr"	"Produktnr"	"Projektnr"		"Period"	"FrittBelopp1"	"FrittBelopp2"	"FrittBelopp3"	"FrittFält2"	"FrittFält3"	"FrittFält4"	"FrittFält5"	"FrittFält6"	
              Dim orderrowsthatgoesvatform_withincludedtext() As String = Split("First;Posttyp;Artikelnummer;ArtikelbenämningFriText;Kvantitet;A-pris;RabattiProcent;Inköpspris;FrittFält;BeställtAntal;Enhet;Prislista;Bruttobelopp;Varugrupp;Rabatt2;Nettopris;BeloppRad;Momskod;MomsbeloppRad;NettobeloppRad;VarukostnadRad;Konto1;Konto2;Underkonto;Avdelningsnr;Produktnr;Projektnr;Period;FrittBelopp1;FrittBelopp2;FrittBelopp3;FrittFält2;FrittFält3;FrittFält4;FrittFält5;FrittFält6", ";")
              Dim orderrowsthatgoesvatform() As String = Split("First;Posttyp;Radalternativ;Artikelnummer;ArtikelbenämningFriText;BeställtAntal;LevereratAntal;Enhet;Prislista;Bruttopris;Bruttobelopp;Varugrupp;Rabatt1;Rabatt2;Nettopris;BeloppRad;Momskod;Momsbelopp;Nettobelopp;Inköpspris;Varukostnad;Konto1;Konto2;UnderkontoInvnr;Avdelningsnummer;Produktnummer;Projektnummer;Period;FrittBelopp1;FrittBelopp2;FrittBelopp3;FrittFält1;FrittFält2;FrittFält3;FrittFält4;FrittFält5;FrittFält6", ";")
              ' Only the length of this list matters in this branch: its 63 names make the loop
              ' below run over keys 1 to 62.
              Dim invoiceFieldNames() As String = Split("First;Posttyp;Ordernummer;Fakturanummer;OrderFakturadatum;Kundnummer;Kundnamn;Kundadress1;Kundadress2;Kundadress3;Kundreferens;Betalningsvillkorkod;Betalningsvillkortext;Förfallodatum;Egenreferens;Frittfält;Leveransadress1;Leveransadress2;Leveransadress3;Referens3;Referens4;Telefonnr.;Rabattbrev;Limit;Land;Filial;Distrikt;Representant;Leveransatum;Startmånad;Periodlängd;Orderkategori;VAT-nr;Valutakod;Valutafaktor;Köpkurs;Språkkod;Kundadress4;Leveransadress4;Prislista;Rabatt1;Rabatt2;Momskod;Konto1;Konto2;Underkonto;Avdelningsnr;Produktnr;Projektnr;Period;Frittfält2;Frittfält3;Frittfält4;Frittfält5;Frittfält6;Avslutsdatum;Påläggsmall;Övertidsmall;e-mailadress;Frittbelopp1;Frittbelopp2;Frittbelopp3;Lagerplats", ";")

              ' Holds the file's lines in order: file head, working site line, description line,
              ' order line. They are joined with vbNewLine, with no line break after the last one.
              Dim valuProjectContent As New List(Of String)

              'setup header data
              'Regel 3.1
              Dim headerData As New Dictionary(Of String, String)
              ' The head values are concatenated with no separator, in the order they are added.
              ' With client number 123 this gives "5;,W" followed by three spaces and "123". The
              ' keys only name the parts and are never written.
              headerData.Add("filetyp", "5")
              headerData.Add("fieldseparator", ";")
              headerData.Add("decseparator", ",")
              headerData.Add("os", "W")
              headerData.Add("empty1", " ")
              headerData.Add("empty2", " ")
              headerData.Add("empty3", " ")
              headerData.Add("clientnumber", __global__externalSyncConfig.Parameter6)

              ' The project number is assembled from the three int_project parts and passed
              ' through toSQLint. A result longer than 8 characters throws, and the outer Catch
              ' stores the message on the external_sync row.
              Dim dPnr As String = toSQLint(getProjectString(nodeContent(rs2("str_data"), "int_project0", ""), nodeContent(rs2("str_data"), "int_project1", ""), nodeContent(rs2("str_data"), "int_project2", "")))
              If dPnr.Length > 8 Then
                Throw New Exception("Too long project number, max number of digits is 8")
              End If
              ' Worked example: "1234567" with Parameter9 = 3 becomes "123,4567". Numbers of four
              ' characters or fewer stay unchanged. A digit count larger than the number's length
              ' makes Substring throw, which ends the export through the outer Catch. And
              ' evaluates both sides, which is harmless here.
              If dPnr.Length > 4 And intProjectnumberdigits <> 0 Then
                dPnr = dPnr.Substring(0, intProjectnumberdigits) & "," & dPnr.Substring(intProjectnumberdigits)
              End If

              ' Working site text is HTML-decoded by fromHTML, then cut to its first 40
              ' characters; shorter text is kept whole.
              Dim workingsite As String = fromHTML(nodeContent(rs2("str_data"), "str_workingsite", ""))
              If Not workingsite Is Nothing AndAlso workingsite.Length > 40 Then
                'workingsite max length = 40
                workingsite = workingsite.Substring(0, 40)
              End If

              ' The description is taken from str_assigner and cut to 255 characters.
              Dim description As String = fromHTML(nodeContent(rs2("str_data"), "str_assigner", ""))
              If Not description Is Nothing AndAlso description.Length > 255 Then
                'notes2 (description) max lenght = 255
                description = description.Substring(0, 255)
              End If

              ' The str_manager text is limited to 30 characters.
              Dim varyingtextfield_notes1 As String = fromHTML(nodeContent(rs2("str_data"), "str_manager", ""))
              If Not varyingtextfield_notes1 Is Nothing AndAlso varyingtextfield_notes1.Length > 30 Then
                varyingtextfield_notes1 = varyingtextfield_notes1.Substring(0, 30)
              End If

              ' Reads the same str_assigner node as the description, but with a 30-character
              ' limit, so long values differ between the two fields.
              Dim ourreference As String = fromHTML(nodeContent(rs2("str_data"), "str_assigner", ""))
              If Not ourreference Is Nothing AndAlso ourreference.Length > 30 Then
                ourreference = ourreference.Substring(0, 30)
              End If

              'pricelist
              Dim pricelist As Object = nodeContent(rs2("str_data"), "int_custom1", "")

              '"GruppAvd"; 	Nyttorespons
              Dim departmentcodeprojectproperty As String = "1"
              ' This dictionary and the next are keyed by String. The integer from IndexOf (8, the
              ' position of "FrittFält") becomes the key "8". Each holds one entry, so joining its
              ' values yields just that text as a whole line.
              Dim valueProjectlayout2 As New Dictionary(Of String, String)
              '4	"Benämning" 	 			"FrittAlfa1"=Kundens arbetsort
              Dim valueProjectlayout3 As New Dictionary(Of String, String)
              'FrittAlfa10=Sälj-id
              'Regel3.3

              valueProjectlayout3.Add(System.Array.IndexOf(orderrowsthatgoesvatform_withincludedtext, "FrittFält"), workingsite)

              valueProjectlayout2.Add(System.Array.IndexOf(orderrowsthatgoesvatform_withincludedtext, "FrittFält"), description)

              valuProjectContent.Add(String.Join("", headerData.Values.ToArray))
              valuProjectContent.Add(String.Join("", valueProjectlayout3.Values.ToArray))
              valuProjectContent.Add(String.Join("", valueProjectlayout2.Values.ToArray))

              'Regel3.4
              Dim valuProjectContent1 As New Dictionary(Of Integer, String)
              ' Keys are 1-based column numbers after the fixed "99;Order" prefix, so key i
              ' becomes field i+2 of the line. Key 3, the project number, gives "99;Order;;;"
              ' followed by the project number.
              valuProjectContent1.Add(3, dPnr)
              valuProjectContent1.Add(4, nodeContent(rs2("str_data"), "str_no", ""))
              valuProjectContent1.Add(28, departmentcodeprojectproperty)
              valuProjectContent1.Add(12, varyingtextfield_notes1)
              valuProjectContent1.Add(61, pricelist)
              valuProjectContent1.Add(13, ourreference)
              valuProjectContent1.Add(45, nodeContent(rs2("str_data"), "int_price", ""))
              valuProjectContent1.Add(95, rs2("id"))
              'Regel3.1
              Dim toExport As List(Of String)
              toExport = {"99", "Order"}.ToList

              ' Only keys 1 to 62 are read, so the line always has 64 fields. A key outside that
              ' range has no column and is not written.
              For i As Integer = 1 To invoiceFieldNames.Length - 1

                'If the file have more fields for a project specifed in the documentation add them here with data representing their column index value.
                If valuProjectContent1.ContainsKey(i) Then
                  ' Values are HTML-decoded once more on output. The Object value of pricelist is
                  ' converted to String by the Add.
                  toExport.Add(System.Web.HttpUtility.HtmlDecode(valuProjectContent1.Item(i)))
                Else
                  toExport.Add("")
                End If
              Next
              valuProjectContent.Add(String.Join(";", toExport.ToArray))

              ' The writer appends, and the Using block disposes it even if Write throws. The
              ' explicit Close only ends the stream a little earlier.
              Using sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(fullPath, True)
                sw.Write(String.Join(vbNewLine, valuProjectContent.ToArray))
                sw.Close()
              End Using

              ' The rename keeps the folder and base name and swaps .temp for .txt. A reader
              ' watching for .txt files therefore sees the file only once its content is complete.
              System.IO.File.Move(fullPath, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fullPath), System.IO.Path.GetFileNameWithoutExtension(fullPath)) + ".txt")

              ' The readback flag is 1 only for records whose int_task is 0. It is written to
              ' int_readback in the completion update.
              If rs2("int_task") = 0 Then
                intreadback = 1
              End If

              ' The exported text is kept so the completion update can store it as str_debugdata.
              logmsg = logmsg & String.Join(vbNewLine, valuProjectContent.ToArray)


            ElseIf storageOption = ProjectStorageOption.DtTableTpr Then
              ' 38 names, so the loop below emits fields 1 to 37 after "99;Projekt". Each key is
              ' the name's position in this list: Projektnr at 1 becomes the third field of the
              ' line.
              Dim projectFieldNames As Array = Split("First;Projektnr;Benämning;Beskrivning;GruppAvd;Kund;Projekttyp;Kategori;Priskod;Momskod;Påläggsmall;Fakturamall;Avslutat;Notering;Statistik1;Statistik2;Statistik3;Statistik4;Statistik5;Statistik6;Notering2;Frittalfa1;Frittalfa2;Frittalfa3;Frittalfa4;Frittalfa5;Frittalfa6;Frittalfa7;Frittalfa8;Frittalfa9;Frittalfa10;Erreferens;Vårreferens;Övertidsmall;Frittbelopp1;Frittbelopp2;Frittbelopp3;Avtal", ";")
              'id of projects.
              Dim projectUniqueContentField As String = "Frittalfa10"

              Dim sPath As String = String.Format("project-{0}-{1}.temp", nodeContent(rs2("str_data"), "id", "xxx"), System.Guid.NewGuid().ToString())
              Dim fullPath As String = exportFolder & "\" & sPath

              Dim valuProjectContent As New List(Of String)
              Dim valueProjectlayout1 As New Dictionary(Of String, String)
              ' Same head layout as the other branch, but file type 9, giving "9;,W", three
              ' spaces, then Parameter6.
              valueProjectlayout1.Add("filetyp", "9")
              valueProjectlayout1.Add("fieldseparator", ";")
              valueProjectlayout1.Add("decseparator", ",")
              valueProjectlayout1.Add("os", "W")
              valueProjectlayout1.Add("empty1", " ")
              valueProjectlayout1.Add("empty2", " ")
              valueProjectlayout1.Add("empty3", " ")
              valueProjectlayout1.Add("clientnumber", __global__externalSyncConfig.Parameter6)
              valuProjectContent.Add(String.Join("", valueProjectlayout1.Values.ToArray))

              ' Same length limit and comma rule as the DfTableFog branch: more than 8 characters
              ' throws, and Parameter9 inserts the comma.
              Dim dPnr As String = toSQLint(getProjectString(nodeContent(rs2("str_data"), "int_project0", ""), nodeContent(rs2("str_data"), "int_project1", ""), nodeContent(rs2("str_data"), "int_project2", "")))
              If dPnr.Length > 8 Then
                Throw New Exception("To large project number, max number of digits is 8")
              End If
              If dPnr.Length > 4 And intProjectnumberdigits <> 0 Then
                dPnr = dPnr.Substring(0, intProjectnumberdigits) & "," & dPnr.Substring(intProjectnumberdigits)
              End If


              Dim workingsite As String = fromHTML(nodeContent(rs2("str_data"), "str_workingsite", ""))
              If Not workingsite Is Nothing AndAlso workingsite.Length > 40 Then
                'workingsite max length = 40
                workingsite = workingsite.Substring(0, 40)
              End If

              Dim description As String = fromHTML(nodeContent(rs2("str_data"), "str_assigner", ""))
              If Not description Is Nothing AndAlso description.Length > 255 Then
                'notes2 (description) max lenght = 255
                description = description.Substring(0, 255)
              End If
              Dim varyingtextfield_notes1 As String = fromHTML(nodeContent(rs2("str_data"), "str_manager", ""))
              If Not varyingtextfield_notes1 Is Nothing AndAlso varyingtextfield_notes1.Length > 30 Then
                varyingtextfield_notes1 = varyingtextfield_notes1.Substring(0, 30)
              End If

              Dim ourreference As String = fromHTML(nodeContent(rs2("str_data"), "str_assigner", ""))
              If Not ourreference Is Nothing AndAlso ourreference.Length > 30 Then
                ourreference = ourreference.Substring(0, 30)
              End If

              'pricelist
              Dim pricelist As Object = nodeContent(rs2("str_data"), "int_custom1", "")

              '"GruppAvd"; 	Nyttorespons
              Dim departmentcodeprojectproperty As String = "1"
              ' Keys come from Array.IndexOf, so every name used must appear exactly as spelled in
              ' projectFieldNames. A missing name gives -1, which the 1-based loop never emits,
              ' and a second missing name would collide on -1 and make Add throw.
              Dim valueProjectlayout2 As New Dictionary(Of Integer, String)

              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "Projektnr"), dPnr)
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "Kund"), nodeContent(rs2("str_data"), "str_no", ""))
              ' Projekttyp gets the fixed "1", GruppAvd gets the int_custom1 price list value, and
              ' Frittbelopp1 gets int_price.
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "Projekttyp"), departmentcodeprojectproperty)
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "Benämning"), workingsite)
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "Beskrivning"), description)
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "Notering2"), varyingtextfield_notes1)
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "GruppAvd"), pricelist)
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "Vårreferens"), ourreference)
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, "Frittbelopp1"), nodeContent(rs2("str_data"), "int_price", ""))
              valueProjectlayout2.Add(Array.IndexOf(projectFieldNames, projectUniqueContentField), rs2("id"))
              Dim toExport As List(Of String)
              toExport = {"99", "Projekt"}.ToList

              ' Every column from Projektnr to Avtal is written, with empty text where no value is
              ' set, so the column count stays fixed at 37.
              For i As Integer = 1 To projectFieldNames.Length - 1
                'If the file have more fields for a project specifed in the documentation add them here with data representing their column index value.
                If valueProjectlayout2.ContainsKey(i) Then
                  toExport.Add(System.Web.HttpUtility.HtmlDecode(valueProjectlayout2.Item(i)))
                Else
                  toExport.Add("")
                End If
              Next
              valuProjectContent.Add(String.Join(";", toExport.ToArray))
              Using sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(fullPath, True)
                sw.Write(String.Join(vbNewLine, valuProjectContent.ToArray))
                sw.Close()
              End Using
              ' Same .temp to .txt rename as in the other layout.
              System.IO.File.Move(fullPath, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fullPath), System.IO.Path.GetFileNameWithoutExtension(fullPath)) + ".txt")

              If rs2("int_task") = 0 Then
                intreadback = 1
              End If

              logmsg = logmsg & String.Join(vbNewLine, valuProjectContent.ToArray)
            End If
          Else
            ' Records without int_company fall through here: nothing is written, only this note
            ' goes to str_debugdata.
            logmsg = logmsg & "Ignorerar statusupdatering"
            'this is not a status update
          End If
        Case 2 ' invoice
          Log.Information("externalSyncObjecttypeInvoice")

          Try
            Dim tmpxcm As Object = rs2("str_data")
            Dim xcm As XDocument = XDocument.Parse($"<syncdata>{tmpxcm}</syncdata>")
            Dim workorder As String = xcm...<int_workorder>.Value
          Catch ex As Exception
            'ignore
          End Try

          ' When Parameter17 is non-empty and the invoice has int_buildservice = "1", item rows
          ' use the build-service layout with Posttyp 9, and this value goes into Radalternativ.
          Dim setStatusCodeOnVismaVyInvoiceAfterExport As String

          Dim writeinvoicesetstatusmessagetorow As Boolean = False
          ' Parameter12 = "1" puts each row's int_workorder into the product number column and
          ' adds the 9;5 separator lines between work orders and at the end.
          If __global__externalSyncConfig.Parameter12 = "1" Then
            writeinvoicesetstatusmessagetorow = True
          End If

          Dim includeAttachment As Boolean = False
          ' Parameter13 = "1" only controls whether the order's profit centre is copied into each
          ' item row's department column. Attachment lines depend on Parameter11 instead.
          If __global__externalSyncConfig.Parameter13 = "1" Then
            includeAttachment = True
          End If

          setStatusCodeOnVismaVyInvoiceAfterExport = __global__externalSyncConfig.Parameter17

          ' Names the invoice head column that receives "(id:<rs2 id>)". A Parameter14 value must
          ' match a name in invoiceFieldNames exactly. An unknown name gives -1 and the marker is
          ' dropped. A column already filled, such as Kundnamn, makes Add throw.
          Dim ourReference As String = "Frittfält5"
          If Trim(__global__externalSyncConfig.Parameter14) <> "" Then
            ourReference = __global__externalSyncConfig.Parameter14
          End If


          ' Same unique .temp naming as the project files, with an "invoice-" prefix.
          Dim sPath As String = String.Format("invoice-{0}-{1}.temp", nodeContent(rs2("str_data"), "id", "xxx"), System.Guid.NewGuid().ToString())
          Dim fullPath As String = exportFolder & "\" & sPath

          Dim toExport As New List(Of String)
          ' Despite its name, this holds the whole str_data fragment. Every invoice head and row
          ' value below is read from it through nodeContent paths such as "row[0]/str_name".
          Dim correctCustomerNumber As Object = rs2("str_data")

          'Fix customer 
          Dim sCustomerNumber As String = nodeContent(correctCustomerNumber, "str_no", "")


          'fix header
          Dim FirstMessage As String = "6;,W N " & __global__externalSyncConfig.Parameter6
          ' The first line is the file head. It is written as one literal, file type 6, followed
          ' by the client number from Parameter6.
          toExport.Add(FirstMessage)

          ' Looks up VAT number, payment condition and corporate number by customer number, using
          ' a query parameter. If several rows match, the last one read wins. If none match, all
          ' three stay empty.
          Dim customerCmd As New SqlCommand("select isnull(str_vatno, '') as str_vatno, isnull(str_paycond, '') as str_paycond, isnull(str_corporateno, '') as str_corporateno from imported_customer where str_no = @str_no", conn4)
          customerCmd.Parameters.AddWithValue("@str_no", fromHTML(nodeContent(correctCustomerNumber, "str_no", "")))
          Dim rs4 As SqlDataReader = customerCmd.ExecuteReader()

          Dim customerVatNumber As String = ""
          Dim paycond As String = ""
          Dim dueDays As Integer = 0
          Dim orgnr As String = ""

          While rs4.Read
            customerVatNumber = rs4("str_vatno")
            paycond = rs4("str_paycond")
            orgnr = rs4("str_corporateno")
          End While
          rs4.Close()

          'set default value
          dueDays = 30

          'parse value an set if its a number
          Dim parsedDays As Integer
          ' Payment days default to 30 and are replaced only by a whole number. A paycond of "10"
          ' gives 10; "30 dagar" or "" keeps 30.
          If paycond <> "" And Int32.TryParse(paycond, parsedDays) Then
            dueDays = parsedDays
          End If

          'Regel 4
          'Parse svefakt date
          Dim invoiceDate As DateTime
          Dim dueDate As DateTime
          ' The invoice date comes from the first 10 characters of time_date, expected as
          ' yyyy-MM-dd and parsed with the invariant culture. It falls back to rs2's time_created
          ' when the node is empty. Unparseable text throws and aborts the export.
          If nodeContent(rs2("str_data"), "time_date", "") <> "" Then
            invoiceDate = DateTime.Parse(Left(nodeContent(rs2("str_data"), "time_date", Chr(0)), 10), CultureInfo.InvariantCulture)
          Else
            invoiceDate = DateTime.Parse(Left(rs2("time_created"), 10), CultureInfo.InvariantCulture)
          End If

          'Calculate the value
          dueDate = invoiceDate.AddDays(dueDays)

          'reformat dates into 
          Dim sDay As String = ""
          Dim sMonth As String = ""
          ' Day and month are padded to two digits: day 5 becomes "05". This makes sdueDate an
          ' 8-character YYYYMMDD string, whose last six characters are used later as YYMMDD.
          If dueDate.Day < 10 Then
            sDay = "0" & dueDate.Day.ToString()
          Else
            sDay = dueDate.Day.ToString()
          End If
          If dueDate.Month < 10 Then
            sMonth = "0" & dueDate.Month.ToString()
          Else
            sMonth = dueDate.Month.ToString()
          End If

          'Create YYYYMMDD format.
          Dim sdueDate As String = dueDate.Year & sMonth & sDay

          ' The invoice takes its project number directly from str_project, not from the three
          ' int_project parts. The same 8-character limit and Parameter9 comma rule apply.
          Dim iProjectno As String = nodeContent(correctCustomerNumber, "str_project", "")
          If iProjectno.Length > 8 Then
            Throw New Exception("To large project number, max number of digits is 8")
          End If

          If iProjectno.Length > 4 And intProjectnumberdigits <> 0 Then
            iProjectno = iProjectno.Substring(0, intProjectnumberdigits) & "," & iProjectno.Substring(intProjectnumberdigits)
          End If


          ' 63 names. Each value's key is its name's position in this list, and the head loop
          ' below emits positions 1 to 62.
          Dim invoiceFieldNames() As String = Split("First;Posttyp;Ordernummer;Fakturanummer;OrderFakturadatum;Kundnummer;Kundnamn;Kundadress1;Kundadress2;Kundadress3;Kundreferens;Betalningsvillkorkod;Betalningsvillkortext;Förfallodatum;Egenreferens;Frittfält;Leveransadress1;Leveransadress2;Leveransadress3;Referens3;Referens4;Telefonnr.;Rabattbrev;Limit;Land;Filial;Distrikt;Representant;Leveransatum;Startmånad;Periodlängd;Orderkategori;VAT-nr;Valutakod;Valutafaktor;Köpkurs;Språkkod;Kundadress4;Leveransadress4;Prislista;Rabatt1;Rabatt2;Momskod;Konto1;Konto2;Underkonto;Avdelningsnr;Produktnr;Projektnr;Period;Frittfält2;Frittfält3;Frittfält4;Frittfält5;Frittfält6;Avslutsdatum;Påläggsmall;Övertidsmall;e-mailadress;Frittbelopp1;Frittbelopp2;Frittbelopp3;Lagerplats", ";")

          ' Posttyp sits at position 1 and First at 0 is never emitted, so the invoice head line
          ' begins with "0;". The getIndex test relies on that leading value to tell head and
          ' items apart.
          Dim valuNyttoResponsOntopDict As New Dictionary(Of Integer, String)
          '2	"Posttyp" 	"0"	
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Posttyp"), "0")
          '6	"Kundnamn" 	  ***
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Kundnamn"), nodeContent(correctCustomerNumber, "str_assigner", ""))
          '11	"Leveransadress1"   ***
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Leveransadress1"), nodeContent(correctCustomerNumber, "str_invoice_address1", ""))
          '12	"Leveransadress2" 	***
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Leveransadress2"), nodeContent(correctCustomerNumber, "str_invoice_address2", ""))
          '13	"Leveransadress3" 	***
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Leveransadress3"), nodeContent(correctCustomerNumber, "str_invoice_city", ""))
          '"Kundreferens" = "str_invoice_name"
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Kundreferens"), nodeContent(correctCustomerNumber, "str_invoice_name", ""))
          '"Egenreferens"
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Egenreferens"), fromHTML(nodeContent(correctCustomerNumber, "str_manager", "")))
          '19	"Kundnummer" 	*** bekräftad
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Kundnummer"), nodeContent(correctCustomerNumber, "str_no", ""))
          '16	"Projektnr" 	 	

          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Projektnr"), iProjectno)
          '18	"OrderFakturadatum" 	*** 
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "OrderFakturadatum"), invoiceDate.ToString("yyMMdd"))

          ' Kundadress3 gets postcode and city joined by a space, while Leveransadress3 gets the
          ' city alone.
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Kundadress3"), nodeContent(correctCustomerNumber, "str_invoice_postcode", "") & " " & nodeContent(correctCustomerNumber, "str_invoice_city", ""))

          '24	"Betalningsvillkorkod" 	**** 
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Betalningsvillkorkod"), dueDays)

          '25	"Förfallodatum" 	*8
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Förfallodatum"), Right(sdueDate, 6))

          '40	"VAT-nr" 	   
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "VAT-nr"), customerVatNumber)

          '43	"Frittfält6" 	  
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Frittfält6"), nodeContent(correctCustomerNumber, "str_invoicemarking", ""))

          ' Writes the rs2 id as "(id:42)" style text into the column chosen by ourReference.
          valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, ourReference), $"(id:{CStr(rs2("id"))})")

          ' The head VAT code is "0" when int_buildservice is "1", otherwise "1".
          If nodeContent(correctCustomerNumber, "int_buildservice", "") = "1" Then
            valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Momskod"), "0")
          Else
            valuNyttoResponsOntopDict.Add(Array.IndexOf(invoiceFieldNames, "Momskod"), "1")
          End If
          'Momskod	0 for byggmoms eller 1 för om- o tillbyggnadsmoms?


          Dim valueProjectHeaderKeyArray() As Integer = valuNyttoResponsOntopDict.Keys.ToArray
          Array.Sort(valueProjectHeaderKeyArray)

          Dim valueProjectContent1 As List(Of String)
          valueProjectContent1 = New List(Of String)

          ' The bound 62 is fixed and matches the 63 names minus First. The head line always has
          ' 62 fields, empty where no key was set.
          For i As Integer = 1 To 62
            If valuNyttoResponsOntopDict.ContainsKey(i) Then
              valueProjectContent1.Add(System.Web.HttpUtility.HtmlDecode(valuNyttoResponsOntopDict.Item(i)))
            Else
              valueProjectContent1.Add("")
            End If
          Next

          'Get profitcenter from order header for overness ops. 
          Dim profitcenter As Object = nodeContent(correctCustomerNumber, "str_profitcentre", "")
          ' The invoice head line goes directly after the file head. Row lines and attachment
          ' lines follow it.
          toExport.Add(String.Join(";", valueProjectContent1.ToArray))

          Dim valueProjectlayout2 As New List(Of Dictionary(Of String, String))

          ' Number of "<row>" tags in the data. The row loop below runs from 0 to this count minus
          ' one, with row[cnt] paths.
          Dim valueProjectlayout3 As Object = occurrences(correctCustomerNumber, "<row>")
          ' Layout for ordinary item rows. "Rabatt" appears twice, and IndexOf returns the first
          ' (position 6). "Frittbe;opp3" is split into two entries, which shifts the later names,
          ' but every name looked up from this list comes before it.
          Dim valueProjectlayout4() As String = Split("First;Posttyp;Artikelnummer;ArtikelbenämningFritext;Kvantitet;A-pris;Rabatt;Inköpspris;Frittfält;Beställtantal;Enhet;Prislista;Bruttobelopp;Varugrupp;Rabatt;Nettopris;Belopprad;Momskod;Momsbelopprad;Nettobelopprad;Varukostnadrad;Konto1;Konto2;Underkonto;Avdelningsnr;Produktnr;Projektnr;Period;Frittbelopp1;Frittbelopp2;Frittbe;opp3;Frittfält2;Frittfält3;Frittfält4;Frittfält5;Frittfält6", ";")
          'Regel 4
          Dim cnt As Integer
          'First;Posttyp;Radalternativ;Artikelnummer;ArtikelbenämningFritext;Beställtantal;Levereratantal;Enhet;Prislista;Bruttopris;Bruttobelopp;Varugrupp;Rabatt1;Rabatt2;Nettopris;Belopprad;Momskod;Momsbelopp;Nettobelopp;Inköpspris;Varukostnad;Konto1;Konto2;UnderkontoInvnr;Avdelningsnummer;Produktnummer;Projektnummer;Period;Frittbelopp1;Frittbelopp2;Frittbelopp3;Frittfält1;Frittfält2;Frittfält3;Frittfält4;Frittfält5;Frittfält6
          Dim orderrowsthatgoesvatform1() As String = Split("First;Posttyp;Radalternativ;Artikelnummer;ArtikelbenämningFritext;Beställtantal;Levereratantal;Enhet;Prislista;Bruttopris;Bruttobelopp;Varugrupp;Rabatt1;Rabatt2;Nettopris;Belopprad;Momskod;Momsbelopp;Nettobelopp;Inköpspris;Varukostnad;Konto1;Konto2;UnderkontoInvnr;Avdelningsnummer;Produktnummer;Projektnummer;Period;Frittbelopp1;Frittbelopp2;Frittbelopp3;Frittfält1;Frittfält2;Frittfält3;Frittfält4;Frittfält5;Frittfält6", ";")

          'setup default valuedict
          Dim valueProjectlayout5 As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
          ' Keys 1 to 36 are pre-filled with empty text, so the separator line always has 36
          ' fields.
          For i As Integer = 1 To orderrowsthatgoesvatform1.Count - 1
            valueProjectlayout5.Add(i, "")
          Next
          'p"Posttyp";"9"	
          '2	"Radalternativ";"5"
          valueProjectlayout5(Array.IndexOf(orderrowsthatgoesvatform1, "Posttyp")) = "9"
          valueProjectlayout5(Array.IndexOf(orderrowsthatgoesvatform1, "Radalternativ")) = "5"

          Dim valueProjectHeaderKeyArray1() As Integer = valueProjectlayout5.Keys.ToArray
          Array.Sort(valueProjectHeaderKeyArray1)
          Dim valueProjectContent As List(Of String) = New List(Of String)
          ' The loop runs up to the largest key (36) and yields "9;5" followed by 34 empty fields.
          ' This separator line is inserted between work order groups and, with Parameter12,
          ' appended at the end.
          For cnt = 1 To valueProjectHeaderKeyArray1(valueProjectHeaderKeyArray1.Length - 1)
            If valueProjectlayout5.ContainsKey(cnt) Then
              valueProjectContent.Add(valueProjectlayout5.Item(cnt))
            Else
              valueProjectContent.Add("")
            End If
          Next


          'this variables is declared outside of the loop and shall be keept between loops. 
          Dim hasWriteOrderMarking As Boolean = False
          ' Holds the last work order a separator was handled for, and it persists across rows.
          ' Starting as "" means the first non-empty work order always counts as a change.
          Dim currentOrderMarking As String = ""

          ' cnt is the zero-based row index used in every "row[cnt]/..." path.
          For cnt = 0 To valueProjectlayout3 - 1

            Dim valueProjectContent8 As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

            Dim projectNumber As Object

            'Some part here is duplicated in invoice rows.
            'projectnumber can only be in one order per invoice. 
            projectNumber = nodeContent(correctCustomerNumber, "row[" & cnt & "]/int_workorder", "")
            ' Worked example with work orders A, A, B: at row 0 no item line exists yet, so
            ' nothing is inserted and A is remembered. At row 2, B differs from A, so the
            ' separator goes after row 1's line. Rows with an empty work order never trigger a
            ' separator.
            If writeinvoicesetstatusmessagetorow AndAlso projectNumber <> "" AndAlso projectNumber <> currentOrderMarking Then
              'First is set to 8
              '1	"First" 	 	
              '2	"Posttyp" 	Row type: 
              'Eg 4 = Fritext, or 8 = ordermarkering(required fields only "First" and "Text") etc.
              '"8"	
              'Regel 1
              '3	"Text" 	"Order: ordernummer"		

              'find last item element.
              Dim ordermarkPosition = toExport.FindLastIndex(AddressOf getIndex)

              ' FindLastIndex returns -1 when no line yet starts with "2" or "9", so the first
              ' group never gets a separator in front of it.
              If (ordermarkPosition <> -1) Then
                'Regel 2
                toExport.Insert(ordermarkPosition + 1, String.Join(";", valueProjectContent.ToArray))
              End If

              hasWriteOrderMarking = True
              ' Updated even when nothing was inserted, so a later row with the same work order
              ' does not retry the insert.
              currentOrderMarking = projectNumber
            End If

            'posttyp
            If fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_type_of_row", "")) = "T" Then
              ' Text rows use only keys 1 and 2 and are written as "1;" followed by the row name,
              ' or just "1;" when the name is empty.
              Dim ordermark As Integer = 1
              '1 for index ten values
              Do While ordermark <= 2
                valueProjectContent8.Add(ordermark, "")
                ordermark += 1
              Loop
              valueProjectContent8(1) = "1"
              If fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_name", "")) <> "" Then
                ' Line feeds are removed because lines are joined with vbNewLine. A line feed
                ' inside the text would split the record across two lines.
                valueProjectContent8(2) = fromHTML(Replace(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_name", ""), Chr(10), "", 1, -1, CompareMethod.Binary))
              End If
            Else
              Dim parameter23 As String
              ' Non-text rows start with keys 1 to 35 empty, so the row line has 35 fields unless
              ' a higher key is set.
              Dim ordermark2 As Integer = 1
              '1 for index ten values.
              Do While ordermark2 <= 35
                valueProjectContent8.Add(ordermark2, "")
                ordermark2 += 1
              Loop
              parameter23 = "2"
              ' Build-service mode needs both int_buildservice = "1" on the invoice and a
              ' non-empty Parameter17. The row then uses the orderrowsthatgoesvatform1 positions
              ' instead of valueProjectlayout4.
              If nodeContent(correctCustomerNumber, "int_buildservice", Chr(0)) = "1" AndAlso setStatusCodeOnVismaVyInvoiceAfterExport <> "" Then
                'Posttyp"	"9"
                valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Posttyp")) = "9"
                valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Radalternativ")) = setStatusCodeOnVismaVyInvoiceAfterExport
                If fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_imported_articleno", "")) <> "" Then
                  valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Artikelnummer")) = fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_imported_articleno", ""))
                End If
                If fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_name", "")) <> "" Then
                  valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "ArtikelbenämningFritext")) = fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_name", ""))
                End If

                If nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_quantity", "") <> "" Then
                  ' In this layout quantity goes to Levereratantal and price to Bruttopris.
                  ' Ordinary rows use Kvantitet and A-pris instead.
                  valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Levereratantal")) = nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_quantity", "")
                End If

                If fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_unit", "")) <> "" Then
                  valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Enhet")) = fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_unit", ""))
                End If

                If nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_price", "") <> "" Then
                  valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Bruttopris")) = nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_price", "")
                End If

                'momskod
                'Regel 1.2
                valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Momskod")) = "0"

                ' With Parameter13 the invoice-level profit centre is copied into every row's
                ' department column (position 24 here).
                If includeAttachment Then
                  valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Avdelningsnummer")) = profitcenter
                End If

                If writeinvoicesetstatusmessagetorow Then
                  valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Produktnummer")) = nodeContent(correctCustomerNumber, "row[" & cnt & "]/int_workorder", "")
                End If

                ' Every build-service row carries the invoice project number, with its comma if
                ' one was inserted.
                valueProjectContent8(Array.IndexOf(orderrowsthatgoesvatform1, "Projektnummer")) = iProjectno
              Else
                ' only normal mode is supported, order
                'Regel 1.1
                valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Posttyp")) = parameter23

                ' Ordinary rows get Posttyp "2". The article number is set only when non-empty, so
                ' the VAT check below can still see "".
                If fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_imported_articleno", "")) <> "" Then
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Artikelnummer")) = fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_imported_articleno", ""))
                End If

                If fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_name", "")) <> "" Then
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "ArtikelbenämningFritext")) = fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_name", ""))
                End If

                If fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_unit", "")) <> "" Then
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Enhet")) = fromHTML(nodeContent(correctCustomerNumber, "row[" & cnt & "]/str_unit", ""))
                End If

                If nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_quantity", "") <> "" Then
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Kvantitet")) = nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_quantity", "")
                End If

                If nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_price", "") <> "" Then
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "A-pris")) = nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_price", "")
                End If

                If writeinvoicesetstatusmessagetorow Then
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Produktnr")) = nodeContent(correctCustomerNumber, "row[" & cnt & "]/int_workorder", "")
                End If

                If includeAttachment Then
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Avdelningsnr")) = profitcenter
                End If

                If nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_discount", "") <> "" Then
                  ' The discount lands in the first "Rabatt" column, position 6.
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Rabatt")) = nodeContent(correctCustomerNumber, "row[" & cnt & "]/dec_discount", "")
                End If

                'momskod
                If valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Artikelnummer")) = "" Then
                  ' Rows with no article number, that is free-text lines, get VAT code 25. Rows
                  ' with an article number leave the VAT code empty.
                  valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Momskod")) = "25"
                End If
                valueProjectContent8(Array.IndexOf(valueProjectlayout4, "Projektnr")) = iProjectno
              End If
            End If

            'om key existerar lägg till
            'sortera dictinaonry
            Dim valueProjectHeaderKeyArray8() As Integer = valueProjectContent8.Keys.ToArray
            ' Keys are sorted only for their maximum. The output runs from 1 to that maximum: 2
            ' for text rows and 35 for the others.
            Array.Sort(valueProjectHeaderKeyArray8)
            Dim valueProjectContent9 As List(Of String)
            valueProjectContent9 = New List(Of String)
            For i As Integer = 1 To valueProjectHeaderKeyArray8(valueProjectHeaderKeyArray8.Length - 1)
              If valueProjectContent8.ContainsKey(i) Then
                valueProjectContent9.Add(System.Web.HttpUtility.HtmlDecode(valueProjectContent8.Item(i)))
              Else
                valueProjectContent9.Add("")
              End If
            Next
            ' Row lines are appended in row order. Separator lines may later be inserted between
            ' them by the work order check.
            toExport.Add(String.Join(";", valueProjectContent9.ToArray))
          Next

          If __global__externalSyncConfig.Parameter11 = "1" Then
            Try
              Dim saverowforsupplierinnvoice_include_id As Object

              ' add attachement of supplierfakturor
              saverowforsupplierinnvoice_include_id = occurrences(rs2("str_data"), "<int_supplierinvoice_included_id>")

              ' The count is logged only when sync_debug is on.
              If sync_debug Then
                Log.Information("Creating supplier attachments, count = " & saverowforsupplierinnvoice_include_id)
              End If

              For cnt = 0 To saverowforsupplierinnvoice_include_id - 1
                ' Each included supplier invoice id is converted to Integer. A non-numeric value
                ' throws here and ends the attachment block through its Catch.
                Dim si As Integer = nodeContent(rs2("str_data"), "int_supplierinvoice_included_id[" & cnt & "]", Chr(0))
                ' The id is placed in the SQL text directly. Being an Integer, it can only
                ' contribute digits. Only the first matching row is read.
                Dim cmd As SqlCommand = New SqlCommand(String.Format("
select      I.int_documentno,
            I.str_invoice_number,
            I.str_supplier_name,
            B.bin_invoice
from        supplierinvoice         I
inner join  supplierinvoice_blob    B   on B.int_supplierinvoice = I.Id
where       I.id = {0}", si), conn4)

                Using rrr = cmd.ExecuteReader
                  If rrr.Read Then
                    ' The file name joins supplier name, invoice number, document number and
                    ' int_writebackid with no separator.
                    Dim sn As String = String.Format("{0}{1}{2}{3}", _
                                                     rrr("str_supplier_name"), _
                                                     rrr("str_invoice_number"), _
                                                     rrr("int_documentno"), _
                                                     rs2("int_writebackid"))
                    ' Every character that is not an ASCII letter or a digit is stripped before
                    ' ".pdf" is added. "Sågverk" with invoice "F-12", document 7 and writeback 55
                    ' gives "SgverkF12755.pdf".
                    sn = System.Text.RegularExpressions.Regex.Replace(sn, "[^a-zA-Z\d]", "") & ".pdf"
                    ' createAttachment stores the bytes in the export folder. The name it returns
                    ' is what the attachment line refers to.
                    sn = createAttachment(exportFolder, sn, rrr("bin_invoice"))
                    toExport.Add(String.Format("3;{0}", sn))
                  End If
                End Using
              Next

              ' add attachement of manual atachments
              Dim saverowforattachment As Object
              ' Manual attachments are counted by their int_attachment tags and handled like the
              ' supplier PDFs, but they keep their stored file names.
              saverowforattachment = occurrences(rs2("str_data"), "<int_attachment>")

              If sync_debug Then
                Log.Information("Creating manual attachments, count = " & saverowforattachment)
              End If

              For cnt = 0 To saverowforattachment - 1

                ' Each attachment id is converted to Integer before it is put into the SQL text.
                Dim idx As Integer = nodeContent(rs2("str_data"), "int_attachment[" & cnt & "]", Chr(0))
                Dim cmd As SqlCommand = New SqlCommand(String.Format("select str_filename, bin_attachment from attachment where id = {0}", idx), conn4)
                Using rrr = cmd.ExecuteReader
                  If rrr.Read Then
                    Dim filename = rrr("str_filename")
                    filename = createAttachment(exportFolder, CStr(filename), rrr("bin_attachment"))
                    toExport.Add(String.Format("3;{0}", filename))
                  End If
                End Using
              Next

            Catch ex As Exception
              ' The message names the rs2 int_writebackid, so the failing invoice can be found in
              ' the log.
              Log.Error(ex, $"Error while creating attachment for Visma invoice {rs2("int_writebackid")}")
            End Try
          End If

          ' With Parameter12 a final 9;5 separator closes the file, placed after the item rows and
          ' attachment lines.
          If writeinvoicesetstatusmessagetorow Then
            'put this out after so that Visma has dealed with the created multiple invoice rows.
            toExport.Add(String.Join(";", valueProjectContent.ToArray))
          End If


          ' Same append-then-rename sequence as the project export. The file content is toExport
          ' joined with vbNewLine.
          Using sw2 = My.Computer.FileSystem.OpenTextFileWriter(fullPath, True)
            sw2.Write(String.Join(vbNewLine, toExport.ToArray))
            sw2.Close()
          End Using

          ' Only after the rename is the file visible under its .txt name.
          System.IO.File.Move(fullPath, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fullPath), System.IO.Path.GetFileNameWithoutExtension(fullPath)) + ".txt")

          If rs2("int_task") = 0 Then
            intreadback = 1
          End If

          logmsg = logmsg & String.Join(vbNewLine, toExport.ToArray)
        ' Supplier invoice export. Every failure inside is logged and rethrown, so the outer
        ' handler records it and updates supplierinvoice.
        Case 3
          Try
            Dim tmpxcm As Object = rs2("str_data")
            Dim cmContent As String = $"<syncdata>{tmpxcm}</syncdata>"
            Dim xcm As XDocument = XDocument.Parse(cmContent)
          Catch ex As Exception
            'ignore
          End Try

          Try
            Dim setguidmessagecodetoekonomiaccounting As Boolean = False
            ' Parameter12 = "1" puts each accounting row's int_workorder into the Prod column.
            If __global__externalSyncConfig.Parameter12 = "1" Then
              setguidmessagecodetoekonomiaccounting = True
            End If

            Dim includeAccountingRows As Boolean = False
            ' Parameter16 = "1" makes "Prel" the very first line, ahead of the file head.
            If __global__externalSyncConfig.Parameter16 = "1" Then
              includeAccountingRows = True
            End If

            ' Only supplier invoices with int_status "3" are exported. Any other status writes
            ' nothing, and the row completes with readback 0 and an empty logmsg.
            If nodeContent(rs2("str_data"), "int_status", Chr(0)) = "3" Then

              Log.Information("externalSyncObjecttypeSupplierinvoice")

              Dim comment1 As String

              ' The header column Ref4 receives the rs2 id.
              comment1 = "Ref4"

              ' Same unique .temp naming as the other exports, with a "supplierinvoice-" prefix.
              Dim sPath As String = String.Format("supplierinvoice-{0}-{1}.temp", nodeContent(rs2("str_data"), "id", "xxx"), System.Guid.NewGuid().ToString())
              Dim fullPath As String = exportFolder & "\" & sPath

              Dim toExport As New List(Of String)
              If includeAccountingRows Then
                toExport.Add("Prel")
              End If


              Dim fHd As String
              ' The file head here is "3;,W", two spaces, "N", then the client number with no
              ' space before it, which differs from the customer invoice head.
              fHd = "3;,W  N" & __global__externalSyncConfig.Parameter6
              toExport.Add(fHd)
              'typ 3 header
              'fnr;
              '3;
              'leverantörsnummer;
              ' ;
              '900102;
              '900102;
              '0;
              'belopp;
              'ref, min refid;
              '  ;
              '  ;
              'projektnr;
              ' ;
              '0;
              '0;
              '1,00;
              'SEK;
              '1;
              '5;
              ';
              ' ;
              'X;
              'Z

              Dim invoiceFieldNames() As String = Split("Fnr;Ptyp(1);Lnr;Lnamn;Dat;Ffdat;Moms;Bel;Ref;Ref2;Ref3;Ref4;Betv;Vkod;Faktor;Skurs;Vbel;Rbkod;Bets;Belast;Ansv;Attest;Bildfil", ";")

              ' The organisation number is preferred for Ref. The invoice number is used only when
              ' the organisation number is empty.
              Dim ref As String = ""
              Dim vatAmount As String
              Dim subtotal As String
              Dim valueDict1 As Dictionary(Of Integer, String)

              Dim toExport1 As List(Of String)
              Dim valueProjectContent8 As Object

              Try
                If nodeContent(rs2("str_data"), "str_organisation_number", "") <> "" Then
                  ref = nodeContent(rs2("str_data"), "str_organisation_number", "")
                Else
                  ref = nodeContent(rs2("str_data"), "str_invoice_number", "")
                End If
              Catch ex As Exception
                Dim em As String = String.Format("Error on setting ref data {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                Log.Error(ex, em)
                Throw
              End Try

              Try
                ' For a credit note (str_type_of_invoice "K") both amounts get a leading minus:
                ' "1250,00" becomes "-1250,00". Missing nodes default to "0".
                subtotal = nodeContent(rs2("str_data"), "dec_total", "0")
                vatAmount = nodeContent(rs2("str_data"), "dec_vat_amount", "0")
                If nodeContent(rs2("str_data"), "str_type_of_invoice", Chr(0)) = "K" Then
                  subtotal = "-" & subtotal
                  vatAmount = "-" & vatAmount
                End If
              Catch ex As Exception
                Dim em As String = String.Format("Error on setting bel and moms {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                Throw
              End Try

              'looks up attachment
              'create pdf file name
              Dim pdfName As String = ""
              ' Parameter11 = "1" stores the invoice PDF next to the export file and names it in
              ' Bildfil. Without it, or without a row, Bildfil stays empty.
              If __global__externalSyncConfig.Parameter11 = "1" Then
                Try
                  'Use Id field as primary key
                  Dim rs4 As SqlDataReader = New SqlCommand("select * from information_schema.tables where table_name = 'supplierinvoice_blob'", conn4).ExecuteReader()
                  Dim hasBlob As Boolean = rs4.Read()
                  rs4.Close()

                  Dim sqlByType As Object
                  If hasBlob Then
                    sqlByType = "select bin_invoice from supplierinvoice_blob where int_supplierinvoice = @int_writebackid"
                  Else
                    sqlByType = "select bin_invoice from supplierinvoice where id = @int_writebackid"
                  End If

                  Dim rd As SqlCommand = New SqlCommand(sqlByType, conn4)
                  ' The invoice is identified by rs2's int_writebackid, passed as a query
                  ' parameter.
                  rd.Parameters.AddWithValue("@int_writebackid", rs2("int_writebackid"))
                  Dim rs5 As SqlDataReader = rd.ExecuteReader()

                  If rs5.Read() Then
                    Dim bytes() As Byte = rs5("bin_invoice")
                    ' The PDF takes the base name of the temp file, for example
                    ' "supplierinvoice-42-<guid>.pdf", so it shares its name with the .txt file.
                    ' It is written directly, with no temp step.
                    pdfName = System.IO.Path.GetFileNameWithoutExtension(sPath) + ".pdf"
                    My.Computer.FileSystem.WriteAllBytes(System.IO.Path.Combine(exportFolder, pdfName), bytes, True)
                  End If
                  rs5.Close()
                Catch ex As Exception
                  Dim em As String = String.Format("Error on retreiving pdf file name {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                  Log.Error(ex, em)
                  Throw
                End Try
              End If

              Try
                ' Each key is the name's position in the header list. A name missing from the list
                ' would give -1, and two missing names would collide on that key.
                valueDict1 = New Dictionary(Of Integer, String)
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Ptyp(1)"), "1")

                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Lnr"), nodeContent(rs2("str_data"), "str_supplier_number", ""))

                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Lnamn"), nodeContent(rs2("str_data"), "str_supplier_name", ""))
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Dat"), Replace(nodeContent(rs2("str_data"), "str_invoice_date", ""), "-", ""))
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Ffdat"), Replace(nodeContent(rs2("str_data"), "str_due_date", ""), "-", ""))
                'negative if credit note
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Bel"), subtotal)
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Moms"), vatAmount)
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Ref"), ref) 'regular ref.
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Vkod"), nodeContent(rs2("str_data"), "str_currency_code", "")) 'valutakod? 
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Attest"), "J")
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, "Bildfil"), pdfName)
                valueDict1.Add(Array.IndexOf(invoiceFieldNames, comment1), rs2("id")) 'we could use payterms here.
              Catch ex As Exception
                Dim em As String = String.Format("Error on creating data dictionary {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                Log.Error(ex, em)
                Throw
              End Try


              Dim valueInvoiceHeaderKeyArray() As Integer = valueDict1.Keys.ToArray
              Array.Sort(valueInvoiceHeaderKeyArray)

              toExport1 = New List(Of String)

              ' This loop starts at 0, so the empty Fnr column is emitted too. The header line
              ' therefore begins ";1;" and has 23 fields.
              For i As Integer = 0 To invoiceFieldNames.Length - 1
                'If the file have more fields for a project specifed in the documentation add them here with data representing their column index value.
                If valueDict1.ContainsKey(i) Then
                  toExport1.Add(System.Web.HttpUtility.HtmlDecode(valueDict1.Item(i)))
                Else
                  toExport1.Add("")
                End If
              Next
              toExport.Add(String.Join(";", toExport1.ToArray))

              '2;
              '3;
              'kontonr;
              ' ;
              ' ;
              'avdelning;
              ' ;
              '1;
              'belop;
              'text;
              '0;
              '2311XX;
              '      ;
              '0;
              'HARD';'SOFT
              ';
              ';
              ';
              ';
              ' ;
              '  

              invoiceFieldNames = Split("Fnr;Ptyp(2);Kto;Ukto;Avd;Prod;Proj;Ant;Bel;Text;Vbel;Period", ";")

              ' Number of "<row>" tags in the data. Each one is a candidate accounting line.
              valueProjectContent8 = occurrences(rs2("str_data"), "<row>")

              For cnt As Integer = 0 To valueProjectContent8 - 1
                ' Only rows flagged int_insertspcs = "1" become accounting lines. All others are
                ' skipped without output.
                If nodeContent(rs2("str_data"), "row[" & cnt & "]/int_insertspcs", "") = "1" Then

                  Dim ktoNr As String = ""
                  Dim debeNote As String = ""
                  Dim project As String = ""
                  Dim quantity As String = ""
                  Dim BookedAmount As String = ""
                  Dim debitDate As String = ""
                  Dim accrualMonths As String = ""
                  Dim avd As String = ""
                  Dim prod As String = ""
                  Dim period As String = ""
                  Try
                    If nodeContent(rs2("str_data"), "row[" & cnt & "]/str_account_number", "") <> "" Then
                      ktoNr = nodeContent(rs2("str_data"), "row[" & cnt & "]/str_account_number", "")

                    End If

                    ' Parameter15 = "1" uses the supplier name as every row's text. Otherwise each
                    ' row's own account text is used.
                    If Trim(__global__externalSyncConfig.Parameter15) = "1" Then
                      If nodeContent(rs2("str_data"), "str_supplier_name", "") <> "" Then
                        debeNote = nodeContent(rs2("str_data"), "str_supplier_name", "")
                      End If
                    Else
                      If nodeContent(rs2("str_data"), "row[" & cnt & "]/str_account_text", "") <> "" Then
                        debeNote = nodeContent(rs2("str_data"), "row[" & cnt & "]/str_account_text", "")
                      End If
                    End If

                    If nodeContent(rs2("str_data"), "row[" & cnt & "]/str_project", "") <> "" Then
                      project = nodeContent(rs2("str_data"), "row[" & cnt & "]/str_project", "")
                      ' Same comma rule as for invoices, but there is no 8-character limit on row
                      ' projects.
                      If project.Length() > 4 And intProjectnumberdigits <> 0 Then
                        project = project.Substring(0, intProjectnumberdigits) & "," & project.Substring(intProjectnumberdigits)
                      End If
                    End If

                    If nodeContent(rs2("str_data"), "row[" & cnt & "]/dec_quantity", "") <> "" Then
                      quantity = nodeContent(rs2("str_data"), "row[" & cnt & "]/dec_quantity", "")
                    End If

                    If setguidmessagecodetoekonomiaccounting Then
                      prod = nodeContent(rs2("str_data"), "row[" & cnt & "]/int_workorder", "")
                    End If

                    If nodeContent(rs2("str_data"), "row[" & cnt & "]/dec_amount", "") <> "" Then
                      BookedAmount = nodeContent(rs2("str_data"), "row[" & cnt & "]/dec_amount", "")
                    End If

                    If nodeContent(rs2("str_data"), "row[" & cnt & "]/str_profit_centre", "") <> "" Then

                      ' Commas in the profit centre are replaced by dots. The comma is the decimal
                      ' separator in this file, and the semicolon its field separator.
                      avd = Replace(nodeContent(rs2("str_data"), "row[" & cnt & "]/str_profit_centre", ""), ",", ".")

                    End If

                    If nodeContent(rs2("str_data"), "row[" & cnt & "]/time_accrual_start_date", "") <> "" Then
                      ' After toSQLstr the start date must still read exactly yyyy-MM-dd, because
                      ' ParseExact below accepts only that form and throws otherwise.
                      debitDate = toSQLstr(Replace(nodeContent(rs2("str_data"), "row[" & cnt & "]/time_accrual_start_date", ""), ",", "."))
                    End If

                    If nodeContent(rs2("str_data"), "row[" & cnt & "]/int_accrual_months", "") <> "" Then
                      accrualMonths = toSQLint(Replace(nodeContent(rs2("str_data"), "row[" & cnt & "]/int_accrual_months", ""), ",", "."))
                    End If

                    ' A period is produced only when both the start date and the month count are
                    ' present. Otherwise the Period column stays empty.
                    If nodeContent(rs2("str_data"), "row[" & cnt & "]/time_accrual_start_date", "") <> "" And nodeContent(rs2("str_data"), "row[" & cnt & "]/int_accrual_months", "") <> "" Then
                      Dim fromDate As DateTime = DateTime.ParseExact(debitDate, "yyyy-MM-dd", Nothing)
                      ' The end is the day before the same day the given number of months later. A
                      ' start on the 1st with 3 months ends on the last day of the third month.
                      ' Both dates are written as yyMMdd joined by "-".
                      Dim untilDate As DateTime = fromDate.AddMonths(CInt(accrualMonths)).AddDays(-1)
                      ' Formatera datumen till det önskade formatet ÅÅMMDD
                      Dim fDate As String
                      Dim unDate As String
                      fDate = fromDate.ToString("yyMMdd", CultureInfo.InvariantCulture)
                      unDate = untilDate.ToString("yyMMdd", CultureInfo.InvariantCulture)
                      period = fDate & "-" & unDate
                    End If
                  Catch ex As Exception
                    Dim em As String = String.Format("Error on reading/mapping row data {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                    Log.Error(ex, em)
                    Throw
                  End Try

                  Dim valueDict8 As New Dictionary(Of Integer, String)
                  ' Resulting accounting line layout: ";2;" then account, empty Ukto, department,
                  ' product, project, quantity, amount, text, empty Vbel, period.
                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Ptyp(2)"), "2")
                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Kto"), ktoNr)
                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Text"), debeNote)
                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Proj"), project)
                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Ant"), quantity)

                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Bel"), BookedAmount)
                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Avd"), avd)
                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Prod"), prod)
                  valueDict8.Add(Array.IndexOf(invoiceFieldNames, "Period"), period)

                  Dim valueInvoiceHeaderKeyArray8() As Integer = valueDict8.Keys.ToArray
                  Array.Sort(valueInvoiceHeaderKeyArray8)
                  Dim valueInvoiceContent9 As List(Of String)
                  valueInvoiceContent9 = New List(Of String)
                  For i As Integer = 0 To invoiceFieldNames.Length - 1
                    If valueDict8.ContainsKey(i) Then
                      valueInvoiceContent9.Add(System.Web.HttpUtility.HtmlDecode(valueDict8.Item(i)))
                    Else
                      valueInvoiceContent9.Add("")
                    End If
                  Next
                  toExport.Add(String.Join(";", valueInvoiceContent9.ToArray))

                End If
              Next

              'look up payment data
              '
              invoiceFieldNames = Split("Fnr;Ptyp(3);Lnr;Namn;Co;Adr;Padr;Pg;Bg;Bankkto;Auto;Ref;Refnamn;Tel;Fax;Mobil;Email;Hemsida;Vkod;Rbkod;Bets;Badr;Swift;Belast;Kdeb", ";")


              'betalaravier finns den infon? vi tar med denna rad unde ordern genereras
              invoiceFieldNames = Split("Fnr;Ptyp(4);Dat;Ffdat;Ref;Ref2;Ref3;Ref4;Betv", ";")

              ' This repeats the status test made above. The string "3" compared with the number 3
              ' is equal, so the payment line is always written in this branch.
              If (nodeContent(rs2("str_data"), "int_status", Chr(0)) = 3) Then
                Dim valueDict11 As Dictionary(Of Integer, String)
                valueDict11 = New Dictionary(Of Integer, String)
                valueDict11.Add(Array.IndexOf(invoiceFieldNames, "Ptyp(4)"), "4")
                ' Only Ptyp and the due date (hyphens removed) are filled, giving ";4;;" followed
                ' by the due date and five more empty fields.
                valueDict11.Add(Array.IndexOf(invoiceFieldNames, "Ffdat"), Replace(nodeContent(rs2("str_data"), "str_due_date", ""), "-", ""))
                Dim varDict11 As Dictionary(Of Integer, String) = valueDict11

                Dim valueInvoiceHeaderKeyArray11() As Integer = varDict11.Keys.ToArray
                Array.Sort(valueInvoiceHeaderKeyArray11)
                Dim valueInvoiceContent99 As List(Of String)
                valueInvoiceContent99 = New List(Of String)
                For i As Integer = 0 To invoiceFieldNames.Length - 1
                  If valueDict11.ContainsKey(i) Then
                    valueInvoiceContent99.Add(System.Web.HttpUtility.HtmlDecode(valueDict11.Item(i)))
                  Else
                    valueInvoiceContent99.Add("")
                  End If
                Next

                toExport.Add(String.Join(";", valueInvoiceContent99.ToArray))

              End If

              ' Same append-then-rename sequence as the other exports. A failure is logged here
              ' and rethrown to the outer handlers.
              Try
                Using sw2 = My.Computer.FileSystem.OpenTextFileWriter(fullPath, True)
                  sw2.Write(String.Join(vbNewLine, toExport.ToArray))
                  sw2.Close()
                End Using
                System.IO.File.Move(fullPath, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fullPath), System.IO.Path.GetFileNameWithoutExtension(fullPath)) + ".txt")
              Catch ex As Exception
                Dim em As String = String.Format("Error on writing data to file {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
                Log.Error(ex, em)
                Throw
              End Try

              If rs2("int_task") = 0 Then
                intreadback = 1
              End If

              logmsg = logmsg & String.Join(vbNewLine, toExport.ToArray)

            End If

          Catch ex As Exception
            ' Logs with message, inner message and stack trace, then rethrows so the outermost
            ' Catch records the error on external_sync and supplierinvoice.
            Dim em As String = String.Format("Error in ApplyDomainKnowledge {0} - {1} - {2}", ex.Message, ex.InnerException?.Message, ex.StackTrace)
            Log.Error(ex, em)
            Throw
          End Try
        Case 4
          Log.Information("externalSynkObjectTypeSupplier")

          Try
            Dim tmpxcm As Object = rs2("str_data")
            Dim cmContent As String = $"<syncdata>{tmpxcm}</syncdata>"
            Dim xcm As XDocument = XDocument.Parse(cmContent)
          Catch ex As Exception
            'ignore
          End Try

          ' For records with int_task 0, a missing supplier number is passed to
          ' HandleBriljantError before the file is built.
          If nodeContent(rs2("str_data"), "str_number", "") = "" And rs2("int_task") = 0 Then
            'kontonr;
            HandleBriljantError("Supplier must have a suppliernumber")
          End If

          ' How is debit handled then? this is the krediorios nummernu. 
          ' How to call credit suppiler?
          'This is the main customer that we export(order)
          ' Match what  exists in the order rows ( if found on/or per order)
          'Regel 1
          'First;Fnr;Ptyp;Leverantörsnr;Namn;Coadress;Adress;Postadress;Kontonr;Kontotillval;Betvillkor;Plusgironr;Bankgironr;Bankkontonr;Avvikandebetväg;Typavleverantör;Kundnr;Landkod;Inköpföregår;Inköpiår;Kontaktperson;Telefonnr;Faxnr;Valutakod;Riksbankskod;Betalningssätt;Bankadress;Swiftadress;Belastningskod;Kostnadsdebitering;Mobiltelnr;E-mailadress;Hemsida;Språkkod;Adressrad4;OCR-kontroll;Attestansvarig;Vat-Nr
          Dim sPath As String = String.Format("supplier-{0}-{1}.temp", nodeContent(rs2("str_data"), "id", "xxx"), System.Guid.NewGuid().ToString())
          Dim fullPath As String = exportFolder & "\" & sPath
          ' The writer is opened in append mode before the lines are built and is closed
          ' explicitly after the write.
          Dim sw2 = My.Computer.FileSystem.OpenTextFileWriter(fullPath, True)

          Dim toExport As New List(Of String)

          'Regel 2
          Dim fHd As String
          ' Supplier files use the head "9;,W", three spaces, then the client number from
          ' Parameter6.
          fHd = "9;,W   " & __global__externalSyncConfig.Parameter6
          toExport.Add(fHd)

          ' 36 names, with positions 0 to 35. The output loop runs to a fixed 36, so the last
          ' field of the line is always empty. The line is "99;leverantör;" followed by 36 fields.
          Dim supplierHeaderFields() As String = Split("First;Leverantörsnr;Namn;Coadress;Adress;Postadress;Kontonr;Kontotillval;Betvillkor;Plusgironr;Bankgironr;Bankkontonr;Avvikandebetväg;Typavleverantör;Kundnr;Landkod;Inköpföregår;Inköpiår;Kontaktperson;Telefonnr;Faxnr;Valutakod;Riksbankskod;Betalningssätt;Bankadress;Swiftadress;Belastningskod;Kostnadsdebitering;Mobiltelnr;E-mail-adress;Hemsida;Språkkod;Adressrad4;OCR-kontroll;Attestansvarig;Vat-Nr", ";")
          Dim valueDict12 As New Dictionary(Of Integer, String)

          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Leverantörsnr"), nodeContent(rs2("str_data"), "str_number", ""))
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Namn"), nodeContent(rs2("str_data"), "str_name", ""))
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Bankgironr"), nodeContent(rs2("str_data"), "str_bgiro", ""))
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Plusgironr"), nodeContent(rs2("str_data"), "str_pgiro", ""))
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Telefonnr"), nodeContent(rs2("str_data"), "str_telephone", ""))
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Faxnr"), nodeContent(rs2("str_data"), "str_telephone2", ""))
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Adress"), nodeContent(rs2("str_data"), "str_mailing_address", ""))
          ' Postadress is the zip code and city joined by a space.
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Postadress"), nodeContent(rs2("str_data"), "str_zipcode", "") & " " & nodeContent(rs2("str_data"), "str_city", ""))
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Hemsida"), nodeContent(rs2("str_data"), "str_www", ""))
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "E-mail-adress"), nodeContent(rs2("str_data"), "str_email", ""))

          ' The rs2 id is written into Adressrad4.
          valueDict12.Add(Array.IndexOf(supplierHeaderFields, "Adressrad4"), rs2("id"))

          Dim valuCustomerHeaderKeyArray As Integer() = valueDict12.Keys.ToArray
          Array.Sort(valuCustomerHeaderKeyArray)

          Dim valueProjectContent1 As List(Of String) = {"99", "leverantör"}.ToList
          For i As Integer = 1 To 36
            If valueDict12.ContainsKey(i) Then
              valueProjectContent1.Add(System.Web.HttpUtility.HtmlDecode(valueDict12.Item(i)))
            Else
              valueProjectContent1.Add("")
            End If
          Next
          toExport.Add(String.Join(";", valueProjectContent1.ToArray))

          ' The whole file is written in one call: head line, then supplier line.
          sw2.Write(String.Join(vbNewLine, toExport.ToArray))
          sw2.Close()

          System.IO.File.Move(fullPath, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fullPath), System.IO.Path.GetFileNameWithoutExtension(fullPath)) + ".txt")

          If rs2("int_task") = 0 Then
            intreadback = 1
          End If

          logmsg = logmsg & String.Join(vbNewLine, toExport.ToArray)
      End Select
      Log.Information("Completed processing external_sync.id: " & id)
      ' Success path: marks the external_sync row completed and stores the exported text and the
      ' readback flag. These are parameters, so the file text needs no escaping.
      Dim ssql As String = "update external_sync set time_completed = getdate(), str_debugdata = @str_debugdata, int_readback = @int_readback where id = @id"
      query = New SqlCommand(ssql, conn3)
      query.Parameters.AddWithValue("@str_debugdata", logmsg)
      query.Parameters.AddWithValue("@int_readback", intreadback)
      query.Parameters.AddWithValue("@id", id)
      query.ExecuteNonQuery()
      If sync_debug Then Log.Information("Completed processEntry")
    Catch ex As Exception
      'error handling: log the error message.
      Log.Error(ex, "Aborted processing external_sync.id: " & id)
      ' Error path: the error text and whatever logmsg holds are saved on the external_sync row.
      ' time_completed stays unset, and nothing is rethrown to the caller.
      Try
        Dim errorSql As String = "update external_sync set str_error = @str_error, str_debugdata = @str_debugdata where id = @id"
        query = New SqlCommand(errorSql, conn3)
        ' Err.Description gives the message of the exception being handled, and ex.ToString adds
        ' its type and stack trace.
        query.Parameters.AddWithValue("@str_error", Err.Description & " - " & ex.ToString)
        query.Parameters.AddWithValue("@str_debugdata", logmsg)
        query.Parameters.AddWithValue("@id", id)
        query.ExecuteNonQuery()

        'handle errors on specific tables
        If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 2 Then
          'set exporterror on preinvoice table
          Log.Information("Setting exporterror on preinvoice with id " & rs2("int_writebackid"))
          ' Invoice failures are also recorded on the preinvoice row named by int_writebackid, cut
          ' to 255 characters.
          query = New SqlCommand("update preinvoice set str_exporterror = @str_exporterror where id = @id", conn3)
          query.Parameters.AddWithValue("@str_exporterror", Left(Err.Description, 255))
          query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
          query.ExecuteNonQuery()
        End If

        ' For supplier invoices the status is reset too. Status 2 with no document number (null or
        ' 0) becomes 1, status 3 becomes 6, and any other status stays as it was.
        If Not IsDBNull(rs2("int_writebackid")) And rs2("int_objecttype") = 3 Then
          Log.Information("Setting exporterror and status on supplierinvoice with id " & rs2("int_writebackid"))
          query = New SqlCommand("update supplierinvoice set str_exporterror = @str_exporterror, int_status = (case when int_status = " & 2 & " and isnull(int_documentno, 0) = 0 then " & 1 & " when int_status = " & 3 & " then " & 6 & " else int_status end) where id = @id", conn3)
          query.Parameters.AddWithValue("@str_exporterror", Left(Err.Description, 255))
          query.Parameters.AddWithValue("@id", rs2("int_writebackid"))
          query.ExecuteNonQuery()
        End If
      Catch e As Exception
        ' A failure while recording the error is only logged, so the method still reaches the
        ' syncStatus assignment.
        Log.Error(e, e.ToString)
      End Try
    End Try
    ' Set after both the success and the error path. It is not reached when type 0 returns early
    ' or when the folder or Parameter9 setup throws before the Try.
    syncStatus = True
  End Sub

  ' Item element of the invoice file: an article row (Posttyp 2, or 9 for build service), not the
  ' file head (6), invoice head (0) or a text row (1).
  Private Function getIndex(line As String) As Boolean
    ' Only the first field is compared, so the 9;5 separator line also counts as an item line,
    ' while the head lines ("6;...", "0;...") and text rows ("1;...") never match. Used as the
    ' FindLastIndex predicate when placing separators.
    Dim posttyp = line.Split(";"c)(0)
    Return posttyp = "2" OrElse posttyp = "9"
  End Function

End Module
