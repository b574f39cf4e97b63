Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints

    Public Class NavJobProjectList
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavJobProjectList
        ''' DESC : Creates a new instance of a NavJobProjectList object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            ResourceName = "JobProjectList"
            MaxItemsPerPage = maxItemsPerPage

        End Sub

        ''' <summary>
        ''' NAME : MapToImportedProject
        ''' DESC : Maps to an imported_project. 
        ''' </summary>
        ''' <param name="int_company"></param>
        ''' <param name="properties"></param>
        ''' <returns></returns>
        Public Function MapToImportedProject(ByVal int_company As Integer, ByVal properties As Models.Content) As imported_project

            ' Ending_Date is blanked only when its text equals Date.MinValue formatted in the
            ' current culture. Any other form is kept and cut to 10 characters. Blocked must be
            ' exactly one space to count as open; any other value, including an empty one, gives
            ' int_closed 1.
            Return New imported_project() With {
                .int_company = int_company,
                .str_code_of_project = properties.Item("No"),
                .str_name = properties.Item("Description"),
                .str_date_of_beginning = Left(properties.Item("Starting_Date"), 10),
                .str_date_of_end = Left(IIf(properties.Item("Ending_Date") = Date.MinValue.ToString, "", properties.Item("Ending_Date")), 10),
                .str_responsible_of_project = properties.Item("Person_Responsible"),
                .str_customer_number = properties.Item("Bill_to_Customer_No"),
                .str_customer_name = properties.Item("Bill_to_Name"),
                .str_customer_order_number = properties.Item("External_Project_No"),
                .str_customer_reference_name = "", ' No longer exist in nav interface
                .str_telephone = properties.Item("Prescriber_Phone_No"),
                .int_closed = IIf(properties.Item("Blocked") = " ", 0, 1)
            }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntryInDb
        ''' DESC : Sets the data from the Nav object on the EntityInDb (imported_project).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="importedProject">EntityInDb that is in local database.</param>
        Public Sub SetDataOnEntryInDb(ByVal properties As Models.Content, ByVal importedProject As imported_project)

            ' Every field except company and project code is rewritten, and
            ' str_customer_reference_name is cleared on each call.
            importedProject.str_name = properties.Item("Description")
            importedProject.str_date_of_beginning = Left(properties.Item("Starting_Date"), 10)
            ' The same blanking rule applies as on create, so an unchanged record yields the same
            ' end date text.
            importedProject.str_date_of_end = Left(IIf(properties.Item("Ending_Date") = Date.MinValue.ToString, "", properties.Item("Ending_Date")), 10)
            importedProject.str_responsible_of_project = properties.Item("Person_Responsible")
            importedProject.str_customer_number = properties.Item("Bill_to_Customer_No")
            importedProject.str_customer_name = properties.Item("Bill_to_Name")
            importedProject.str_customer_order_number = properties.Item("External_Project_No")
            importedProject.str_customer_reference_name = "" ' No longer exist in nav interface
            importedProject.str_telephone = properties.Item("Prescriber_Phone_No")
            ' Same rule as on create: only a single space leaves the project open.
            importedProject.int_closed = IIf(properties.Item("Blocked") = " ", 0, 1)

        End Sub

    End Class

End Namespace
