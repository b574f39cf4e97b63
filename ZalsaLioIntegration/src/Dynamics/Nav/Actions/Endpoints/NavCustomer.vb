Namespace Dynamics.Nav.Actions.Endpoints


    Public Class NavCustomer
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavCustomer
        ''' DESC : Creates a new instance of a NavCustomer object.
        ''' </summary>
        Public Sub New()

            ' MaxItemsPerPage is not set here, so it stays at the Integer default of 0.
            ResourceName = "Customer"

        End Sub

    End Class

End Namespace
