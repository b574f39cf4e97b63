' Lists the kinds of records exported to an external sync; members take default values 0 to 8 in
' declaration order.
Namespace Dynamics.Nav.Actions
Public Enum ExportObjectType
    externalSyncObjecttypeCustomer
    externalSyncObjecttypeProject
    externalSyncObjecttypeInvoice
    externalSyncObjecttypeSupplierinvoice
    externalSynkObjectTypeSupplier
    externalSynkObjectTypeAkcsOwner
    externalSynkObjectTypeAccrual
    externalSyncObjectTypeWorkorder
    externalSyncObjectTypeTimereport
End Enum
End Namespace
