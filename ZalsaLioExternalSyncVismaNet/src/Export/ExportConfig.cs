using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Export
{
    public class ExportConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;
        
        public ExportConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }
        /// <summary>
        /// This can be null when no company is set on the sync config.
        /// </summary>
        public int? Company => _config.Company;

        /// <summary>
        /// Parameter9
        /// </summary>
        public PaymentMethodConfiguration PaymentMethodConfiguration => new PaymentMethodConfiguration(_config.Parameter9);

        /// <summary>
        /// Parameter10 - Projektsegmentkod (SegmentId)
        /// </summary>
        public int? ProjectNumberSegmentId => ParseSegmentId(_config.Parameter10);

        /// <summary>
        /// Parameter11 - Resultatenhetssegmentkod (SegmentId)
        /// </summary>
        public int? ProfitCenterSegmentId => ParseSegmentId(_config.Parameter11);

        /// <summary>
        /// Parameter12 - ProjectTask/Workorderkunvariabel (SegmentId)
        /// </summary>
        public int? WorkorderSegmentId => ParseSegmentId(_config.Parameter12);
    
        /// <summary>
        /// Parameter13 - Kontorssegmentkod (SegmentId)
        /// </summary>
        public int? OfficeSegmentId => ParseSegmentId(_config.Parameter13);

        /// <summary>
        /// Parameter14 - Projektsegmentkod (SegmentId)
        /// </summary>
        public int? Project1SegmentId => ParseSegmentId(_config.Parameter14);

        /// <summary>
        /// Parameter15 - Blocksegmentkod (SegmentId)
        /// </summary>
        public int? Project1ParentSegmentId => ParseSegmentId(_config.Parameter15);

        /// <summary>
        /// Parameter20
        /// Indikerar metoden för skapande av verifikat.
        /// </summary>
        public bool CreateVerificationOnFinalized => _config.Parameter20 == "1";

        /// <summary>
        /// Parameter5
        /// Erbjud support för FJKOD under motpartsregister.
        /// </summary>
        public bool EnableFjkodSupport => _config.Parameter5 == "1";
        
        /// <summary>
        /// Parameter6
        /// Projektet skall inaktiveras vid fakturering
        /// </summary>
        public bool ProjectInactiveWhenBilling => _config.Parameter6 == "1";

        /// <summary>
        /// Parameter16
        /// Kundklass som används som defaultvärde vid export
        /// Valt värde skickas med endast om kund inte har något värde vid export
        /// </summary>
        public string DefaultCustomerClass
        {
            get
            {
                // A whitespace-only value passes this check and trims to "". The property never
                // returns null.
                if (!string.IsNullOrEmpty(_config.Parameter16))
                {
                    return _config.Parameter16.Trim();
                }

                return "";
            }
        }

        /// <summary>
        /// Parameter17
        /// Ska leverantörsfaktura skapad i Melroro skickas till Visma.net direkt efter export?
        /// </summary>
        public bool SendSupplierInvoiceOnArrival => _config.Parameter17?.Trim() == "1";

        /// <summary>
        /// Empty, non-numeric or "0" all give null, so 0 means the segment is not used. For
        /// example, "7" gives 7.
        /// </summary>
        private static int? ParseSegmentId(string parameter)
        {
            if (int.TryParse(parameter, out var segmentId) && segmentId != 0)
            {
                return segmentId;
            }

            return null;
        }
    }
}
