/*
 * Wraps an IAddWorkorderCommentModel as an IAddWorkorderCommentDto; nothing is copied, so each
 * property reads the wrapped model at the moment it is accessed and shows any later change to it.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class AddWorkorderCommentDto : IAddWorkorderCommentDto
    {
        private readonly IAddWorkorderCommentModel _model;

        public int Id { get { return _model.Id; } }
        public string Comment { get { return _model.Comment; } }
        public int? Salesman { get { return _model.Salesman; } }
        public bool SystemGenerated { get { return _model.SystemGenerated; } }

        public AddWorkorderCommentDto(IAddWorkorderCommentModel model)
        {
            _model = model;
        }
    }
}
