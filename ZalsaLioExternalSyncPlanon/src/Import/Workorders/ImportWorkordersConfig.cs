/*
 * Maps the numbered parameters of an external sync configuration to workorder import settings, on
 * top of the Planon authentication settings from the base class. The excluded buildings
 * (Parameter8, one per line) and the workorder statuses (Parameter16, comma-separated) are parsed
 * once, in the constructor. Both are trimmed and upper-cased, with blank entries dropped. The
 * other properties read the configuration on each access.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Planon.Import.Workorders;

public class ImportWorkordersConfig : PlanonAuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ImportWorkordersConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
        BuildingsExcludedFromTrimming = ParseBuildingsExcludedFromTrimming(config.Parameter8);
        WorkorderStatuses = ParseWorkorderStatuses(config.Parameter16);
    }

    public int CompanyId => _config.Company ?? throw new ArgumentNullException();
    /// <summary>
    /// The last sync time is used unless a resync is requested or the sync time is missing or
    /// MinValue. In that case the creation time is used, or MinValue. No lower bound is applied
    /// here.
    /// </summary>
    public DateTime? FetchFrom => GetFetchFrom();
    public string DefaultValues => _config.Parameter7;
    public List<string> BuildingsExcludedFromTrimming { get; private set; }
    public Uri MelroroBaseUrl => new Uri(_config.Parameter9);
    public string ValbeTraKey => _config.Parameter10;
    /// <summary>
    /// True only for exactly "1", so "true" or " 1" both read as false. The same holds for
    /// Parameter12.
    /// </summary>
    public bool UpdateIfWorkorderAlreadyExists => _config.Parameter11 == "1";
    public bool ExistingProjectRequired => _config.Parameter12 == "1";
    public string SystemName => !String.IsNullOrWhiteSpace(_config.Parameter13) ? _config.Parameter13 : "Planon";
    public string DefaultProject => _config.Parameter14;
    public string WorkorderType => _config.Parameter15;
    public List<string> WorkorderStatuses { get; private set; }

    private DateTime GetFetchFrom() => _config.Resync || !_config.Sync.HasValue || _config.Sync.Value == DateTime.MinValue ? _config.Created.GetValueOrDefault(DateTime.MinValue) : _config.Sync.Value;

    private List<string> ParseBuildingsExcludedFromTrimming(string parameter)
    {
        if (string.IsNullOrWhiteSpace(parameter))
            return new List<string>();

        return parameter.Split('\n')
            .Where(s => !string.IsNullOrWhiteSpace(s))
            .Select(s => s.Trim().ToUpperInvariant())
            .ToList();
    }

    private List<string> ParseWorkorderStatuses(string parameter)
    {
        if (string.IsNullOrWhiteSpace(parameter))
            return new List<string>();

        // "acc, Rea ," gives ["ACC", "REA"]. Run compares these with at most the first three
        // characters of a status, so an entry longer than three characters never matches.
        return parameter.Split(',')
            .Where(s => !string.IsNullOrWhiteSpace(s))
            .Select(s => s.Trim().ToUpperInvariant())
            .ToList();
    }
}
