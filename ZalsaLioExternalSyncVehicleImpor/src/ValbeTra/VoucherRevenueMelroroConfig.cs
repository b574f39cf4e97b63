/*
 * Gives names to generic config slots: Parameter1 is the base URL, Parameter2 the API key, and
 * Parameter3 and Parameter4 the vehicle and salesman flags that the helper compares with "1". Each
 * read goes to the wrapped config.
 */
namespace ZalsaLio.ExternalSync.VehicleImportedVoucher.ValbeTra;

using ZalsaLio.Core.Types.__ExternalSync;

public class VoucherRevenueMelroroConfig
{
        private readonly ExternalSyncConfig _config;

        public VoucherRevenueMelroroConfig(ExternalSyncConfig config)
        {
                _config = config;
        }
        public string BaseUrl => _config.Parameter1;
        public string ApiKey => _config.Parameter2;
        public int? Company => _config.Company;
        public string CreateVehicleVoucher => _config.Parameter3;
        public string CreateSalesmanVoucher => _config.Parameter4;
}
