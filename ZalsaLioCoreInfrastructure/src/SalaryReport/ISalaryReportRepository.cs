namespace ZalsaLio.Core.Infrastructure.SalaryReport
{
    /// <summary>
    /// Interface that describes methods that interacts with the backend regarding SalaryReport
    /// </summary>
    public interface ISalaryReportRepository
    {
        /// <summary>
        /// Gets salaryreport by id
        /// </summary>
        /// <param name="id"></param>
        /// <returns>Model about the salaryreport</returns>
        SalaryReportModel GetById(int id);

        /// <summary>
        /// Sets the status of the salaryreport
        /// </summary>
        /// <param name="id"></param>
        /// <param name="status"></param>
        void SetStatus(int id, SalaryReportStatus status);
    }

    /// <summary>
    /// Status in SalaryReport
    /// </summary>
    public enum SalaryReportStatus
    {
        /// <summary>
        /// Started
        /// </summary>
        Started = 0,
        
        /// <summary>
        /// Submitted
        /// </summary>
        Submitted = 1,
        
        /// <summary>
        /// Certified
        /// </summary>
        Certified = 2,
        
        /// <summary>
        /// Paid
        /// </summary>
        Paid = 3,

        /// <summary>
        /// Failed
        /// </summary>
        Failed = 4,

        /// <summary>
        /// Waiting
        /// </summary>
        Waiting = 5,

        /// <summary>
        /// Exported
        /// </summary>
        Exported = 6,
        
        /// <summary>
        /// Processed
        /// </summary>
        Processed = 7,
    }
}
