/*
 * Adapts an imported profit centre model to IImportedProfitCentreDto, forwarding every value
 * unchanged each time it is read.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedProfitCentre;
using ZalsaLio.Core.Services.ImportedProfitCentre;

namespace ZalsaLio.Services.ImportedProfitCentre
{
    public class ImportedProfitCentreDto : IImportedProfitCentreDto
    {
        private readonly IImportedProfitCenterModel _model;

        public int? Company
        {
            get { return _model.Company; }
        }

        public string Code
        {
            get { return _model.Code; }
        }

        public string Name
        {
            get { return _model.Name; }
        }

        /// <summary>
        /// Inactive is a bool? here, whereas ImportedCustomerDto carries its Inactive as int?; each
        /// DTO passes on the type its model uses.
        /// </summary>
        public bool? Inactive
        {
            get { return _model.Inactive; }
        }

        public Guid? Guid
        {
            get { return _model.Guid; }
        }

        public int? NoDelete
        {
            get { return _model.NoDelete; }
        }

        public ImportedProfitCentreDto(IImportedProfitCenterModel model)
        {
            _model = model;
        }
    }
}
