/*
 * Adapts ExportConfig to the query for updated external workorders: company, system name and
 * FetchFrom are read from the config each time they are accessed.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.Planon.Export.Workorder
{
    public class GetModifiedWorkordersModel : IExternalWorkorderUpdatesModel
    {
        private readonly ExportConfig _config;

        public GetModifiedWorkordersModel(ExportConfig config)
        {
            _config = config;
        }
        
        public int CompanyId => _config.CompanyId;  
        public string ExternalSystem => _config.SystemName;
        
        public DateTime? FetchFrom => _config.FetchFrom;
    }
}
