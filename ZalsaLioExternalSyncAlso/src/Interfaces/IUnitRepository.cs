/*
 * Declares unit lookup by name, creation and listing, where GetByName returns null when the unit
 * is absent.
 */
using System.Collections.Generic;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Melroro;

namespace ZalsaLio.ExternalSync.Also.Interfaces
{
    public interface IUnitRepository
    {
        UnitModel GetByName(string unit);
        UnitModel Add(string unit);
        IEnumerable<UnitModel> ListAll();
    }
}
