' Holds the resource name and page size that endpoint subclasses set.
Namespace Dynamics.Nav.Actions.Endpoints

    Public Class NavEndpointBase

        Public Property ResourceName As String
        Public Property MaxItemsPerPage As Integer

    End Class

End Namespace
