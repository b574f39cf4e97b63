' Holds Symbrio article and invoice data for synchronisation. SymbrioArticle2 is a typed article
' record that nothing in this code fills. SymbrioArticle keeps one tab-delimited article line as a
' raw string array and reads values by column position, using a single FieldNames list shared by
' every instance. SymbrioExtInvoice.FromXml deserializes an XDocument into a SymbrioExtInvoice
' that carries Routing and InvoiceHead. This part of SymbrioInvoiceHead adds four identifiers to
' that head.
Imports System.Data.OleDb
Imports ZalsaLio.Integration
Imports ZalsaLio.Data
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports System.IO
Imports System
Imports System.Linq


Partial Public Module SymbrioIntegration
#Region "   Article Syncronisation Classes"
    ''' <summary> This Class (SymbrioArticle2) of articles based on the Symbrio article file </summary>
    Public Class SymbrioArticle2
        ''' <summary>
        ''' Properties follow the order of SymbrioArticle.FieldNames, except that this class has no
        ''' AlternativeUnitFactor. Unset Double and Integer properties stay 0, Boolean properties
        ''' stay False, and Date properties stay Date.MinValue.
        ''' </summary>
        Public Property Purchaser As String
        Public Property Supplier As String
        Public Property AgreementNo As String
        Public Property ArtcleNo As String
        Public Property BranchNo As String
        Public Property Ean As String
        Public Property ArticleName As String
        Public Property ArticleBrandName As String
        Public Property ArticlePrice As Double
        Public Property Discount As Double
        Public Property ArtcleNetPrice As Double
        Public Property Ediscount As Double
        Public Property Discount2 As Double
        Public Property Discount3 As Double
        Public Property Discount4 As Double
        Public Property Discount5 As Double
        Public Property Discount6 As Double
        Public Property AssortedArticle As Boolean
        Public Property Assortment As String
        Public Property ClassifiedArticle As Boolean
        Public Property SalesUnitMeasurement As String
        Public Property PackageMeasurement As String
        Public Property MinimalQuantity As Double
        Public Property TechnicalDescription As String
        Public Property StoredArticle As Boolean
        Public Property InStockQuantity As Double
        Public Property BranchCode As String
        Public Property OriginCategoryCode As String
        Public Property Url As String
        Public Property Url2 As String
        Public Property Url3 As String
        Public Property Currency As String
        Public Property BonusArtcle As Boolean
        Public Property StatGroupNo1 As String
        Public Property StatGroupNo2 As String
        Public Property AlternativeUnitMeasurement As String
        Public Property Xreference As String
        Public Property RebateGroupNo As String
        Public Property AccoutRef1 As String
        Public Property LeadTime As Integer
        Public Property PriceValidTo As Date
        Public Property ImageFile As String
        ''' <summary>
        ''' Each ScaleNQuantity is paired with the ScaleNNetPrice that follows it, giving four
        ''' quantity and price pairs.
        ''' </summary>
        Public Property Scale1Quantity As Double
        Public Property Scale1NetPrice As Double
        Public Property Scale2Quantity As Double
        Public Property Scale2NetPrice As Double
        Public Property Scale3Quantity As Double
        Public Property Scale3NetPrice As Double
        Public Property Scale4Quantity As Double
        Public Property Scale4NetPrice As Double
        Public Property ArticleNameSynonyms As String
        Public Property SecuritySheet As String
        Public Property ReplacementArticleNo As String
        Public Property ExpiryDate As Date
        Public Property AlternativeArticleNo As String
        Public Property OtherPrice1 As Double
        Public Property OtherPrice2 As Double

    End Class


    ''' <summary> This Class (SymbrioArticle) of articles based on the Symbrio article file </summary>
    Public Class SymbrioArticle
        ''' <summary>
        ''' The position of a name in this array is the column index it reads in FieldDataArray. The
        ''' array has 60 entries, so a line must split into exactly 60 tab-separated values, which
        ''' means 59 tabs. Because the property is Shared, any change to it affects every
        ''' SymbrioArticle instance, including ones already built.
        ''' </summary>
        Public Shared Property FieldNames As String() = {"Purchaser", "Supplier", "AgreementNo", "ArticleNo",
                                                          "BranchNo", "Ean", "ArticleName", "ArticleBrandName", "ArticlePrice", "Discount",
                                                          "ArticleNetPrice", "Ediscount", "Discount2", "Discount3", "Discount4", "Discount5",
                                                          "Discount6", "AssortedArticle", "Assortment", "ClassifiedArticle", "SalesUnitMeasurement",
                                                          "PackageMeasurement", "MinimalQuantity", "TechnicalDescription", "StoredArticle",
                                                          "InStockQuantity", "BranchCode", "OriginCategoryCode", "Url", "Url2", "Url3",
                                                          "Currency", "BonusArtcle", "StatGroupNo1", "StatGroupNo2", "AlternativeUnitFactor",
                                                          "AlternativeUnitMeasurement", "Xreference", "RebateGroupNo", "AccoutRef1", "LeadTime",
                                                          "PriceValidTo", "ImageFile", "Scale1Quantity", "Scale1NetPrice", "Scale2Quantity",
                                                          "Scale2NetPrice", "Scale3Quantity", "Scale3NetPrice", "Scale4Quantity", "Scale4NetPrice",
                                                          "ArticleNameSynonyms", "SecuritySheet", "ReplacementArticleNo", "ExpiryDate",
                                                          "AlternativeArticleNo", "OtherPrice1", "OtherPrice2", "", ""}

        ''' <summary>
        ''' Raw column values in file order. Field reads this array by index, so it must have the
        ''' same length as FieldNames. The parameterless constructor leaves it Nothing until it is
        ''' assigned.
        ''' </summary>
        Public Property FieldDataArray As String()

        ''' <summary> New instance of the Symbrio Article class </summary>
        Public Sub New()
        End Sub

        ''' <summary> New instance of the Symbrio Article class </summary>
        ''' <param name="articleLine">Tab-delimited single line of text from a Symbrio article file</param>
        Public Sub New(ByVal articleLine As String)
            ' Split keeps empty columns, so N tabs always give N+1 values. For example,
            ' "A<tab><tab>C" gives three values, and the middle one is empty.
            Dim fieldArray As String() = articleLine.Split(vbTab)
            ' With the default 60 names this branch does not run. It runs only if FieldNames has
            ' been set to Nothing or to an empty array. It then builds names from this line, so a
            ' 3-column line gives Field0, Field1 and Field2. Because FieldNames is shared, every
            ' later line must also have 3 columns, or the check below throws.
            If IsNothing(FieldNames) OrElse FieldNames.Count() = 0 Then
                'Try evaluating field names based on line. Note that this should NOT be done and can cause corrupt
                'variables in certain cases. We still check to see that the field count matches the number of field names.
                FieldNames = Enumerable.Range(0, fieldArray.Count()).Select(Function(i) String.Format("Field{0}", i)).ToArray()
            End If
            ' A column count that does not match throws before FieldDataArray is assigned, so no
            ' half-filled article is produced.
            If fieldArray.Count() <> FieldNames.Count() Then
                Throw New Exception("Number of field names must match the number of field data points")
            End If
            ' Keeps the split array itself, without copying or converting it. Every value stays a
            ' string, and callers parse numbers and dates themselves.
            FieldDataArray = fieldArray
        End Sub

        ''' <summary> Field function to return the value of the field for the given field name </summary>
        ''' <param name="fieldName">Name of the value field to retrieve</param>
        ''' <returns>Field value associated with the given field name</returns>
        Public Function Field(ByVal fieldName As String) As String
            ' The match is case-sensitive, so "articleNo" is rejected even though "ArticleNo"
            ' exists.
            If Not FieldNames.Contains(fieldName) Then
                Throw New Exception("Object does not contain the field " & fieldName)
            End If
            ' IndexOf returns the first matching position. If a name appears more than once, the
            ' earliest column wins.
            Dim fieldIndex = Array.IndexOf(FieldNames, fieldName)
            ' The index fits only while FieldDataArray has the same length as FieldNames. The line
            ' constructor ensures this when the object is built, but not after FieldNames is
            ' changed.
            Return FieldDataArray(fieldIndex)
        End Function
    End Class
