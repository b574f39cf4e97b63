/*
 * Contract for merging PDF byte arrays and counting pages in a named document.
 */
using System.Collections.Generic;

namespace Melroro.Tools.Pdf.AutoMerge
{
    public interface IPdfPageMerger
    {
        byte[] Merge(IEnumerable<byte[]> group);
        int GetPageCount(MergeDocument mergeDocument);
    }
}
