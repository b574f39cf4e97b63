Namespace Dynamics.Nav.Actions.Endpoints


    Public Class NavDetailedCustomerLedgerEntries
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavDetailedCustomerLedgerEntries
        ''' DESC : Creates a new instance of a NavDetailedCustomerLedgerEntries object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            ResourceName = "DetailedCustomerLedgerEntries"
            ' Defaults to 1000 records per page unless the caller passes another size.
            MaxItemsPerPage = maxItemsPerPage

        End Sub

    End Class

End Namespace
