Imports System.Xml.Serialization
Namespace Dynamics.Nav.Models.xml
''' <summary>
''' Project journal lines posted with PostProjectJournalLineXml (time reports and article orders).
''' </summary>
Public Class TimeTransaction
    <XmlElement("JobJournalLine")>
    Public Property JobJournalLine As TimeTransactionJobJournalLine()
End Class

Public Class TimeTransactionJobJournalLine
    Public Property JournalTemplateName As String
    Public Property JournalBatchName As String
    Public Property JournalLineNo As Integer
    Public Property ProjectNo As String
    Public Property PostingDate As String
    Public Property DocumentNo As String
    Public Property Type As String
    Public Property No As String
    Public Property Description As String
    Public Property Quantity As String
    Public Property UnitCost As Decimal
    Public Property TotalCost As Decimal
    Public Property UnitPrice As Decimal
    Public Property TotalPrice As Decimal
    Public Property ResourceGroupNo As String
    Public Property UnitOfMeasureCode As String
    Public Property Chargeable As String
    Public Property Department_Dim1 As String
    Public Property Function_Dim2 As String
    Public Property DocumentDate As String
    Public Property ProjectTaskNo As Integer
    Public Property LineAmount As Decimal
    Public Property Description2 As String
    Public Property Additional As Boolean

    ''' <summary>
    ''' Turns the unsigned totals of a minus post negative too; TimereportMapping already signs
    ''' Quantity and LineAmount.
    ''' </summary>
    Public Sub ChangePostSign()
        TotalCost = -Math.Abs(TotalCost)
        TotalPrice = -Math.Abs(TotalPrice)
    End Sub
End Class
End Namespace
