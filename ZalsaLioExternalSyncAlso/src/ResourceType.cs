/*
 * Names the kinds of sync resource, with ImportInvoices given the explicit value 223.
 */
namespace ZalsaLio.ExternalSync.Also
{
    public enum ResourceType
    {
        ImportInvoices = 223,
    }
}