#End Region
#Region "   Invoice Syncronisation Classes"
    ''' <summary>
    ''' Root object of an external invoice document. Routing and InvoiceHead are filled only by
    ''' deserialization in FromXml.
    ''' </summary>
    Public Class SymbrioExtInvoice
        ''' <summary>
        ''' Reads the document through an XmlReader and deserializes it with the serializer
        ''' CreateSerializer returns for the given schema namespace, this type and the root name
        ''' "SymbrioExtInvoice".
        ''' </summary>
        Public Shared Function FromXml(xDoc As XDocument) As SymbrioExtInvoice
            Dim ns As New XmlSerializerNamespaces()
            ns.Add("ns0", "http://www.symbrio.com/schemas/symbriomainprojectin20133")
            Dim documentReader = xDoc.CreateReader()


            ' This fallback is what the method returns when deserialization throws. The exception
            ' is caught and discarded, so the caller gets an object whose Routing and InvoiceHead
            ' are Nothing. Callers should test for that instead of expecting an exception.
            Dim invoiceFile As New SymbrioExtInvoice
            Try
                invoiceFile = CreateSerializer("http://www.symbrio.com/schemas/symbrioextinvoiceOut_ver20151",
                                                          GetType(SymbrioExtInvoice), "SymbrioExtInvoice").
                                                          Deserialize(documentReader)

            Catch ex As Exception

            End Try
            Return invoiceFile
        End Function
        ''' <summary>
        ''' Stays Nothing if FromXml failed to deserialize.
        ''' </summary>
        Public Property Routing As SymbrioRouting
        Public Property InvoiceHead As SymbrioInvoiceHead
    End Class

    Partial Public Class SymbrioInvoiceHead
        ''' <summary>
        ''' Only these four string properties are compiled from this part of the partial class.
        ''' Everything inside the #If False block below is excluded from the build.
        ''' </summary>
        Public Property SupplierInvoiceNo As String
        Public Property InvoiceId As String
        Public Property InvoiceType As String
        Public Property InvoiceStatus As String
