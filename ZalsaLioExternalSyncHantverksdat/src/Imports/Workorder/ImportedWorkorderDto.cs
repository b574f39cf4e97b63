/*
 * Hantverksdata order fields read by the workorder mapping; Status and Deleted together decide its
 * status.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder
{
    public class ImportedWorkorderDto : IWorkorderDto
    {
        public string OrderNumber { get; set; }
        public string Mark { get; set; }
        public int Status { get; set; }
        public int Deleted { get; set; }
    }
}
