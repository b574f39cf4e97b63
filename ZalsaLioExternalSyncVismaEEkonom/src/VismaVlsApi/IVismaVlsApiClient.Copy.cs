/*
 * Declares a client that reads pay codes and employees and adds or deletes time records of ten
 * kinds. Each kind pairs an Add method, which takes its own request type and returns
 * TimeRecordResponseBase, with a Delete method that takes a string id and returns nothing. Both
 * reads default fetchFrom to null, so callers may omit it.
 */
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models;


namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi
{
    using System;
    using System.Collections.Generic;

    public interface IVismaVlsApiClient
    {
        IEnumerable<PaycodeModel> GetPaycodes(DateTime? fetchFrom = null);
        IEnumerable<EmployeeModel> GetEmployees(DateTime? fetchFrom = null);

        /// <summary>
        /// Every Add returns the shared TimeRecordResponseBase type, so one piece of code can take
        /// the result of any record kind.
        /// </summary>
        TimeRecordResponseBase AddTravelAndExpense(TimeRecordTravelAndExpenseRequest request);
        /// <summary>
        /// Gets only a string id and returns nothing, so a caller must already hold the id.
        /// </summary>
        void DeleteTravelAndExpense(string id);

        TimeRecordResponseBase AddOtherAdditionDeduction(TimeRecordOtherAdditionDeductionRequest request);
        void DeleteOtherAdditionDeduction(string id);

        TimeRecordResponseBase AddSickLeave(TimeRecordSickLeaveRequest request);
        void DeleteSickLeave(string id);

        TimeRecordResponseBase AddParentalLeave(TimeRecordParentalLeaveRequest request);
        void DeleteParentalLeave(string id);

        TimeRecordResponseBase AddOvertime(TimeRecordOvertimeRequest request);
        void DeleteOvertime(string id);

        TimeRecordResponseBase AddOtherAbsence(TimeRecordOtherAbsenceRequest request);
        void DeleteOtherAbsence(string id);

        TimeRecordResponseBase AddHoursWorked(TimeRecordHoursWorkedRequest request);
        void DeleteHoursWorked(string id);

        TimeRecordResponseBase AddHoliday(TimeRecordHolidayRequest request);
        void DeleteHoliday(string id);

        TimeRecordResponseBase AddCareOfSickChild(TimeRecordCareOfSickChildRequest request);
        void DeleteCareOfSickChild(string id);

        TimeRecordResponseBase AddTimeBank(TimeRecordTimeBankRequest request);
        void DeleteTimeBank(string id);
    }
}
