Namespace Dynamics.Nav.Actions.Endpoints

    Public Class NavCustomerList
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavCustomerList
        ''' DESC : Creates a new instance of a NavCustomerList object.
        ''' </summary>
        Public Sub New()

            ' MaxItemsPerPage is not set here, so it stays at the Integer default of 0.
            ResourceName = "CustomerList"

        End Sub

    End Class

End Namespace
