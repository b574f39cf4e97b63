using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    /// <summary>
    /// In ValbeTraClient, only key check-in and check-out tolerate BadRequest; the read methods
    /// throw on any non-success status.
    /// </summary>
    public interface IValbeTraClient
    {
        Task<IEnumerable<CabinetModelResult>> CabinetsAsync();

        Task<IEnumerable<CabinetKeyModelResult>> Keys(string idcab);

        Task<IEnumerable<CabinetUserModelResult>> Users(string idcab);

        Task<IEnumerable<CabinetUserModelResult>> Admins(string idcab);

        Task CheckOutKeyAsync(CheckOutKeyCommand command);

        Task CheckInKeyAsync(CheckInKeyCommand command);

        Task ReportIllegalOpening(ReportIllegalOpeningCommand command);

        Task AlcotestFail(AlcotestFailCommand command);
    }
}