#If False Then ' repeats SymbrioInvoiceHead of SymbrioIntegration.InvoiceEdiClasses.vb
        Public Property InvoiceDate As Date
        Public Property ArrivalDate As Date
        Public Property InvoiceDueDate As Date
        Public Property TotalSum As Double
        Public Property VatSum As Double
        Public Property NetSum As Double
        Public Property NetAjustment As Double
        Public Property Currency As String
        Public Property PaymentReference As String
        Public Property AccountHolder1 As String
        Public Property AccountHolder2 As String
        Public Property PurchaserCompanyCode As String
        Public Property PurchaserCompanyName As String
        Public Property PurchaserIdentification As String
        Public Property PurchaserDivisionCode As String
        Public Property PurchaserAddress As String
        Public Property PurchaserPostalCode As String
        Public Property PurchaserCity As String
        Public Property PurchaserCountry As String
        Public Property SupplierIdentification As String
        Public Property SupplierCompanyName As String
        Public Property SupplierAddress As String
        Public Property SupplierPostalCode As String
        Public Property SupplierCity As String
        Public Property SupplierCountry As String
        Public Property DeliveryReceiver As String
        Public Property DeliveryAddress As String
        Public Property DeliveryPostalCode As String
        Public Property DelivetCity As String
        Public Property DeliveryCountry As String
        Public Property PurchaserReference As String
        Public Property SupplierNote As String
        Public Property InvoiceSourse As String
        Public Property OrderHeadId As String
        Public Property SupplierOrderNo As String
        Public Property SupplierDeliveryNoteNo As String
        Public Property OrderType As String
        Public Property WorkorderNo As String
        Public Property InvoiceLineList As List(Of SymbrioInvoicLine)
#End If
    End Class

#End Region
End Module
