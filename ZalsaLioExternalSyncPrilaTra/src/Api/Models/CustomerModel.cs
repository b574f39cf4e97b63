/*
 * Customer record read from PrilaTra; ImportCustomersSync skips records whose CustomerNumber is
 * blank.
 */
namespace ZalsaLio.ExternalSync.PrilaTra.Api.Models
{
    public class CustomerModel
    {
        public string CustomerNumber { get; set; }
        public string OrganizationName { get; set; }
        public string OrganizationNumber { get; set; }
    }
}
