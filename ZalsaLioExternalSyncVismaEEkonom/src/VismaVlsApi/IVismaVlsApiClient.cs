/*
 * Contract for the payroll API client. Two list reads take an optional change date. The other
 * methods come in Add and Delete pairs, one pair for each kind of time record. Each Add posts a
 * typed request and returns a reply holding an Id. Each Delete takes an id and returns nothing.
 */
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi
{
    /// <summary>
    /// Api client
    /// Docs: 
    /// https://integration.visma.net/REST_API_External/
    /// https://support.visma.net/SITE/HELP/EEkon_HB/SWE/REF/si-REF_GLB/rule_account_number.htm
    /// </summary>
    public interface IVismaVlsApiClient
    {
        /// <summary>
        /// With fetchFrom null every pay code is returned. Otherwise only those whose ModifiedUtc
        /// is later than fetchFrom converted to UTC are returned.
        /// </summary>
        IEnumerable<PaycodeModel> GetPaycodes(DateTime? fetchFrom = null);
        /// <summary>
        /// The same fetchFrom rule as GetPaycodes, applied to employees.
        /// </summary>
        IEnumerable<EmployeeModel> GetEmployees(DateTime? fetchFrom = null);
        /// <summary>
        /// Row-based request: one date plus a list of pay code rows.
        /// </summary>
        TimeRecordResponseBase AddTravelAndExpense(TimeRecordTravelAndExpenseRequest request);
        void DeleteTravelAndExpense(string id);
        TimeRecordResponseBase AddOtherAdditionDeduction(TimeRecordOtherAdditionDeductionRequest request);
        void DeleteOtherAdditionDeduction(string id);
        /// <summary>
        /// Date-range request with an extra flag. The following Add methods also take date-range
        /// requests, with their own extra fields.
        /// </summary>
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
