/*
 * Reads the discount import's settings from the stored sync config, which is also handed to the
 * authentication base. Every property is computed on each read. A missing Company or Parameter1
 * therefore throws NullReferenceException only when CompanyId or Url is read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Discounts;

public class ImportDiscountsConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ImportDiscountsConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
    }

    public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");

    public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;

    public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);

    public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");

    /// <summary>
    /// Reparsed from Parameter5 on every access.
    /// </summary>
    public IEnumerable<string> Dimension => ParseDimensions(_config.Parameter5);

    /// <summary>
    /// Funktionaliteten används för att ta bort artiklar som har gått ut (Parameter 6 == 1).
    /// </summary>
    public bool DeleteArticlesWithEndingDate => _config.Parameter6 == "1";

    /// <summary>
    /// Splits on commas and drops empty pieces without trimming. For example, "A,,B" gives A and B,
    /// while " A" keeps its leading space. Null or empty input gives an empty sequence.
    /// </summary>
    private static IEnumerable<string> ParseDimensions(string input)
    {
        if (string.IsNullOrEmpty(input)) return Enumerable.Empty<string>();

        return Regex.Split(input, ",").ToList().Where(x => !string.IsNullOrEmpty(x));
    }
}
