Namespace Dynamics.Nav.Actions.Endpoints

    Public Class NavPostedSalesInvoiceLines
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavPostedSalesInvoiceLines
        ''' DESC : Creates a new instance of a NavPostedSalesInvoiceLines object.
        ''' </summary>
        Public Sub New()

            ' MaxItemsPerPage is not set here, so it stays at the Integer default of 0.
            ResourceName = "PostedSalesInvoiceLines"

        End Sub

    End Class

End Namespace
