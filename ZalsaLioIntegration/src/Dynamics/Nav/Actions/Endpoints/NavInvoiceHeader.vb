Namespace Dynamics.Nav.Actions.Endpoints

    Public Class NavInvoiceHeader
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavInvoiceHeader
        ''' DESC : Creates a new instance of a NavInvoiceHeader object.
        ''' </summary>
        Public Sub New()

            ' MaxItemsPerPage is not set here, so it stays at 0.
            ResourceName = "SalesInvoiceHeader"

        End Sub

    End Class

End Namespace
