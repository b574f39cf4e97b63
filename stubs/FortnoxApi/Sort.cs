// Stand-in for the vendored Fortnox API library: sort fields and order of the connectors' Find.
namespace ZalsaLio.ExternalSync.Fortnox.APILibrary.Sort
{
    public enum Order { Ascending, Descending }

    public static class By
    {
        public enum Article { ArticleNumber }
        public enum Customer { CustomerNumber }
        public enum FinancialYear { Year, FromDate }
        public enum Invoice { CustomerNumbers }
        public enum Price { ArticleNumber }
        public enum Supplier { Name, SupplierNumber }
        public enum None { }
    }
}
