Namespace Dynamics.Nav.Actions.Endpoints

    Public Class NavPostedSalesCrMemoLines
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavPostedSalesCrMemoLines
        ''' DESC : Creates a new instance of a NavPostedSalesCrMemoLines object.
        ''' </summary>
        Public Sub New()

            ' MaxItemsPerPage is not set here, so it stays at the Integer default of 0.
            Me.ResourceName = "PostedSalesCrMemoLines"

        End Sub

    End Class

End Namespace
