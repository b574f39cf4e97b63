Namespace Dynamics.Nav.Models.xml
''' <summary>
''' Project posted with PostProjectXml.
''' </summary>
Public Class ProjectList
    ''' <summary>
    ''' The root holds a single ProjectListProject, not an array, so each post carries exactly one
    ''' project.
    ''' </summary>
    Public Property Project As ProjectListProject
End Class

Public Class ProjectListProject
    Public Property No As String
    Public Property SearchDescription As String
    Public Property Description As String
    Public Property BillToCustomerNo As String
    ''' <summary>
    ''' The date members here are strings, so the code filling them decides the text format;
    ''' XmlSerializer writes them unchanged.
    ''' </summary>
    Public Property CreationDate As String
    Public Property PriceList As String
    Public Property StartingDate As String
    Public Property EndingDate As String
    Public Property Status As String
    Public Property GlobalDimension1Code As String
    Public Property CustomerProject As String
    ''' <summary>
    ''' InternalProject, FixedTurnover and FinalInvoice are Booleans and
    ''' TerminatedWithoutFinalInvoice is an Integer. These are always written, as false or 0 when
    ''' unset, while String members left Nothing are omitted.
    ''' </summary>
    Public Property InternalProject As Boolean
    Public Property GlobalDimension2Code As String
    Public Property JobPostingGroup As String
    Public Property LastDateModified As String
    Public Property BillToName As String
    Public Property BillToContact As String
    Public Property BillToAddress As String
    Public Property BillToAddress2 As String
    Public Property BillToCity As String
    Public Property BillToPostCode As String
    Public Property JobType As String
    Public Property FixedTurnover As Boolean
    ''' <summary>
    ''' ExpectedTurnover is text, not a number, so its formatting, including the decimal separator,
    ''' is up to whoever fills it.
    ''' </summary>
    Public Property ExpectedTurnover As String
    Public Property SkadelidtAddress1 As String
    Public Property HMWorkAddress As String
    Public Property HMWorkCity As String
    Public Property SkadelidtContactPerson As String
    Public Property SkadelidtEMail As String
    Public Property SkadelidtTelefonnummer As String
    Public Property Skadenummer As String
    Public Property Skadebehandler As String
    Public Property InvoiceCopyReceiver As String
    Public Property BusinessArea As String
    Public Property BusinessAreaDimension As String
    Public Property ProjectManager As String
    Public Property TerminatedWithoutFinalInvoice As Integer
    Public Property FinalInvoice As Boolean
End Class
End Namespace
