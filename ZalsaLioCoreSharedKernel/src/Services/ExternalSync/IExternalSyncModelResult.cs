using System.Xml.Linq;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Services.ExternalSync
{
    /// <summary>
    /// One pending row of external_sync. Data holds its stored fragments under one root element.
    /// </summary>
    public interface IExternalSyncModelResult
    {
        int Id { get; }
        int? CompanyId { get; }
        ExternalSyncObjectType ObjectType { get; }
        string WriteBackId { get; }
        string UpdateId { get; }
        XDocument Data { get; }
        bool IsUpdate();
    }
}
