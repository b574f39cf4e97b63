Namespace DeDu.Models
''' <summary>
''' A DeDu task (work order case) as DeDuIntegration fills it; sent as XML by Requests.TaskAsync.
''' Members left Nothing are left out of the XML.
''' </summary>
Public Class DeDuTask
    Public Property OrderNumber As String
    Public Property Comment As String
    Public Property CommentType As String
    Public Property SendTaskMail As Integer
    Public Property Description As String
    Public Property TaskSubCategory As TaskSubCategory
    Public Property TaskPriority As TaskPriority
    Public Property Profession As Profession
    Public Property [Structure] As [Structure]
    Public Property ReportedBy As User
End Class

Public Class TaskSubCategory
    Public Property Id As Integer
End Class

Public Class TaskPriority
    Public Property Id As Integer
End Class

Public Class Profession
    Public Property Id As String
End Class

Public Class [Structure]
    Public Property DestinationId As String
End Class

Public Class User
    Public Property Name As String
    Public Property Phone As String
    Public Property Email As String
End Class
End Namespace
