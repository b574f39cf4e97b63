namespace ZalsaLio.ExternalSync.BriljantAsp;

/// <summary>
/// Resource types (int_resourcetype) of the Briljant ASP imports; the number is Enums.ExternalSyncType's
/// ImportBriljantASPSupplierinvoice, the case the VB handler (TorraNor MelroroBriljantASP) runs for supplier invoices.
/// </summary>
public enum ImportResourceType
{
    BriljantAspSupplierInvoice = 229,
}
