Namespace SupplierInvoice.NER
''' <summary>
''' The named-entity training (Data), model (Model) and extraction (Invoice) that parseDetails
''' drives. The tree holds none of their logic, only these calls: they keep their inputs, train
''' nothing and recover no attributes, so parseDetails goes on with its own results.
''' </summary>
Public Class Data
    Public Property reprocessOcr As Boolean
    Public Property domainDataDict As Dictionary(Of String, String)
    ''' <summary>
    ''' texts_Training starts as an empty dictionary, while domainDataDict has no initialiser and
    ''' starts as Nothing until a caller sets it.
    ''' </summary>
    Public Property texts_Training As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Nothing is stored from the arguments, so the delegates and connection string passed in have
    ''' no effect on the instance.
    ''' </summary>
    Public Sub New(runModel As Boolean, dsn As String, toSQLint As Func(Of Object, Integer), toSQLstr As Func(Of Object, String), log As Action(Of String))
    End Sub

    ''' <summary>
    ''' Returns the object it is given, unchanged and not copied, so a caller gets its own text
    ''' back.
    ''' </summary>
    Public Shared Function preProcessOCRData(text As Object) As Object
        Return text
    End Function

    Public Sub Run(supplierNumber As String)
    End Sub

    Public Sub CreateTrainingAndTestData(n As Integer, supplierNumber As String)
    End Sub
End Class

Public Class Model
    ''' <summary>
    ''' Both per-supplier dictionaries start empty, and neither the constructor nor Update adds an
    ''' entry.
    ''' </summary>
    Public Property modelBySupplier As New Dictionary(Of String, Object)
    Public Property indexBySupplier As New Dictionary(Of String, Object)

    Public Sub New(invoiceIds As IEnumerable(Of Integer), a As Boolean, b As Boolean, c As Boolean, dsn As String, toSQLint As Func(Of Object, Integer), toSQLstr As Func(Of Object, String),
                   moneyToDecimal As Func(Of Object, Decimal), numbers As Func(Of Object, String), validDate As Func(Of Object, Boolean), luhn10 As Func(Of Object, Boolean), log As Action(Of String), logNoNewline As Action(Of String))
    End Sub

    Public Sub Update(supplierNumber As String)
    End Sub
End Class

Public Class Invoice
    Public Property InvoiceId As Integer
    ''' <summary>
    ''' debugData and RecoveredAttributes start empty and InvoiceId starts at 0; none of the members
    ''' here changes them.
    ''' </summary>
    Public Property debugData As New Text.StringBuilder
    Public Property RecoveredAttributes As New Dictionary(Of String, String)

    Public Sub New(text As String, dsn As String, toSQLint As Func(Of Object, Integer), toSQLstr As Func(Of Object, String), log As Action(Of String), logNoNewline As Action(Of String),
                   moneyToDecimal As Func(Of Object, Decimal), numbers As Func(Of Object, String), validDate As Func(Of Object, Boolean), luhn10 As Func(Of Object, Boolean), debug As Boolean)
    End Sub

    ''' <summary>
    ''' Takes the model and supplier number and returns with the instance unchanged.
    ''' </summary>
    Public Sub ProcessBySupplier(model As Model, supplierNumber As String)
    End Sub
End Class
End Namespace
