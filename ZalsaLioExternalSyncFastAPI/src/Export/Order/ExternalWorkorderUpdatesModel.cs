/*
 * Presents ExportOrderConfig as the workorder service's update query, reading company, system name
 * and fetch start from the config on each access.
 */
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.FastAPI.Export.Order;

public class ExternalWorkorderUpdatesModel : IExternalWorkorderUpdatesModel
{
    private readonly ExportOrderConfig _config;

    public ExternalWorkorderUpdatesModel(ExportOrderConfig config)
    {
        _config = config;
    }

    public int CompanyId => _config.CompanyId;
    public string ExternalSystem => _config.SystemName;
    public DateTime? FetchFrom => _config.FetchFrom;
}
