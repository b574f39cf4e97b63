/*
 * Shared status mapping for the project create and update exports. It reduces the local project
 * status to the two codes sent out: ongoing or finished.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects
{
    public abstract class ProjectExportBase
    {
        private const int STATUS_ONGOING = 1;
        private const int STATUS_FINISHED = 2;

        /// <summary>
        /// Missing or non-numeric text falls back to ongoing; for example, "abc" gives 1.
        /// </summary>
        protected int ParseStatus(string value)
        {
            if (int.TryParse(value, out var source))
            {
                return StatusOneOrStatusTwo(source);
            }

            return STATUS_ONGOING;
        }

        protected int StatusOneOrStatusTwo(int value)
        {
            // Only OkToInvoice and Approved map to finished. Every other value, including
            // ProjectFinished and unknown numbers, maps to ongoing.
            return value switch
            {
                (int)ProjectStatus.Ongoing => STATUS_ONGOING,
                (int)ProjectStatus.ProjectFinished => STATUS_ONGOING,
                (int)ProjectStatus.NotApproved => STATUS_ONGOING,

                (int)ProjectStatus.OkToInvoice => STATUS_FINISHED,
                (int)ProjectStatus.Approved => STATUS_FINISHED,
                _ => STATUS_ONGOING,
            };
        }
        
    }
}
