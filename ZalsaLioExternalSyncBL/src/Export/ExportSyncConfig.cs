/*
 * Adds export settings that are read from the same config parameters as
 * AuthenticationConfiguration.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BL.Export
{
    public class ExportSyncConfig: AuthenticationConfiguration
    {
        public int? CompanyId => Config.Company;
        public string Vat =>  Config.Parameter4;
        public string NoVat =>  Config.Parameter5;
        /// <summary>
        /// PublicKey reads Parameter3, the same field the base class exposes as AadTenantId.
        /// </summary>
        public string PublicKey => Config.Parameter3;
        public string VerificationSeriesPrefix => Config.Parameter6;
		/// <summary>
		/// True only for the exact string "1". Null, "true" or " 1" all give false.
		/// </summary>
		public bool AttachmentsEnabled => Config.Parameter9=="1";

		public ExportSyncConfig(ExternalSyncConfig config) : base(config)
        {
        }
    }
}
