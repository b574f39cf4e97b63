/*
 * Query model for summing hours on one workorder. The article category filter is read from the
 * config on each access and may be null.
 */
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    internal class SumArticleCategoryTimeModel : ISumArticleCategoryTimeModel
    {
        private readonly IUpdateServiceRequestConfig _config;

        public SumArticleCategoryTimeModel(int workorderId, IUpdateServiceRequestConfig config)
        {
            _config = config;
            WorkorderId = workorderId;
        }

        public int? ArticleCategory => _config.ArticleCategory;
        public int WorkorderId { get; }
    }
}
