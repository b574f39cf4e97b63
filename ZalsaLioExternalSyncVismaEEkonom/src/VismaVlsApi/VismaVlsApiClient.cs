/*
 * REST client for the payroll API. It reads pay codes and employees page by page and adds or
 * deletes time records through the shortcut endpoints. Before each HTTP request it asks the token
 * manager for an access token with a five-second expiry margin and sends it as a Bearer header. A
 * long paged read can therefore pick up a refreshed token between pages. The client credentials
 * are encoded once in the constructor and passed to the token manager on every call. The manager
 * uses them only when it must request or refresh a token.
 */
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Interfaces;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi
{
    public class VismaVlsApiClient : RestApiCaller, IVismaVlsApiClient
    {
        /// <summary>
        /// Source of bearer tokens. It is shared with whatever else holds the same manager, so the
        /// token store is shared too.
        /// </summary>
        private readonly ITokenManager _tokenManager;
        /// <summary>
        /// Basic credentials in the form Base64("clientId:clientSecret"). They are handed to the
        /// token manager on each call, never sent directly by this class.
        /// </summary>
        private readonly string _clientAuthBase64;

        /// <summary>
        /// Api client constructor
        /// </summary>
        /// <param name="baseUrl">Api base address</param>
        /// <param name="tokenManager">Token manager</param>
        /// <param name="clientId">Api client id</param>
        /// <param name="clientSecret">Api client secret</param>

        public VismaVlsApiClient(string baseUrl, ITokenManager tokenManager, string clientId, string clientSecret
            ) : base(baseUrl)
        {
            _tokenManager = tokenManager;
            _clientAuthBase64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(clientId + ":" + clientSecret));
        }

        #region Paycodes

        /// <summary>
        /// Returns every page merged into one sequence. A non-null fetchFrom is turned into an
        /// OData filter on ModifiedUtc, after ToUniversalTime converts local or unspecified times.
        /// </summary>
        public IEnumerable<PaycodeModel> GetPaycodes(DateTime? fetchFrom = null)
        {
            return Get<PaycodeModel>($"/v2/paycodes", fetchFrom == null
                ? null
                : new ODataFilter<PaycodeModel>(DateGreaterThan<PaycodeModel>.Value(a => a.ModifiedUtc, fetchFrom.Value.ToUniversalTime())));
        }

        #endregion

        #region Employees

        /// <summary>
        /// The same pattern as GetPaycodes, against the employees endpoint.
        /// </summary>
        public IEnumerable<EmployeeModel> GetEmployees(DateTime? fetchFrom = null)
        {
            return Get<EmployeeModel>($"/v2/employees", fetchFrom == null
                ? null
                : new ODataFilter<EmployeeModel>(DateGreaterThan<EmployeeModel>.Value(a => a.ModifiedUtc, fetchFrom.Value.ToUniversalTime())));
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Fetches the first page and then keeps fetching while the reply's current page is below
        /// its total pages, appending each page's Data to one list. The filter string is built once
        /// and repeated on every page request.
        /// </summary>
        private IEnumerable<TModel> Get<TModel>(string url, ODataFilter<TModel> filters = null)
        {
            var models = new List<TModel>();
            VismaListResponse<TModel> response = null;
            // With no filter this is empty, and BuildQueryString then drops it.
            string strFilters = filters?.Build() ?? string.Empty;

           
            do
            {
                /*
                 Start from page 1 
                 */
                int pageNo = response?.Meta.CurrentPage > 0 ? response.Meta.CurrentPage + 1 : 1;

               /*
                 Create the query string with current page information. 
                 Default page size = 50
                 */
                string query = this.BuildQueryString(strFilters, pageNo);

                /*
                 Get token from token repository every time to verify it's still valid
                 */ 
                string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
                
                // A new bearer header is built for each page from the token fetched just above.
                response = GetData<VismaListResponse<TModel>>(new GetRequest(url + query, new HeaderAuthorization("Bearer", token)));
                models.AddRange(response.Data);
            } while (response.Meta.CurrentPage < response.Meta.TotalNumberOfPages);
            return models;
        }

        /// <summary>
        /// Joins non-blank parts with "&amp;" behind a "?". Example: page 2 with no filter gives
        /// "?$page=2&amp;$pagesize=50". A filter string is appended as built, after the page size.
        /// </summary>
        private string BuildQueryString(string filters, int page, int pageSize = 50)
        {
            return "?" + string.Join("&", new[]
            {
                $"$page={page}",
                $"$pagesize={pageSize}",
                filters
            }.Where(s => !string.IsNullOrWhiteSpace(s)));
        }

        #endregion

        #region Time records

        #region Travel and expense

        /// <summary>
        /// Lägg till ersättning Rese- o traktam (TRAKTKOST, TRAKTHALV, TRAKTFULL, PAYROLLTAX).
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        public TimeRecordResponseBase AddTravelAndExpense(TimeRecordTravelAndExpenseRequest request)
        {

            // Each Add gets a fresh token and then posts the request object as the body. The
            // endpoint's reply is returned as TimeRecordResponseBase.
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/travelandexpense", new HeaderAuthorization("Bearer", token), request));
        }

        public void DeleteTravelAndExpense(string id)
        {
            // Each Delete gets a fresh token and sends a DELETE with the id placed into the path
            // as given. Nothing is returned.
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/travelandexpense/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #region OtherAdditionDeduction
        /// <summary>
        /// Takes the row-based body, the same shape as travel and expense.
        /// </summary>
        public TimeRecordResponseBase AddOtherAdditionDeduction(TimeRecordOtherAdditionDeductionRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/otheradditiondeduction", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the otheradditiondeduction path.
        /// </summary>
        public void DeleteOtherAdditionDeduction(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/otheradditiondeduction/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #region SickLeave
        /// <summary>
        /// DontCreateKarens is posted together with the date-range fields.
        /// </summary>
        public TimeRecordResponseBase AddSickLeave(TimeRecordSickLeaveRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/sickleave", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the sickleave path.
        /// </summary>
        public void DeleteSickLeave(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/sickleave/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #region ParentalLeave
        /// <summary>
        /// Posts the date-range fields plus the parental leave flags and time unit.
        /// </summary>
        public TimeRecordResponseBase AddParentalLeave(TimeRecordParentalLeaveRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/parentalleave", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the parentalleave path.
        /// </summary>
        public void DeleteParentalLeave(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/parentalleave/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #region Overtime
        /// <summary>
        /// Posts the schedule, break and overtime fields with the date range.
        /// </summary>
        public TimeRecordResponseBase AddOvertime(TimeRecordOvertimeRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/overtime", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the overtime path.
        /// </summary>
        public void DeleteOvertime(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/overtime/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #region OtherAbsence
        /// <summary>
        /// Posts the absence group, accrual flag and quantity type with the date range.
        /// </summary>
        public TimeRecordResponseBase AddOtherAbsence(TimeRecordOtherAbsenceRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/otherabsence", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the otherabsence path.
        /// </summary>
        public void DeleteOtherAbsence(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/otherabsence/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #region HoursWorked
        /// <summary>
        /// The body has only the date-range base fields.
        /// </summary>
        public TimeRecordResponseBase AddHoursWorked(TimeRecordHoursWorkedRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/hoursworked", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the hoursworked path.
        /// </summary>
        public void DeleteHoursWorked(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/hoursworked/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #region Holiday
        /// <summary>
        /// The body has only the date-range base fields.
        /// </summary>
        public TimeRecordResponseBase AddHoliday(TimeRecordHolidayRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/holiday", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the holiday path.
        /// </summary>
        public void DeleteHoliday(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/holiday/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion
        
        #region CareOfSickChild
        /// <summary>
        /// The body has only the date-range base fields.
        /// </summary>
        public TimeRecordResponseBase AddCareOfSickChild(TimeRecordCareOfSickChildRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/careofsickchild", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the careofsickchild path.
        /// </summary>
        public void DeleteCareOfSickChild(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/careofsickchild/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #region TimeBank
        /// <summary>
        /// Posts the payout source and method codes with the date range.
        /// </summary>
        public TimeRecordResponseBase AddTimeBank(TimeRecordTimeBankRequest request)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            return PostData<TimeRecordResponseBase>(new PostObjectRequest("/v2/shortcuts/timebank", new HeaderAuthorization("Bearer", token), request));
        }

        /// <summary>
        /// Deletes under the timebank path, completing the last Add and Delete pair.
        /// </summary>
        public void DeleteTimeBank(string id)
        {
            string token = _tokenManager.GetAccessToken(_clientAuthBase64, 5);
            DeleteData(new DeleteRequest($"/v2/shortcuts/timebank/{id}", new HeaderAuthorization("Bearer", token)));
        }
        #endregion

        #endregion

    }
}
