/*
 * Exports a salary report's time transactions to an external time-record API and then marks the
 * report as exported. Execute looks up the report from the sync UpdateId, and TimeRecordData.Parse
 * reads the employee id and an embedded PaXML document from the sync XML. Parse turns each
 * <tidtrans> element into a typed handler that has already built its request, and Process sends
 * those handlers in document order. If any send throws, every handler that got a response is asked
 * to delete its record again before the exception is rethrown. The report status is set only after
 * all rows were sent.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ZalsaLio.Core.Infrastructure.SalaryReport;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SalaryReport
{
    /// <summary>
    /// Salary report exporter: the API client sends the rows, and the repository resolves the
    /// report and records its exported status.
    /// </summary>
    public class SalaryReportExportSync : IVismaEEkonomiExportProvider
    {
        private readonly IVismaVlsApiClient _api;
        private readonly ExportSyncConfig _config;
        private readonly ISalaryReportRepository _salaryReportRepository;

        public SalaryReportExportSync(
            IVismaVlsApiClient api,
            ExportSyncConfig config,
            ISalaryReportRepository salaryReportRepository
        )
        {
            _api = api;
            _config = config;
            _salaryReportRepository = salaryReportRepository;
        }

        /// <summary>
        /// Order matters. The report is looked up before any API call, so a non-numeric UpdateId
        /// fails before anything is sent. Parsing finishes completely before Process, so a
        /// malformed row rejects the whole batch with nothing sent. The status becomes Exported
        /// only when Process returned without throwing.
        /// </summary>
        public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
        {
            SalaryReportModel salaryReport = GetSalaryReport(model.UpdateId);

            TimeRecordData timeRecordData = TimeRecordData.Parse(model);
            // The result is the list of TimeRecordRowResult built by Process, one per row in input
            // order, passed on as object to the result wrapper.
            object result = timeRecordData.Process(_api);

            _salaryReportRepository.SetStatus(salaryReport.Id, SalaryReportStatus.Exported);

            return new SalaryReportExportResult(result);
        }

        /// <summary>
        /// UpdateId carries the report id as a decimal string, e.g. "42" leads to GetById(42),
        /// while "abc" or an empty value throws InvalidDataException without reaching the
        /// repository.
        /// </summary>
        private SalaryReportModel GetSalaryReport(string updateId)
        {
            if (!int.TryParse(updateId, out int salaryReportId))
            {
                throw new InvalidDataException($"Cannot find SalaryReport. Invalid sync UpdateId: {updateId}");
            }

            return _salaryReportRepository.GetById(salaryReportId);
        }

        /// <summary>
        /// Holds the employee id and the parsed row handlers of one sync payload; it is built
        /// through Parse and consumed by Process.
        /// </summary>
        public class TimeRecordData
        {
            /// <summary>
            /// Expected shape: a root with a &lt;vismaspirisdata&gt; element holding the employee
            /// id and a &lt;paxml&gt; element whose text is itself an XML document containing
            /// &lt;tidtransaktioner&gt;&lt;tidtrans&gt; entries, each with &lt;datum&gt;,
            /// &lt;timmar&gt; and &lt;tidkod&gt; children.
            /// </summary>
            public static TimeRecordData Parse(IExternalSyncModelResult model)
            {
                XElement request = GetRoot(model);

                string employeeId = GetEmployeeId(request);
                XElement paxmlRoot = GetPaxml(request);

                // A missing <tidtransaktioner> element yields an empty list rather than null, so
                // both that case and an empty container reach the count check below.
                List<XElement> tids =
                    paxmlRoot.Element("tidtransaktioner")?.Elements("tidtrans").ToList()
                    ?? new List<XElement>();

                // No rows is an error rather than an empty export, so a report cannot be marked
                // exported without sending anything.
                if (tids.Count is 0)
                {
                    throw new InvalidDataException("No <tidtransaktioner><tidtrans> elements found in PaXML");
                }

                List<Exception> errors = [];
                // index lives outside the loop so the catch block can report the zero-based
                // position of the <tidtrans> that failed.
                int index = 0;

                TimeRecordData result =
                    new TimeRecordData()
                    {
                        EmployeeId = employeeId,
                    };

                // The try wraps the whole loop, so the first bad row stops parsing and its
                // exception is wrapped with that row's index and original message.
                try
                {
                    for (index = 0; index < tids.Count; index++)
                    {
                        XElement tid = tids[index];
                        // DateTime.TryParse uses the current culture; a missing <datum> element
                        // gives null, which fails the parse.
                        if (!DateTime.TryParse(tid.Element("datum")?.Value, out DateTime date))
                        {
                            throw new Exception("Invalid date");
                        }

                        // Hours must be a whole number: "8" parses, while "7.5" or a missing
                        // <timmar> fails and aborts the batch.
                        if (!int.TryParse(tid.Element("timmar")?.Value, out int hours))
                        {
                            throw new Exception("Invalid hours");
                        }

                        // The code is lower-cased, so type names and arguments match
                        // case-insensitively, e.g. "SickLeave:Karens" becomes "sickleave:karens"
                        // and is kept in that form as Type.
                        string type = tid.Element("tidkod")?.Value?.ToLower();
                        if (string.IsNullOrWhiteSpace(type))
                        {
                            throw new Exception("Type is empty");
                        }

                        // Colon-separated: the first part picks the handler and the rest become
                        // its arguments, e.g. "overtime:2:pay" gives typeName "overtime" and
                        // arguments ["2", "pay"], while "holiday" gives an empty argument list.
                        string[] typeParts = type.Split(':');
                        string typeName = typeParts[0].ToLower();
                        List<string> arguments = typeParts.Skip(1).ToList();

                        // An unknown name throws inside the loop and is reported like any other
                        // row error.
                        TimeRecordHandler currentType = typeName switch
                        {
                            "holiday" => new TimeRecordHolidayHandler(),
                            "careofsickchild" => new TimeRecordCareOfSickChildHandler(),
                            "sickleave" => new TimeRecordSickLeaveHandler(),
                            "parentalleave" => new TimeRecordParentalLeaveHandler(),
                            "otherabsence" => new TimeRecordOtherAbsenceHandler(),
                            "overtime" => new TimeRecordOvertimeHandler(),
                            "timebank" => new TimeRecordTimeBankHandler(),
                            _ => throw new InvalidDataException($"Invalid row type: {typeName}"),
                        };

                        // The common fields must be set before CreateRequest, because each handler
                        // copies EmployeeId, Date and Hours into its request there.
                        currentType.Index = index;
                        currentType.EmployeeId = employeeId;
                        currentType.Date = date;
                        currentType.Hours = hours;
                        currentType.Type = type;

                        // Validates the arguments and builds the request now, so argument errors
                        // surface while parsing, before any API call.
                        currentType.CreateRequest(arguments);

                        result.Rows.Add(currentType);

                    }
                }
                catch (Exception e)
                {
                    errors.Add(new Exception($"Error parsing <tidtrans> (index={index}): {e.Message}", e));
                }


                // A single error is thrown as the wrapper exception, which keeps the original
                // exception as its inner exception.
                if (errors.Count == 1)
                {
                    throw errors[0];
                }

                if (errors.Count > 1)
                {
                    throw new AggregateException("There were multiple parsing errors", errors);
                }

                return result;
            }

            /// <summary>
            /// Rows in document order; Process sends them and DeleteRows rolls them back in this
            /// same order.
            /// </summary>
            public readonly List<TimeRecordHandler> Rows = [];

            public string EmployeeId { get; set; }

            /// <summary>
            /// Sends each row with Add and records its result right after, so results line up with
            /// Rows. On any exception every row is asked to delete itself, then the bare throw
            /// rethrows the original exception with its stack trace intact.
            /// </summary>
            public object Process(IVismaVlsApiClient client)
            {
                List<TimeRecordRowResult> results = [];

                try
                {
                    foreach (TimeRecordHandler request in Rows)
                    {
                        request.Add(client);
                        results.Add(request.ToResult());
                    }
                }
                catch
                {
                    DeleteRows(client);
                    throw;
                }

                return results;
            }

            /// <summary>
            /// Visits all rows, not only the ones already sent; Delete skips rows without a
            /// response and swallows delete failures, so one failing delete does not stop the
            /// others.
            /// </summary>
            private void DeleteRows(IVismaVlsApiClient client)
            {
                foreach (TimeRecordHandler request in Rows)
                {
                    request.Delete(client);
                }
            }

            /// <summary>
            /// model.Data is read as an XDocument; a document without a root element is rejected.
            /// </summary>
            private static XElement GetRoot(IExternalSyncModelResult model)
            {
                return model.Data.Root ?? throw new InvalidDataException("SyncPost data has no root node.");
            }

            /// <summary>
            /// The value is trimmed, so an element holding only whitespace counts as missing.
            /// </summary>
            private static string GetEmployeeId(XElement root)
            {
                string employeeId = root.Element("vismaspirisdata")?.Value?.Trim();

                if (string.IsNullOrEmpty(employeeId))
                {
                    throw new InvalidDataException("EmployeeId is invalid");
                }

                return employeeId;
            }

            /// <summary>
            /// &lt;paxml&gt; holds the PaXML document as text (e.g. escaped markup or CDATA), so
            /// its value is parsed as a second XML document. A parse failure is rethrown as
            /// InvalidDataException with the parser error as inner exception.
            /// </summary>
            private static XElement GetPaxml(XElement root)
            {
                string paxmlRaw = root.Element("paxml")?.Value?.Trim();

                if (string.IsNullOrEmpty(paxmlRaw))
                {
                    throw new InvalidDataException("Paxml node value");
                }

                try
                {
                    return XDocument.Parse(paxmlRaw).Root;

                }
                catch (Exception e)
                {
                    throw new InvalidDataException("Error parsing PaXML content", e);
                }
            }
        }

        /// <summary>
        /// Per-row output of Process: Index is the zero-based position of the &lt;tidtrans&gt;
        /// element and SpirisId is the id the API returned for the created record.
        /// </summary>
        public class TimeRecordRowResult
        {
            public int Index { get; set; }
            public string Type { get; set; }
            public DateTime Date { get; set; }
            public int Hours { get; set; }

            public string SpirisId { get; set; }
        }

        /// <summary>
        /// Base for one time transaction: Parse fills the common properties, CreateRequest builds
        /// the type-specific request, Add sends it and keeps the response, and Delete undoes it
        /// using the response id. Subclasses supply only the request construction and the two API
        /// calls.
        /// </summary>
        public abstract class TimeRecordHandler
        {
            public int Index { get; set; }
            public string EmployeeId { get; set; }
            public string Type { get; set; }
            public DateTime Date { get; set; }
            public int Hours { get; set; }

            /// <summary>
            /// Null until Add has returned; ToResult and Delete both depend on it.
            /// </summary>
            public TimeRecordResponseBase Response { get; set; }

            public abstract void CreateRequest(List<string> arguments);

            /// <summary>
            /// Reads Response.Id, so it can only be called after Add.
            /// </summary>
            public TimeRecordRowResult ToResult()
            {
                return new TimeRecordRowResult()
                {
                    Date = this.Date,
                    Hours = this.Hours,
                    Type = this.Type,
                    Index = this.Index,
                    SpirisId = Response.Id
                };
            }

            public void Add(IVismaVlsApiClient client)
            {
                Response = CallAdd(client);
            }

            /// <summary>
            /// Does nothing for rows never sent and ignores any exception from the delete call, so
            /// a rollback loop carries on past failures.
            /// </summary>
            public void Delete(IVismaVlsApiClient client)
            {
                if (Response == null)
                {
                    return;
                }

                try
                {
                    CallDelete(client, Response.Id);
                }
                catch { }
            }

            protected abstract TimeRecordResponseBase CallAdd(IVismaVlsApiClient client);
            protected abstract void CallDelete(IVismaVlsApiClient client, string id);
        }


        public class TimeRecordHolidayHandler : TimeRecordHandler
        {
            private TimeRecordHolidayRequest _request;

            /// <summary>
            /// Holiday rows take no arguments; any argument, e.g. "holiday:x", is rejected.
            /// </summary>
            public override void CreateRequest(List<string> arguments)
            {
                if (arguments.Count > 0)
                {
                    throw new InvalidDataException($"Invalid type arguments. Type 'Holiday' does not support any arguments: {Type}");
                }

                // StartDate and EndDate are both the row date, so each row registers a single day;
                // 8 hours becomes MinutesOfDay 480.
                _request = new TimeRecordHolidayRequest()
                {
                    EmployeeId = this.EmployeeId,
                    StartDate = this.Date,
                    EndDate = this.Date,
                    ShortcutRegistrationMethod = 1,
                    MinutesOfDay = Hours * 60
                };
            }

            protected override TimeRecordResponseBase CallAdd(IVismaVlsApiClient client)
            {
                return client.AddHoliday(_request);
            }

            protected override void CallDelete(IVismaVlsApiClient client, string id)
            {
                client.DeleteHoliday(id);
            }
        }

        /// <summary>
        /// Same single-day request shape as the holiday handler, and it likewise accepts no
        /// arguments.
        /// </summary>
        public class TimeRecordCareOfSickChildHandler : TimeRecordHandler
        {
            private TimeRecordCareOfSickChildRequest _request;

            public override void CreateRequest(List<string> arguments)
            {
                if (arguments.Count > 0)
                {
                    throw new InvalidDataException($"Invalid type arguments. Type 'CareOfSickChild' does not support any arguments: {Type}");
                }

                _request = new TimeRecordCareOfSickChildRequest()
                {
                    EmployeeId = this.EmployeeId,
                    StartDate = this.Date,
                    EndDate = this.Date,
                    ShortcutRegistrationMethod = 1,
                    MinutesOfDay = Hours * 60
                };
            }

            protected override TimeRecordResponseBase CallAdd(IVismaVlsApiClient client)
            {
                return client.AddCareOfSickChild(_request);
            }

            protected override void CallDelete(IVismaVlsApiClient client, string id)
            {
                client.DeleteCareOfSickChild(id);
            }
        }

        public class TimeRecordSickLeaveHandler : TimeRecordHandler
        {
            private TimeRecordSickLeaveRequest _request;

            /// <summary>
            /// Accepts no argument or exactly "karens": "sickleave:karens" sets DontCreateKarens to
            /// true, and plain "sickleave" leaves it false.
            /// </summary>
            public override void CreateRequest(List<string> arguments)
            {
                bool karens = false;
                if (arguments.Count > 0)
                {
                    // More than one argument, or a single one other than "karens", is rejected.
                    if (arguments.Count > 1 || arguments[0].ToLower() != "karens")
                    {
                        throw new InvalidDataException($"Invalid type arguments. Type 'SickLeave' only supports on argument, exactly 'karens': {Type}");
                    }

                    karens = true;
                }

                _request = new TimeRecordSickLeaveRequest()
                {
                    EmployeeId = this.EmployeeId,
                    StartDate = this.Date,
                    EndDate = this.Date,
                    ShortcutRegistrationMethod = 1,
                    MinutesOfDay = Hours * 60,
                    DontCreateKarens = karens
                };
            }

            protected override TimeRecordResponseBase CallAdd(IVismaVlsApiClient client)
            {
                return client.AddSickLeave(_request);
            }

            protected override void CallDelete(IVismaVlsApiClient client, string id)
            {
                client.DeleteSickLeave(id);
            }
        }

        public class TimeRecordParentalLeaveHandler : TimeRecordHandler
        {
            private TimeRecordParentalLeaveRequest _request;

            /// <summary>
            /// Accepts no argument or exactly "birth": "parentalleave:birth" sets
            /// IsTenDaysAtTheBirthOfChild to true, and the other request fields are the same for
            /// both forms.
            /// </summary>
            public override void CreateRequest(List<string> arguments)
            {
                bool birth = false;
                if (arguments.Count > 0)
                {
                    if (arguments.Count > 1 || arguments[0].ToLower() != "birth")
                    {
                        throw new InvalidDataException($"Invalid type arguments. Type 'ParentalLeave' only supports on argument, exactly 'birth': {Type}");
                    }

                    birth = true;
                }

                _request = new TimeRecordParentalLeaveRequest()
                {
                    EmployeeId = this.EmployeeId,
                    StartDate = this.Date,
                    EndDate = this.Date,
                    ShortcutRegistrationMethod = 1,
                    MinutesOfDay = Hours * 60,
                    AbsenceTimeUnit = 6,
                    IsHolidayAccruing = true,
                    IsTenDaysAtTheBirthOfChild = birth
                };
            }

            protected override TimeRecordResponseBase CallAdd(IVismaVlsApiClient client)
            {
                return client.AddParentalLeave(_request);
            }

            protected override void CallDelete(IVismaVlsApiClient client, string id)
            {
                client.DeleteParentalLeave(id);
            }
        }

        public class TimeRecordOtherAbsenceHandler : TimeRecordHandler
        {
            private TimeRecordOtherAbsenceRequest _request;

            /// <summary>
            /// Without arguments the request uses OtherAbsenceGroup 1 with holiday accrual on;
            /// "onleave" switches to group 0 with no accrual.
            /// </summary>
            public override void CreateRequest(List<string> arguments)
            {
                int absenceType = 1;
                bool isHolidayAccruing = true;

                if (arguments.Count > 0)
                {
                    if (arguments.Count > 1 || arguments[0].ToLower() != "onleave")
                    {
                        throw new InvalidDataException($"Invalid type arguments. Type 'OtherAbsence' only supports on argument, exactly 'onleave': {Type}");
                    }

                    absenceType = 0;
                    isHolidayAccruing = false;
                }

                _request = new TimeRecordOtherAbsenceRequest()
                {
                    EmployeeId = this.EmployeeId,
                    StartDate = this.Date,
                    EndDate = this.Date,
                    ShortcutRegistrationMethod = 1,
                    MinutesOfDay = Hours * 60,
                    IsHolidayAccruing = isHolidayAccruing,
                    OtherAbsenceGroup = absenceType,
                    OtherAbsenceQuantityType = 6
                };
            }

            protected override TimeRecordResponseBase CallAdd(IVismaVlsApiClient client)
            {
                return client.AddOtherAbsence(_request);
            }

            protected override void CallDelete(IVismaVlsApiClient client, string id)
            {
                client.DeleteOtherAbsence(id);
            }
        }

        public class TimeRecordOvertimeHandler : TimeRecordHandler
        {
            private TimeRecordOvertimeRequest _request;

            /// <summary>
            /// Requires two arguments: an overtime level from 1 to 4 and a payout method. Only the
            /// chosen level receives the minutes and the other three stay 0, e.g. "overtime:2:time"
            /// with 3 hours gives OvertimeTwo 180 and OvertimePayOutMethod 2.
            /// </summary>
            public override void CreateRequest(List<string> arguments)
            {
                int overtime1 = 0;
                int overtime2 = 0;
                int overtime3 = 0;
                int overtime4 = 0;

                if (arguments.Count != 2)
                {
                    throw new InvalidDataException($"Invalid type arguments. Type 'Overtime' requires exactly 2 arguments: {Type}");
                }

                switch (arguments[0])
                {
                    case "1":
                        overtime1 = Hours * 60;
                        break;
                    case "2":
                        overtime2 = Hours * 60;
                        break;
                    case "3":
                        overtime3 = Hours * 60;
                        break;
                    case "4":
                        overtime4 = Hours * 60;
                        break;
                    default:
                        throw new InvalidDataException($"Invalid type arguments. Type 'Overtime' first argument must be an integer between 1 and 4: {Type}");
                }

                int payoutType = 0;

                // "pay" maps to 1 and "time" to 2; any other value throws, so payoutType never
                // reaches the request as 0.
                switch (arguments[1].ToLower())
                {
                    case "pay":
                        payoutType = 1;
                        break;
                    case "time":
                        payoutType = 2;
                        break;
                    default:
                        throw new InvalidDataException($"Invalid type arguments. Type 'Overtime' second argument must either be 'pay' or 'time': {Type}");
                }

                // MinutesOfDay repeats the minutes of the selected overtime level; the schedule
                // and extra-time fields are sent as null or 0.
                _request = new TimeRecordOvertimeRequest()
                {
                    EmployeeId = this.EmployeeId,
                    StartDate = this.Date,
                    EndDate = this.Date,
                    ShortcutRegistrationMethod = 1,
                    MinutesOfDay = Hours * 60,
                    OvertimePayOutMethod = payoutType,
                    OvertimeOne = overtime1,
                    OvertimeTwo = overtime2,
                    OvertimeThree = overtime3,
                    OvertimeFour = overtime4,
                    AdditionalHoursInMinutes = null,
                    ExtraBreakTime = 0,
                    ScheduledDayBreakTime = 0,
                    ScheduleStartTime = null,
                    ScheduleEndTime = null
                };
            }

            protected override TimeRecordResponseBase CallAdd(IVismaVlsApiClient client)
            {
                return client.AddOvertime(_request);
            }

            protected override void CallDelete(IVismaVlsApiClient client, string id)
            {
                client.DeleteOvertime(id);
            }
        }

        public class TimeRecordTimeBankHandler : TimeRecordHandler
        {
            public TimeRecordTimeBankRequest _request;

            /// <summary>
            /// Requires a payout source ("comp" gives 1, "atf" gives 2) and a payout method ("pay"
            /// gives 1, "time" gives 2), e.g. "timebank:atf:pay" gives PayOutSource 2 and
            /// CompPayoutMethod 1.
            /// </summary>
            public override void CreateRequest(List<string> arguments)
            {
                if (arguments.Count != 2)
                {
                    throw new InvalidDataException($"Invalid type arguments. Type 'TimeBank' requires exactly 2 arguments, PayoutSource: either 'comp' or 'atf' PayoutMethod: either 'pay' or 'time': {Type}");
                }

                int payoutSource = 0;

                switch (arguments[0].ToLower())
                {
                    case "comp":
                        payoutSource = 1;
                        break;
                    case "atf":
                        payoutSource = 2;
                        break;
                    default:
                        throw new InvalidDataException($"Invalid type arguments. Type 'TimeBank': first argument must be either 'comp' or 'atf': {Type}");
                }

                int payoutMethod = 0;

                switch (arguments[1].ToLower())
                {
                    case "pay":
                        payoutMethod = 1;
                        break;
                    case "time":
                        payoutMethod = 2;
                        break;
                    default:
                        throw new InvalidDataException($"Invalid type arguments. Type 'TimeBank': second argument must be either 'pay' or 'time': {Type}");
                }

                _request = new TimeRecordTimeBankRequest()
                {
                    EmployeeId = this.EmployeeId,
                    StartDate = this.Date,
                    EndDate = this.Date,
                    ShortcutRegistrationMethod = 1,
                    MinutesOfDay = Hours * 60,
                    PayOutSource = payoutSource,
                    CompPayoutMethod = payoutMethod
                };
            }

            protected override TimeRecordResponseBase CallAdd(IVismaVlsApiClient client)
            {
                return client.AddTimeBank(_request);
            }

            protected override void CallDelete(IVismaVlsApiClient client, string id)
            {
                client.DeleteTimeBank(id);
            }
        }
    }
}
