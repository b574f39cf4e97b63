/*
 * Adapts an IAddExternalWorkorderCommentModel to the IAddExternalWorkorderCommentDto interface by
 * forwarding every read to the wrapped model, with no values copied at construction.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types;

namespace ZalsaLio.Services.Workorder
{
    public class AddeExternalWorkorderCommentModel : IAddExternalWorkorderCommentDto
    {
        private readonly IAddExternalWorkorderCommentModel _model;
        public string ExternalSystem { get { return _model.ExternalSystem; } }
        public string ExternalReference { get { return _model.ExternalReference; } }
        public string Comment { get { return _model.Comment; } }
        /// <summary>
        /// The model's SalesmanId surfaces here under the name Salesman, the only property whose
        /// name differs from its source.
        /// </summary>
        public int? Salesman { get { return _model.SalesmanId; } }
        public bool SystemGenerated { get { return _model.SystemGenerated; } }

        public AddeExternalWorkorderCommentModel(IAddExternalWorkorderCommentModel model)
        {
            _model = model;
        }
    }
}
