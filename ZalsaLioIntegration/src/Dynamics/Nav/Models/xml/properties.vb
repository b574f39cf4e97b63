Namespace Dynamics.Nav.Models.xml
''' <summary>
''' OData-style record (d:* fields) built by Export's XDocument overloads; typed fields carry m:type.
''' </summary>
Public Class properties
    ''' <summary>
    ''' Plain String fields take the element text as it stands; only the ten fields typed with
    ''' NavValue subclasses also keep a type text beside a converted value.
    ''' </summary>
    Public Property No As String
    Public Property Search_Description As String
    Public Property Description As String
    Public Property Bill_to_Customer_No As String
    ''' <summary>
    ''' Each wrapper class has the same name as the property it types and only fixes T, so these
    ''' fields differ from the String ones only by holding a typed Value.
    ''' </summary>
    Public Property Creation_Date As Creation_Date
    Public Property Price_List As String
    Public Property Starting_Date As Starting_Date
    Public Property Ending_Date As Ending_Date
    Public Property Status As String
    Public Property Global_Dimension_1_Code As String
    Public Property Customer_Prospect As String
    Public Property Internal_Project As Internal_Project
    Public Property Global_Dimension_2_Code As String
    Public Property Job_Posting_Group As String
    Public Property Last_Date_Modified As Last_Date_Modified
    Public Property Bill_to_Name As String
    Public Property Bill_to_Address As String
    Public Property Bill_to_Address_2 As String
    Public Property Bill_to_City As String
    Public Property Bill_to_Post_Code As String
    Public Property Job_Type As String
    Public Property Fixed_Turnover As Fixed_Turnover
    Public Property Expected_Turnover As Expected_Turnover
    Public Property Skadelidt_Address_1 As String
    Public Property HM_Work_Address As String
    Public Property HM_Work_City As String
    Public Property Skadelidt_Contact_Person As String
    Public Property Skadelidt_E_Mail As String
    Public Property Skadelidt_Telefonnummer As String
    Public Property Skadenummer As String
    Public Property Skadebehandler As String
    Public Property Invoice_Receiver As String
    Public Property BusinessArea As String
    Public Property Project_Manager As String
    Public Property Document_Date As Document_Date
    Public Property Buy_from_Vendor_Name As String
    ''' <summary>
    ''' Amount and Amount_Including_VAT hold Decimal, so sums keep exact hundredths instead of
    ''' picking up binary Double rounding.
    ''' </summary>
    Public Property Amount As Amount
    Public Property Vendor_Invoice_No As String
    Public Property Amount_Including_VAT As Amount_Including_VAT
    Public Property Document_Type As String
    Public Property Job_No As String
    Public Property Job_Task_No As String
End Class

''' <summary>
''' Generic base of the wrappers: type holds the text kept alongside the value, and Value holds that
''' value converted to T, which the subclasses below set to Date, Boolean or Decimal.
''' </summary>
Public Class NavValue(Of T)
    Public Property type As String
    Public Property Value As T
End Class

''' <summary>
''' Five Date wrappers follow, one for each date field of properties.
''' </summary>
Public Class Creation_Date
    Inherits NavValue(Of Date)
End Class

Public Class Starting_Date
    Inherits NavValue(Of Date)
End Class

Public Class Ending_Date
    Inherits NavValue(Of Date)
End Class

Public Class Last_Date_Modified
    Inherits NavValue(Of Date)
End Class

Public Class Document_Date
    Inherits NavValue(Of Date)
End Class

''' <summary>
''' Internal_Project and Fixed_Turnover are yes/no flags held as Boolean.
''' </summary>
Public Class Internal_Project
    Inherits NavValue(Of Boolean)
End Class

Public Class Fixed_Turnover
    Inherits NavValue(Of Boolean)
End Class

''' <summary>
''' Expected_Turnover and both amounts are Decimal wrappers.
''' </summary>
Public Class Expected_Turnover
    Inherits NavValue(Of Decimal)
End Class

Public Class Amount
    Inherits NavValue(Of Decimal)
End Class

Public Class Amount_Including_VAT
    Inherits NavValue(Of Decimal)
End Class
End Namespace
