/*
 * Settings for the customer import, layered on the connection settings: company id, resync flag,
 * fetch start and a lazily parsed set of attribute pairs that mark customers to skip.
 */
namespace ZalsaLio.ExternalSync.VismaNet.Import.Customers;

using ZalsaLio.Core.Types.__ExternalSync;

using System;
using System.Collections.Generic;

public class ImportCustomersConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    private readonly DateTime _hardCodedStartDateForImport;

    public ImportCustomersConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;

        _hardCodedStartDateForImport = new DateTime(2020, 1, 1); // We don't need anything older than 2020
    }

    private Dictionary<string, string> _ignoreCustomersWithAttributes;

    /// <summary>
    /// Customers with any matching attribute is skipped entirely.
    /// Format: "ATTR1=value1" or "ATTR1=value1;ATTR2=value2" or "ATTR1=value1;;ATTR2=value2"
    /// </summary>
    public Dictionary<string, string> IgnoreCustomersWithAttributes
    {
        get
        {
            // Parsed once from Parameter5 and cached, so later reads return the same dictionary.
            if (_ignoreCustomersWithAttributes != null)
            {
                return _ignoreCustomersWithAttributes;
            }
            _ignoreCustomersWithAttributes = ParseAttributes(_config.Parameter5);
            return _ignoreCustomersWithAttributes;
        }
    }

    /// <summary>
    /// Splits on ';', skips blank entries and any entry that does not split into exactly two parts
    /// on '=', and trims key and value; a later duplicate key overwrites an earlier one. Example:
    /// "A=1;;B = 2;C;D=1=2" gives A→1 and B→2.
    /// </summary>
    private static Dictionary<string, string> ParseAttributes(string parameter)
    {
        var result = new Dictionary<string, string>();
        if (string.IsNullOrWhiteSpace(parameter))
        {
            return result;
        }

        // Format: "ATTR1=value1;ATTR2=value2"
        var pairs = parameter.Split(';');
        foreach (var pair in pairs)
        {
            if (string.IsNullOrWhiteSpace(pair))
            {
                continue;
            }
            var parts = pair.Split('=');
            if (parts.Length == 2 && !string.IsNullOrWhiteSpace(parts[0]))
            {
                result[parts[0].Trim()] = parts[1].Trim();
            }
        }
        return result;
    }

    public int CompanyId => _config.Company();

    public bool Resync => _config.IsResync();

    /// <summary>
    /// A resync, a missing sync date or a sync date before the fixed start date all yield the fixed
    /// start date; otherwise the last sync date is used.
    /// </summary>
    public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);
}
