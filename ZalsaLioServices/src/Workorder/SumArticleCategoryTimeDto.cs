/*
 * Forwards an optional article category and a work order id from an ISumArticleCategoryTimeModel
 * to the ISumArticleCategoryTimeDto interface.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class SumArticleCategoryTimeDto : ISumArticleCategoryTimeDto
    {
        private readonly ISumArticleCategoryTimeModel _model;

        public SumArticleCategoryTimeDto(ISumArticleCategoryTimeModel model)
        {
            _model = model;
        }

        /// <summary>
        /// ArticleCategory is nullable while WorkorderId is not.
        /// </summary>
        public int? ArticleCategory => _model.ArticleCategory;
        public int WorkorderId => _model.WorkorderId;
    }
}
