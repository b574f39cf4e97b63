/*
 * Turns the dimension values on an exported invoice into the list of subaccount segment values the
 * remote API expects. Each Map call clears the shared segment list and reads six values from XML
 * elements. It looks up each segment's configured length in the cached active subaccounts, then
 * left-pads each value with zeros or rejects it when too long. The six results come back in a
 * fixed order, and the public properties hold the values from the most recent call.
 */
namespace ZalsaLio.ExternalSync.VismaNet;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using ZalsaLio.ExternalSync.VismaNet.Export;

public class MelroroSubAccounts
{
    private readonly int? _officeSegmentId;
    private readonly int? _workorderSegmentId;
    private readonly int? _project1SegmentId;

    private readonly int? _projectNumberSegmentId;
    private readonly int? _profitCenterSegmentId;

    private readonly SpecificSubAccount[] _activeSubAccounts;

    private readonly ICollection<SegmentValue> _segments;

    private readonly int? _project1ParentSegmentId;

    private const char PADDING_CHAR = '0'; // VismaNet CloudAPI seems to expect subaccounts with slow that are left padded with '0'

    /// <summary>
    /// Null segment ids from the config become 0, which GetSubAccount treats as an unused segment.
    /// </summary>
    public MelroroSubAccounts(ExportConfig config, SpecificSubAccount[] activeSubAccounts)
    {
        _officeSegmentId = config.OfficeSegmentId ?? 0;
        _workorderSegmentId = config.WorkorderSegmentId ?? 0;
        _project1SegmentId = config.Project1SegmentId ?? 0;
        _project1ParentSegmentId = config.Project1ParentSegmentId ?? 0;

        _projectNumberSegmentId = config.ProjectNumberSegmentId ?? 0;
        _profitCenterSegmentId = config.ProfitCenterSegmentId ?? 0;

        _activeSubAccounts = activeSubAccounts;

        _segments = new List<SegmentValue>();
    }

    private SegmentValue Office { get; set; }

    public SegmentValue Workorder { get; private set; }

    public SegmentValue Project1 { get; private set; }

    public SegmentValue Project1Parent { get; private set; }

    public SegmentValue ProjectNumber { get; private set; }

    public SegmentValue ProfitCenter { get; private set; }

    /// <summary>
    /// Because the constructor turns null ids into 0, every HasValue check here is true, so all six
    /// segments are always added in this order; unused ones carry id 0 and a null value.
    /// </summary>
    private void MapValues()
    {
        if (_officeSegmentId.HasValue)
        {
            _segments.Add(Office);
        }

        if (_workorderSegmentId.HasValue)
        {
            _segments.Add(Workorder);
        }

        if (_project1SegmentId.HasValue)
        {
            _segments.Add(Project1);
        }

        if (_project1ParentSegmentId.HasValue)
        {
            _segments.Add(Project1Parent);
        }

        if (_projectNumberSegmentId.HasValue)
        {
            _segments.Add(ProjectNumber);
        }

        if (_profitCenterSegmentId.HasValue)
        {
            _segments.Add(ProfitCenter);
        }
    }

    /// <summary>
    /// Office comes from the invoice head and the rest from the line; a null head or line returns
    /// an empty array.
    /// </summary>
    public SegmentValue[] MapCustomerInvoice(XElement head, XContainer line)
    {
        _segments.Clear();

        if (head == null || line == null)
        {
            return _segments.ToArray();
        }

        // Each Set call overwrites its matching property, so no value from a previous invoice
        // carries over into this one.
        this.SetOffice(head.Element("int_office")?.Value);

        this.SetWorkorder(line.Element("int_workorder")?.Value);

        this.SetProject1(line.Element("int_project1")?.Value);

        this.SetProject1Parent(line.Element("int_project1_parent")?.Value);

        this.SetProjectNumber(line.Element("str_project")?.Value);

        this.SetProfitCenter(line.Element("str_profitcentre")?.Value);

        this.MapValues();

        // ToArray returns a copy, so the caller's array is unaffected when the next call clears
        // the list.
        return _segments.ToArray();
    }

    /// <summary>
    /// Reads every value from the line, and reads the profit centre from an element spelled
    /// differently from the one used for customer invoices.
    /// </summary>
    public SegmentValue[] MapSupplierInvoice(XContainer line)
    {
        _segments.Clear();

        if (line == null)
        {
            return _segments.ToArray();
        }

        this.SetOffice(line.Element("int_office")?.Value);

        this.SetWorkorder(line.Element("int_workorder")?.Value);

        this.SetProject1(line.Element("int_project1")?.Value);

        this.SetProject1Parent(line.Element("int_project1_parent")?.Value);

        this.SetProjectNumber(line.Element("str_project")?.Value);

        this.SetProfitCenter(line.Element("str_profit_centre")?.Value);

        this.MapValues();

        return _segments.ToArray();
    }

    private void SetOffice(string value)
    {
        Office = GetSubAccount(_officeSegmentId, value, nameof(Office));
    }

    private void SetWorkorder(string value)
    {
        Workorder = GetSubAccount(_workorderSegmentId, value, nameof(Workorder));
    }

    private void SetProject1(string value)
    {
        Project1 = GetSubAccount(_project1SegmentId, value, nameof(Project1));
    }

    private void SetProjectNumber(string value)
    {
        ProjectNumber = GetSubAccount(_projectNumberSegmentId, value, nameof(ProjectNumber));
    }

    private void SetProfitCenter(string value)
    {
        ProfitCenter = GetSubAccount(_profitCenterSegmentId, value, nameof(ProfitCenter));
    }

    private void SetProject1Parent(string value)
    {
        Project1Parent = GetSubAccount(_project1ParentSegmentId, value, nameof(Project1Parent));
    }

    /// <summary>
    /// Id 0 yields a null value with no lookup. Otherwise the length comes from the first active
    /// subaccount with that segment id, and First throws if none exists. With length 4: null or
    /// empty gives "0000", "12" gives "0012", "1234" stays as it is, and "12345" throws.
    /// </summary>
    private SegmentValue GetSubAccount(int? segmentId, string value, string subAccountName)
    {
        var parsedSegmentId =
            segmentId.GetValueOrDefault();

        if (parsedSegmentId == 0)
        {
            return new SegmentValue(parsedSegmentId, null);
        }

        var length = _activeSubAccounts.First(x => x.segmentId == parsedSegmentId).length;

        if (string.IsNullOrEmpty(value))
        {
            return new SegmentValue(parsedSegmentId, new string(PADDING_CHAR, length)); // If no value is present, we should send PADDED 0
        }

        if (value.Length > length)
        {
            throw new Exception($"Value ({value}) of sub account {subAccountName} is longer than length configured ({length}) in Visma.net.");
        }

        if (value.Length < length)
        {
            value = value.PadLeft(length, PADDING_CHAR); // Pad in front with '0'
        }

        return new SegmentValue(parsedSegmentId, value);
    }
}

/// <summary>
/// Pairs a segment id with its padded value; Value is null when the id is 0.
/// </summary>
public struct SegmentValue
{
    public int SegmentId { get; set; }

    public string Value { get; set; }

    public SegmentValue(int segmentId, string value)
    {
        SegmentId = segmentId;

        Value = value;
    }
}
