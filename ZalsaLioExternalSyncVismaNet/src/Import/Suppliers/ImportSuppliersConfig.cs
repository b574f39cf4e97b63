/*
 * Supplies the supplier import's settings from ExternalSyncConfig and turns Parameter9 into a
 * payment method map. ParsePaymentMethodMappings splits the text on commas and drops empty pieces.
 * It assigns the first trimmed piece to the key Bankgiro and the second to Postgiro, ignoring any
 * further pieces; null or empty input gives an empty map.
 */
using System;
using System.Text.RegularExpressions;
using System.Linq;
using System.Collections.Generic;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Suppliers;

public class ImportSuppliersConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;
    private readonly DateTime _hardCodedStartDateForImport;

    public ImportSuppliersConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
        _hardCodedStartDateForImport = new DateTime(2020, 1, 1); 
    }

    public int CompanyId => _config.Company();

    public bool Resync => _config.IsResync();

    public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);

    public IDictionary<string, string> PaymentMethods => ParsePaymentMethodMappings(_config.Parameter9);

    private static IDictionary<string, string> ParsePaymentMethodMappings(string? input)
    {
        if (string.IsNullOrEmpty(input))
            return new Dictionary<string, string>();

        // Example: " ABC ,,DEF,GHI" keeps " ABC ", "DEF" and "GHI" once the empty piece is
        // dropped, giving Bankgiro "ABC" and Postgiro "DEF". A whitespace-only piece is kept and
        // trims to an empty value.
        var split = Regex.Split(input, ",")
            .Where(x => string.IsNullOrEmpty(x) == false)
            .ToList();

        var returnDictionary = new Dictionary<string, string>();
        
        if (split.Count > 0)
            returnDictionary["Bankgiro"] = split[0].Trim();
        
        if (split.Count > 1)
            returnDictionary["Postgiro"] = split[1].Trim();

        return returnDictionary;
    }
}
