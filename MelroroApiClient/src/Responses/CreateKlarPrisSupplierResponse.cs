/*
 * Two change flags, plus suppliers and categories returned as plain strings rather than parsed
 * into objects.
 */
namespace Melroro.ApiClient.Responses
{
    public class CreateKlarPrisSupplierResponse
    {
        public bool HasSupplierChanges { get; set; }
        public bool HasCategoryChanges { get; set; }
        public string Suppliers { get; set; }
        public string Categories { get; set; }
    }
}
