/*
 * Turns a posted XML fragment that describes a customer invoice into an invoice accrual entity for
 * the Fortnox API library. The constructor wraps and parses the fragment once.
 * HandleInvoiceAccrual then runs the steps in a fixed order. Header values are copied into string
 * fields, and each Try/Has method checks one group and stores the parsed values in private fields.
 * CalculatePeriodAndTimes turns the date span and interval into a period name and a period count.
 * Finally, the row elements are grouped into credit rows that are split by that count. Later steps
 * read fields that earlier steps set, so the public helpers only give meaningful results when
 * called in that order, and any failed check ends in an exception rather than a partial model.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors;
using ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities;

namespace ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export.InvoiceAccrual; 

public class InvoiceAccrualSyncExtension {
    private readonly ILogger _logger;
    /// <summary>
    /// This is the raw fragment from the caller. It need not have a single root element, because
    /// ValidateData wraps it in syncdata.
    /// </summary>
    private readonly string _postData;
    private XDocument _xDocument;
    /// <summary>
    /// Holds the numeric InvoiceAccrualInterval value that HasValidIntervalType accepted; the
    /// switch in CalculatePeriodAndTimes reads it.
    /// </summary>
    private int _modelInterval;
    private DateTime _start;
    private DateTime _end;
    private string _period;
    /// <summary>
    /// Holds the number of accrual periods. Each credit row amount is divided by it, so it must be
    /// above zero before rows are built.
    /// </summary>
    private int _times;
    private int _account;
    private int _revenueAccount;
    private decimal _includedTotalSum;
    /// <summary>
    /// These _head fields hold trimmed raw strings copied from header elements by
    /// SetAccrualHeaderFields, and are null when an element is absent.
    /// </summary>
    private string _headCostCenter;
    private string _headProject;
    private string _headAccrualAccount;
    private string _headRevenueAccount;
    private string _headInvoiceNumber;
    private string _headTotalExlVat;
    private string _headIncludedTotalExlVat;
    private string _headStart;
    private string _headEnd;
    private APILibrary.Entities.InvoiceAccrual _invoiceAccrualModel;
    private string _headInterval;

    /// <summary>
    /// Parsing happens here, so malformed post data fails at construction with an "Invalid
    /// postdata" exception.
    /// </summary>
    public InvoiceAccrualSyncExtension(string postData, ILogger logger) {
        _postData = postData;
        _xDocument = ValidateData();
        _invoiceAccrualModel = new APILibrary.Entities.InvoiceAccrual();
        _logger = logger;
    }

    /// <summary>
    /// Builds the accrual model step by step. Each failed check throws an exception carrying the
    /// invoice number and the raw values involved. The returned model has the debit row first,
    /// followed by one credit row per distinct project, cost center and income account.
    /// </summary>
    public APILibrary.Entities.InvoiceAccrual HandleInvoiceAccrual() {
        _logger.LogInformation("Handle invoice accrual started");
        
        // Starts from an empty row list, so rows from an earlier call on the same instance are not
        // kept.
        _invoiceAccrualModel.InvoiceAccrualRows = new List<InvoiceAccrualRow>();
        //Get and validate header fields from xml document
        SetAccrualHeaderFields();

        //Validate and set invoice nmumber
        if (!TrySetInvoiceNumber()) {
            throw new Exception("Export invoice accrual canceled. Invalid invoicenumber. " + _headInvoiceNumber);
        }
         
        //Set description
        _invoiceAccrualModel.Description = $"Periodisering av kundfaktura {_invoiceAccrualModel.InvoiceNumber}";

        //Validate and set start and end date
        _invoiceAccrualModel.VATIncluded = false;
        // Must succeed before CalculatePeriodAndTimes runs, because that method reads _start and
        // _end.
        if (!HasValidDateInterval()) {
            throw new Exception($"Export invoice accrual canceled. Time start time end does not give a valid date interval." +
                                $"Invoice: {_invoiceAccrualModel.InvoiceNumber}. " +
                                $"Start :{_headStart} " +
                                $"End {_headEnd}");
        }

        // Only the date part is sent, in ISO form, independent of the thread culture.
        _invoiceAccrualModel.StartDate = _start.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        _invoiceAccrualModel.EndDate = _end.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        
        //Validate and set Accrual account and Revenue account 
        if (!TrySetAccounts()) {
            throw new
                Exception($"Export invoice accrual canceled. Account and revenue account could not be set." +
                          $"Invoice: {_invoiceAccrualModel.InvoiceNumber} " +
                          $"AccrualAccount: {_headAccrualAccount} " +
                          $"RevenueAccount: {_headRevenueAccount}");
        }

        _invoiceAccrualModel.AccrualAccount = _account;
        _invoiceAccrualModel.RevenueAccount = _revenueAccount;
        
        //Validate and parse included total sum predif
        if (!TrySetIncludedTotalSum()) {
            throw new
                Exception(
                    $"Export invoice accrual canceled. Not able to set total sum. Invoice: {_invoiceAccrualModel.InvoiceNumber} Total: {_headTotalExlVat}");
        }

        // The model total is the included total from the header, not a sum of the row amounts.
        _invoiceAccrualModel.Total = _includedTotalSum;

        //Validate interval
        if (!HasValidIntervalType()) {
          throw new Exception($"Export invoice accrual canceled. Interval is not a valid InvoiceAccrualInterval type." +
                               $"Invoice: {_invoiceAccrualModel.InvoiceNumber} " +
                               $"Interval: {_headInterval}");
        }

        //Calculate times and period
        try {
            var (periodResult, timeResult) = CalculatePeriodAndTimes();
            _logger.LogInformation("Accrual with period: {period} and times: {times}", periodResult, timeResult);

            // An empty period means the interval matched no case in the switch, which leaves times
            // at 0, and an end within the start month that is not its last day also gives times 0.
            // Throwing here keeps that 0 from being used as a divisor below.
            if (string.IsNullOrEmpty(periodResult) || timeResult <= 0) {
                throw new Exception($"Not able to set period and times for accrual. " +
                                    $"Period {periodResult} Times {timeResult}");
            }
            
            // _period was written by CalculatePeriodAndTimes and equals periodResult.
            _invoiceAccrualModel.Period = _period;
        }
        catch (Exception ex) {
            // Catches both the check above and any failure inside the calculation, so each message
            // gains the cancel prefix.
            throw new Exception("Export invoice accrual canceled. " + ex.Message);
        }

        

        var timesAmount = _invoiceAccrualModel.Total / _times;

        // Row elements are direct children of the syncdata root that ValidateData added.
        var rows = _xDocument.Root.Elements("row").ToList();

        if (rows.Count <= 0) {
            throw new Exception("Export invoice accrual canceled. No rows found");
        }

        var creditRows = HandleAccrualCreateCreditRows(rows);
        foreach (var creditRowDic in creditRows) {
            // Each grouped credit is cut to one period's share. For example, 1200 with times 3
            // gives 400.
            var correctTimesCreditAmount = creditRowDic.Value.Credit / _times;
            var creditRow = creditRowDic.Value;
            var accrualInvoiceRowCredit =
                MapToInvoiceAccrualRow(0, correctTimesCreditAmount, creditRow.Account, creditRow.Project, creditRow.CostCenter,
                    creditRow.TransactionInformation);
            _invoiceAccrualModel.InvoiceAccrualRows.Add(accrualInvoiceRowCredit);
        }

        // The debit equals the sum of the per-period credits, so the entry balances. With credits
        // 400 and 250 the debit is 650, booked on the accrual account.
        var debit = _invoiceAccrualModel.InvoiceAccrualRows.Sum(x => x.Credit);


        var accrualInvoiceRowDebit =
            MapToInvoiceAccrualRow(debit, 0, _account, "", "", "transaction info debit");
        // Inserted at index 0 so the debit row comes before every credit row.
        _invoiceAccrualModel.InvoiceAccrualRows.Insert(0, accrualInvoiceRowDebit);
        return _invoiceAccrualModel;
    }

    /// <summary>
    /// Copies each known header element's trimmed text into its field through a map from element
    /// name to setter; an absent element sets its field to null. Returns false only when there is
    /// no syncdata element, which does not occur for the document built in the constructor.
    /// </summary>
    public bool SetAccrualHeaderFields()
    {
        var root = _xDocument.Element("syncdata");
        if (root is null)
        {
            return false;
        }
        var headerFields = new Dictionary<string, Action<string>>()
        {
            {
                "str_project", value =>
                {
                    _headProject = value?.Trim();
                }
            },
            {
                "str_profitcentre", value =>
                {
                    _headCostCenter = value?.Trim();
                }
            },
            {
                "str_accrual_account", value =>
                {
                    _headAccrualAccount = value?.Trim();
                }
            },
            {
                "str_income_account", value =>
                {
                    _headRevenueAccount = value?.Trim();
                }
            },
            {
                "invoicenumber", value =>
                {
                    _headInvoiceNumber = value?.Trim();
                }
            },
            {
                "total_excl_vat", value =>
                {
                    _headTotalExlVat = value?.Trim();
                }
            },
            {
                "included_total_excl_vat", value =>
                {
                    _headIncludedTotalExlVat = value?.Trim();
                }
            },
            {
                "time_accrual_start", value =>
                {
                    _headStart = value?.Trim();
                }
            },
            {
                "time_accrual_end", value =>
                {
                    _headEnd = value?.Trim();
                }
            },
            {
                "int_accrual_interval", value =>
                {
                    _headInterval = value?.Trim();
                }
            }
        };

        foreach (var field in headerFields)
        {
            var xElement = root.Element(field.Key);
            field.Value?.Invoke(xElement?.Value);
        }

        return true;
    }
    /// <summary>
    /// Groups row elements into credit rows keyed by project, cost center and income account, and
    /// adds up the amounts of rows that share a key. Rows missing any of the four child elements,
    /// or with a zero amount, are skipped. An income account or amount that cannot be parsed
    /// throws.
    /// </summary>
    public Dictionary<string, InvoiceAccrualRow> HandleAccrualCreateCreditRows(IEnumerable<XElement> rows)
    {
        var result = new Dictionary<string, InvoiceAccrualRow>();
        string headerProject = _headProject;

        foreach (var row in rows)
        {
            var projectElement = row.Element("str_project");
            var costCenterElement = row.Element("str_profitcentre");
            var amountElement = row.Element("dec_pricesum");
            var incomeAccountElement = row.Element("str_income_account");


            if (projectElement is null || costCenterElement is null || amountElement is null ||
                incomeAccountElement is null)
            {
                continue;
            }

            var project = projectElement.Value.Trim();
            if (string.IsNullOrEmpty(project))
            {
                // A row with an empty project falls back to the header project.
                project = headerProject;
            }

            var costCenter = costCenterElement.Value.Trim();
            var amountString = amountElement.Value.Trim();

            if (!int.TryParse(incomeAccountElement.Value.Trim(), out var incomeAccount))
            {
                throw new Exception("Invalid format on revenue account");
            }


            // The comma becomes a dot, so "12,50" parses as 12.50. Only a decimal point is
            // allowed, so a minus sign or a thousands separator makes parsing fail, and the method
            // throws.
            if (!decimal.TryParse(amountString.Replace(",", "."), NumberStyles.AllowDecimalPoint,
                    CultureInfo.InvariantCulture,
                    out var amount))
            {
                throw new Exception("Invalid format of row dec_pricesum");
            }

            if (amount == 0)
            {
                continue;
            }

            // For example, project P1, cost center 10 and account 3010 give the key "P1103010".
            var key = $"{project}{costCenter}{incomeAccount}";
            if (result.TryGetValue(key, out var existingRow))
            {
                existingRow.Credit += amount;
            }
            else
            {
                var accrualRow = new InvoiceAccrualRow()
                {
                    CostCenter = costCenter,
                    Project = project,
                    Account = incomeAccount,
                    Credit = amount,
                    Debit = 0,
                    TransactionInformation = "transaction info credit"
                };
                result.Add(key, accrualRow);
            }
        }

        return result;
    }

    /// <summary>
    /// The cost center is only assigned when it is non-empty, so the debit row, built with "",
    /// leaves it unset.
    /// </summary>
    public InvoiceAccrualRow MapToInvoiceAccrualRow(decimal debit, decimal credit, int account, string project,
        string costcenter, string transactioninfo) {
        var accrualInvoiceRow = new InvoiceAccrualRow() {
            Debit = debit,
            Credit = credit,
            Account = account,
            Project = project,
            TransactionInformation = transactioninfo
        };

        if (!string.IsNullOrEmpty(costcenter)) {
            accrualInvoiceRow.CostCenter = costcenter;
        }

        return accrualInvoiceRow;
    }

    private XDocument ValidateData() {
        try {
            // Wrapping in syncdata lets a fragment with several top-level elements, such as header
            // fields plus row elements, parse as one document. Parse errors are rethrown with the
            // original as the inner exception.
            return XDocument.Parse("<syncdata>" + _postData + "</syncdata>");
        } catch (Exception ex) {
            throw new Exception("Invalid postdata", ex) ;
        }
    }

    /// <summary>
    /// Rejects empty text, "0" and non-integer text. On success it writes the number straight into
    /// the model.
    /// </summary>
    public bool TrySetInvoiceNumber() {
        if (string.IsNullOrEmpty(_headInvoiceNumber) ||
            _headInvoiceNumber == "0") {
            return false;
        }

        if (!int.TryParse(_headInvoiceNumber, out var invNumberInt)) {
            return false;
        }

        _invoiceAccrualModel.InvoiceNumber = invNumberInt;
        return true;
    }

    /// <summary>
    /// Accepts only a numeric value that is defined in InvoiceAccrualInterval and is not None, and
    /// stores it for the period calculation.
    /// </summary>
    public bool HasValidIntervalType() {
        if (string.IsNullOrEmpty(_headInterval)) {
            return false;
        }

        if (!int.TryParse(_headInterval, out var intervalInt)) {
            return false;
        }

        if (!Enum.IsDefined(typeof(InvoiceAccrualInterval), intervalInt)) {
            return false;
        }

        if (intervalInt == (int)InvoiceAccrualInterval.None) {
            return false;
        }

        _modelInterval = intervalInt;
        return true;
    }

    /// <summary>
    /// Parses with the current culture. The order check compares dates only, so a same-day start
    /// with a later time still passes, while the full DateTime values are kept.
    /// </summary>
    public bool HasValidDateInterval() {
        if (string.IsNullOrEmpty(_headStart) ||
            string.IsNullOrEmpty(_headEnd)) {
            return false;
        }

        if (!DateTime.TryParse(_headStart, out var startDatetime) ||
            !DateTime.TryParse(_headEnd, out var endDatetime)) {
            return false;
        }

        var startDate = startDatetime.Date;
        var endDate = endDatetime.Date;

        if (endDate < startDate) {
            return false;
        }

        _start = startDatetime;
        _end = endDatetime;

        return true;
    }

    public bool TrySetAccounts() {
        if (string.IsNullOrEmpty(_headAccrualAccount) ||
            string.IsNullOrEmpty(_headRevenueAccount)) {
            return false;
        }

        // Both account strings must parse as integers; only then are both fields set.
        if (!int.TryParse(_headAccrualAccount, out var accrualAccount) ||
            !int.TryParse(_headRevenueAccount, out var revenueAccount)) {
            return false;
        }

        _account = accrualAccount;
        _revenueAccount = revenueAccount;
        return true;
    }

    /// <summary>
    /// Reads included_total_excl_vat using the same comma-to-dot parse as the row amounts, so a
    /// negative total is rejected.
    /// </summary>
    public bool TrySetIncludedTotalSum() {
        if (string.IsNullOrEmpty(_headIncludedTotalExlVat)) {
            return false;
        }

        if (!decimal.TryParse(_headIncludedTotalExlVat.Replace(",", "."), NumberStyles.AllowDecimalPoint,
                CultureInfo.InvariantCulture,
                out var decimalIncluded)) {
            return false;
        }

        _includedTotalSum = decimalIncluded;

        return true;
    }

    /// <summary>
    /// Counts calendar months from the start month to the end month, adding one when the end falls
    /// on the last day of its month. It then divides by the interval length, rounding up. Example:
    /// 2024-01-15 to 2024-03-31 gives 2 + 1 = 3 months; quarterly yields times 1, and bimonthly
    /// gives 3/2 = 1 plus 1 for the remainder, so 2.
    /// </summary>
    public (string, int) CalculatePeriodAndTimes() {
        var totalMonths = (_end.Year - _start.Year) * 12 + _end.Month - _start.Month;

        var daysInEndMonth = DateTime.DaysInMonth(_end.Year, _end.Month);

        // The start day is not considered. 2024-01-15 to 2024-01-20 gives 0 months and times 0,
        // which the caller rejects.
        if (_end.Day == daysInEndMonth) {
            totalMonths++;
        }

        // An interval that matches no case below leaves an empty period and 0 times.
        var times = 0;
        var period = "";
        switch ((InvoiceAccrualInterval)_modelInterval) {
            case InvoiceAccrualInterval.Monthly:
                times = totalMonths;
                period = InvoiceAccrualConnector.Period.Monthly.ToString();
                break;
            case InvoiceAccrualInterval.Bimonthly:
                times = totalMonths / 2;
                if (totalMonths % 2 > 0) {
                    times++;
                }

                period = InvoiceAccrualConnector.Period.Bimonthly.ToString();
                break;
            case InvoiceAccrualInterval.Quarterly:
                times = totalMonths / 3;
                if (totalMonths % 3 > 0) {
                    times++;
                }

                period = InvoiceAccrualConnector.Period.Quarterly.ToString();
                break;
            case InvoiceAccrualInterval.Semiannually:
                times = totalMonths / 6;
                if (totalMonths % 6 > 0) {
                    times++;
                }

                period = InvoiceAccrualConnector.Period.SemiAnnually.ToString();
                break;
            case InvoiceAccrualInterval.Annually:
                times = totalMonths / 12;
                if (totalMonths % 12 > 0) {
                    times++;
                }

                period = InvoiceAccrualConnector.Period.Annually.ToString();
                break;
        }

        // Stored for HandleInvoiceAccrual, which divides each credit by _times.
        _period = period;
        _times = times;

        return (period, times);
    }
}
