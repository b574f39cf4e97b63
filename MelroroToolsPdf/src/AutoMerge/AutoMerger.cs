/*
 * Walks the documents once, adding each to a running group while tracking the group's byte size
 * and page count. When the next document would break a limit, the group is merged and a new one is
 * started. Each merged file is named by the prefix and a running number.
 */
using System.Collections.Generic;
using System.Linq;

namespace Melroro.Tools.Pdf.AutoMerge
{
    /// <summary>
    /// Merges documents in the order given into as few files as the config's limits allow. A
    /// document that alone exceeds a limit gets a file of its own.
    /// </summary>
    public class AutoMerger
    {
        private readonly IPdfPageMerger _merger;
        private readonly AutoMergerConfig _config;

        public AutoMerger(IPdfPageMerger merger, AutoMergerConfig config)
        {
            _merger = merger;
            _config = config;
        }

        public IEnumerable<MergeDocument> AutoMerge(List<MergeDocument> documents)
        {
            var result = new List<MergeDocument>();
            var group = new List<MergeDocument>();
            long size = 0;
            var pages = 0;
            foreach (var document in documents)
            {
                // The page count is taken before the limit test, so it is known for the document
                // that may open a new group.
                var documentPages = _merger.GetPageCount(document);
                // The group.Count > 0 check means the first document of a group is always taken,
                // even if it alone exceeds a limit. E.g. MaxPageSize 2 and documents of 1, 2 and 3
                // pages give the groups [1], [2] and [3].
                if (group.Count > 0 && (group.Count >= _config.MaxDocuments
                    || size + document.Data.Length > _config.MaxFileSizeBytes
                    || pages + documentPages > _config.MaxPageSize))
                {
                    // result.Count + 1 numbers the files from 1, in order.
                    result.Add(Merge(group, result.Count + 1));
                    group.Clear();
                    size = 0;
                    pages = 0;
                }
                group.Add(document);
                size += document.Data.Length;
                pages += documentPages;
            }
            // Flushes the last group. An empty input gives an empty result.
            if (group.Count > 0)
                result.Add(Merge(group, result.Count + 1));
            return result;
        }

        /// <summary>
        /// Only the data is merged; the names of the input documents are dropped.
        /// </summary>
        private MergeDocument Merge(List<MergeDocument> group, int number)
        {
            return new MergeDocument
            {
                Name = _config.MergeNamePrefix + number,
                Data = _merger.Merge(group.Select(x => x.Data).ToList())
            };
        }
    }
}
