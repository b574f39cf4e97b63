/*
 * Names one customer and service that matched no workorder.
 */
namespace ZalsaLio.ExternalSync.Also.ImportInvoices
{
    public class WorkorderValidationError
    {
        public string Company { get; set; }
        public string ServiceName { get; set; }
    }
}
