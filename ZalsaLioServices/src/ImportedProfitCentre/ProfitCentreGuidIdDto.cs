/*
 * Carries the company id and profit centre number that ImportedProfitCenterService.GetGuidId hands
 * to the repository, reading both from the wrapped model whenever they are accessed.
 */
using ZalsaLio.Core.Infrastructure.ImportedProfitCentre;
using ZalsaLio.Core.Services.ImportedProfitCentre;

namespace ZalsaLio.Services.ImportedProfitCentre
{
    public class ProfitCentreGuidIdDto : IProfitCentreGuidIdDto
    {
        private readonly IProfitCentreGuidIdModel _model;

        public int CompanyId { get { return _model.CompanyId; } }

        public string ProfitCentreNumber {  get { return _model.ProfitCentreNumber; } }

        public ProfitCentreGuidIdDto(IProfitCentreGuidIdModel model)
        {
            _model = model;
        }
    }
}
