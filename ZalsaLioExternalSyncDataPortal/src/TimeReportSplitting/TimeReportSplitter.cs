/*
 * Splits one source time report into new time reports on a group of target workorders.
 * SplitTimeReport picks the path. When geofencing is skipped, every line quantity is shared out by
 * overhead percentages. Otherwise each line's tracking coordinates are cut into zone segments per
 * workorder by a TrackingStateMachine, with key -1 holding overhead, and too-short segments are
 * moved to overhead. Lines with unmodified tracking quantity are then split by zone time, and the
 * remaining lines by percentages. Quantities are rounded up to the article's unit precision, and
 * each filled target report marks the source as split.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using ZalsaLio.Core.Services.TimeReportSplitting;
using ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation;
using ZalsaLio.Core.Types.Extensions;
using Microsoft.Extensions.Logging;
using Exception = System.Exception;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting;

/// <summary>
/// One instance serves one source report: the report, its target workorders and the split config
/// come in through the constructor and are read by every step; the first target workorder's GroupId
/// is used as the splitting group id.
/// </summary>
public class TimeReportSplitter : ITimeReportSplitter
{
    private readonly ITimeReportSplittingService _splittingService;
    private readonly IQuantityAggregatorStrategy _quantityStrategy;
    private readonly ILogger<TimeReportSplitter> _logger;
    private readonly ISourceTimeReportModelResult _sourceTimeReport;
    /// <summary>
    /// CreateTimeReports looks workorders up by id in this list even when it is given another list,
    /// so matched ids must appear here.
    /// </summary>
    private readonly List<ITargetWorkorderModelResult> _targetWorkorders;
    private readonly ITimeReportSplittingConfigModelResult _sourceSplitConfig;

    public TimeReportSplitter(ITimeReportSplittingService splittingService,
        IQuantityAggregatorStrategy quantityStrategy, ILogger<TimeReportSplitter> logger,
        ISourceTimeReportModelResult sourceTimeReport,
        List<ITargetWorkorderModelResult> targetWorkorders,
        ITimeReportSplittingConfigModelResult sourceSplitConfig)
    {
        _splittingService = splittingService;
        _quantityStrategy = quantityStrategy;
        _logger = logger;
        _sourceTimeReport = sourceTimeReport;
        _targetWorkorders = targetWorkorders;
        _sourceSplitConfig = sourceSplitConfig;
    }

    /// <summary>
    /// Returns true when either pass produced any matching line, meaning at least one target report
    /// was or could be filled.
    /// </summary>
    public bool SplitTimeReport()
    {
        // we use the overhead distribution that is related to the source time report
        // the source time report is the first target workorder, since the source workorder might be deactivated
        var overheadDistribution = _targetWorkorders.ToDictionary(t => t.WorkorderId,
            t => t.OverheadDistributionPercentage);

        // this happens if the source workorder config is inactive.
        if (_sourceSplitConfig.SkipGeofencing)
        {
            LogHelper.LogInfo("SkipGeofencing is enabled. Skipping geofencing.", _logger);
            return DistributeQuantitiesOverAllTargetWorkorders();
        }

        LogHelper.LogInfo($"Processing time report splitting id: {_targetWorkorders[0].GroupId}", _logger);
        // Step 1: Process time report lines and get matching tracking data
        var processedLines = ProcessTimeReportLines().ToList();
        // Both passes are run into variables before the results are combined, so the second split
        // still runs when the first one returned true.
        var resultWithTrackingQuantity = SplitWithTracking(processedLines, overheadDistribution);
        var resultWithoutTrackingQuantity = SplitWithoutTracking(processedLines, overheadDistribution);
        return resultWithoutTrackingQuantity || resultWithTrackingQuantity;
    }

    private bool SplitWithTracking(List<IProcessedTimeReportLineModelResult> processedLines,
        Dictionary<int, decimal> overheadDistribution)
    {
        // Only these lines are split by time spent in each zone; the other pass handles lines
        // whose tracking quantity was modified or that have no tracking.
        var linesWithTrackingQuantity = processedLines
            .Where(line => line.HasUnmodifiedTrackingQuantity()).ToList();

        // Returning false tells SplitTimeReport that this pass created nothing, and
        // CreateTimeReports is never called with an empty list.
        if (linesWithTrackingQuantity.None())
        {
            return false;
        }

        LogHelper.LogInfo("Splitting time report lines with tracking.", _logger);
        return CreateTimeReports(linesWithTrackingQuantity, _targetWorkorders, overheadDistribution);
    }

    private bool SplitWithoutTracking(List<IProcessedTimeReportLineModelResult> processedLines,
        Dictionary<int, decimal> overheadDistribution)
    {
        var linesWithoutTrackingQuantity = processedLines
            .Where(line => line.HasModifiedQuantityOrNoTracking()).ToList();

        if (linesWithoutTrackingQuantity.None())
        {
            return false;
        }

        LogHelper.LogInfo("Splitting time report lines without tracking.", _logger);
        // If only some lines lack tracking, only those lines are distributed, over the targets
        // already loaded. If every line lacks tracking, all target workorders of the group are
        // fetched instead.
        if (linesWithoutTrackingQuantity.Count != processedLines.Count)
        {
            return DistributeQuantities(_targetWorkorders, overheadDistribution,
                linesWithoutTrackingQuantity.Select(line => line.SourceTimeReportLineId).ToHashSet());
        }

        // Here every processed line lacks tracking, so no line filter is passed and all line
        // quantities of the source report are distributed.
        return DistributeQuantitiesOverAllTargetWorkorders();
    }

    /// <summary>
    /// Splits each source line quantity by the normalised overhead shares and rounds each share up
    /// separately. For example, shares 0.6 and 0.4 of 8 with precision 0.25 give 4.8 → 5.0 and 3.2
    /// → 3.25, so the total can exceed the source. When overhead splitting is disabled, every share
    /// is 0, nothing is created and the method returns false. Given lineIds, only those lines are split.
    /// </summary>
    internal bool DistributeQuantities(List<ITargetWorkorderModelResult> targetWorkorders,
        Dictionary<int, decimal> overheadDistribution, HashSet<int>? lineIds = null)
    {
        _logger.LogInformation("DistributeQuantities()");
        // Shares are normalised over every workorder in the given dictionary, so with 30 and 20
        // percent they become 0.6 and 0.4 of each line.
        var overhead = CalculateOverheadDistribution(overheadDistribution, overheadDistribution.Keys.ToHashSet());
        var hasMatches = false;
        foreach (var targetWorkorder in targetWorkorders)
        {
            var quantitiesToDistribute = new List<(int Id, decimal Quantity)>();
            // Line quantities are fetched again for each target workorder and narrowed to lineIds
            // when a filter was given.
            var lineQuantities = _splittingService
                .GetQuantityForTimeReportLine(_sourceTimeReport.TimeReportId)
                .Where(lineQuantity => lineIds == null || lineIds.Contains(lineQuantity.Id));
            foreach (var lineQuantity in lineQuantities)
            {
                // The indexer has no fallback, so every target workorder must be a key of
                // overheadDistribution. A zero share skips the whole workorder.
                if (overhead[targetWorkorder.WorkorderId] <= 0)
                {
                    continue;
                }

                hasMatches = true;
                var distributedQuantity = overhead[targetWorkorder.WorkorderId] * lineQuantity.Quantity;
                quantitiesToDistribute.Add((lineQuantity.Id, distributedQuantity));
            }

            // A target report is only created when this workorder received at least one line
            // share.
            if (quantitiesToDistribute.Any())
            {
                var targetTimeReportId = _splittingService.CreateTimeReport(_sourceTimeReport.TimeReportId,
                    targetWorkorder.WorkorderId);
                foreach (var tuple in quantitiesToDistribute)
                {
                    // Precision is per source line because each line can carry a different article
                    // unit.
                    var quantityPrecision = _splittingService.GetArticleUnitPrecision(tuple.Id);
                    var minimumChargeableQuantity = CalculateMinimumChargeableQuantity(tuple.Quantity,
                        quantityPrecision);

                    // When the config names an overhead article, it is looked up within the target
                    // workorder's company and attached to the new line.
                    if (!string.IsNullOrWhiteSpace(_sourceSplitConfig.OverheadArticleNumber))
                    {
                        var overheadArticle = _splittingService.GetArticleForOverhead(
                            _sourceSplitConfig.OverheadArticleNumber,
                            targetWorkorder.WorkorderCompanyId);
                        CreateTimeReportLine(tuple.Id, targetTimeReportId, minimumChargeableQuantity,
                            overheadArticle: overheadArticle);
                    }
                    else
                    {
                        CreateTimeReportLine(tuple.Id, targetTimeReportId, minimumChargeableQuantity);
                    }
                }

                // The source is marked as split once a target report holds its lines, as in CreateTimeReports.
                _splittingService.SetSourceTimeReportAsSplit(_sourceTimeReport.TimeReportId);
            }
        }

        return hasMatches;
    }

    /// <summary>
    /// For each source line, loads its coordinates for the group, builds a map from workorder id to
    /// coordinate segments, moves too-short segments to key -1, and wraps the result with the
    /// line's ids and quantities.
    /// </summary>
    internal IEnumerable<IProcessedTimeReportLineModelResult> ProcessTimeReportLines()
    {
        _logger.LogInformation($"Processing lines on time report: {_sourceTimeReport.TimeReportId}.");
        var processedMatchingData = new List<IProcessedTimeReportLineModelResult>();
        // The group id comes from the first loaded target, so _targetWorkorders must not be empty.
        var timeReportSplittingId = _targetWorkorders[0].GroupId;
        var lines = _splittingService.GetTimeReportLines(_sourceTimeReport.TimeReportId);
        foreach (var line in lines)
        {
            _logger.LogInformation($"Processing time report line: {line.Id}");
            var trackingCoordinates =
                _splittingService.GetCoordinatesFromTimeReportLine(line.Id, timeReportSplittingId).ToList();
            _logger.LogInformation($"Processing tracking id: {trackingCoordinates.FirstOrDefault()?.TrackingId}");
            // A single coordinate without a ResourceId marks an untracked line. Such a line gets
            // only an empty overhead entry, so it is still counted and distributed without tracking.
            var result = trackingCoordinates.Count == 1 && trackingCoordinates.First().ResourceId == null
                ? new Dictionary<int, IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>>> {{-1, []}}
                : ProcessLine(trackingCoordinates.ToArray());
            // Runs for untracked lines too. With only the -1 key present, its loop has nothing to
            // prune.
            ReassignTooShortSegmentsToOverhead(result);
            processedMatchingData.Add(new ProcessedTimeReportLineModelResult()
            {
                SourceWorkorderId = _sourceTimeReport.WorkorderId,
                SourceTimeReportId = _sourceTimeReport.TimeReportId,
                SourceTimeReportLineId = line.Id,
                SourceTimeReportLineArticleNumber = line.ArticleNumber,
                SourceTrackingId = trackingCoordinates.FirstOrDefault()?.TrackingId ?? -1,
                Quantity = line.Quantity,
                TrackingQuantity = line.TrackingQuantity,
                CoordinateDictionary = result
            });
        }

        return processedMatchingData;
    }

    /// <summary>
    /// Changes the map in place. Each segment of a workorder whose zone stay is shorter than that
    /// workorder's MinutesRequiredInZoneToRegisterAsWork is moved into the overhead entry -1.
    /// </summary>
    private void ReassignTooShortSegmentsToOverhead(
        Dictionary<int, IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>>> result)
    {
        // Build a map: workorderId -> effective minimum TimeSpan
        var minByWorkorder = _targetWorkorders
            .Where(x => x.MinutesRequiredInZoneToRegisterAsWork > 0)
            .ToDictionary(
                t => t.WorkorderId,
                t => TimeSpan.FromMinutes(t.MinutesRequiredInZoneToRegisterAsWork)
            );

        // Only act on workorders we actually have a minimum for
        var workorderKeysToPrune = result.Keys.Where(k => k != -1).ToList();

        // Workorders with a threshold of zero or less are absent from minByWorkorder, so their
        // segments are never pruned.
        foreach (var key in workorderKeysToPrune)
        {
            if (!minByWorkorder.TryGetValue(key, out var minTimeInZone))
            {
                continue;
            }

            var segments = result[key];
            var keep = new List<IReadOnlyCollection<ICoordinateModelResult>>();
            var shortCircuit = new List<IReadOnlyCollection<ICoordinateModelResult>>();

            foreach (var segment in segments)
            {
                // Duration runs from first to last coordinate. With a 5-minute threshold,
                // 10:00:00–10:03:30 lasts 3.5 minutes and moves to overhead, and a one-coordinate
                // segment lasts zero and always moves.
                var duration = segment.Last().Timestamp - segment.First().Timestamp;
                if (duration < minTimeInZone)
                {
                    shortCircuit.Add(segment);
                    _logger.LogDebug(
                        $"Workorder {key}: segment {segment.First().Timestamp:HH:mm:ss}–{segment.Last().Timestamp:HH:mm:ss} " +
                        $"({duration.TotalMinutes:F1} min) reassigned to overhead (threshold: {minTimeInZone.TotalMinutes:F1} min).");
                }
                else
                {
                    keep.Add(segment);
                }
            }

            // The key stays even when keep is empty. CreateTimeReports then finds zero minutes in
            // zone and disqualifies that workorder.
            result[key] = keep;

            // The -1 entry built by ProcessLine comes from ToList, so the cast to List below holds
            // for it. The untracked path has no other keys and never reaches here.
            if (shortCircuit.Any())
            {
                if (!result.TryGetValue(-1, out var overheadSegments))
                {
                    overheadSegments = new List<IReadOnlyCollection<ICoordinateModelResult>>();
                    result[-1] = overheadSegments;
                }

                ((List<IReadOnlyCollection<ICoordinateModelResult>>)overheadSegments).AddRange(shortCircuit);
            }
        }
    }


    /// <summary>
    /// Runs the tracking state machine over one line's coordinates. Its first callback makes sure a
    /// workorder key exists, and its second records a run of coordinates as an ArraySegment over
    /// the same array, so no coordinates are copied.
    /// </summary>
    private Dictionary<int, IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>>> ProcessLine(
        ICoordinateModelResult[] trackingCoordinates)
    {
        // -1 is seeded so every result has an overhead entry, which
        // CreateOverheadTimeReportLineCreateModels indexes without checking.
        var matchSectionsDictionary =
            new Dictionary<int, List<ArraySegment<ICoordinateModelResult>>> {{-1, []}};
        var stateMachine = new TrackingStateMachine(key =>
            {
                if (matchSectionsDictionary.ContainsKey(key) == false)
                {
                    matchSectionsDictionary[key] = [];
                }
            },
            (key, coordinates, start, count) => matchSectionsDictionary[key].Add(
                new ArraySegment<ICoordinateModelResult>(coordinates, start, count)),
            trackingCoordinates, TimeSpan.FromMinutes(_sourceSplitConfig.OverheadMargin));
        // Next advances the machine until it returns false. All results arrive through the
        // callbacks above.
        while (stateMachine.Next())
        {
            // Processing the state machine.
        }

        // ArraySegment implements IReadOnlyCollection, so each segment is exposed as a read-only
        // coordinate collection.
        return matchSectionsDictionary.ToDictionary(kvp => kvp.Key, kvp => {
            return (IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>>)kvp.Value
                .Select(a => (IReadOnlyCollection<ICoordinateModelResult>)a).ToList();
        });
    }

    /// <summary>
    /// Reloads every target workorder of the group from the service and distributes by their own
    /// percentages, instead of using the list given to the constructor.
    /// </summary>
    private bool DistributeQuantitiesOverAllTargetWorkorders()
    {
        var targetWorkorders = _splittingService.GetAllTargetWorkordersForSplitId(_targetWorkorders.First().GroupId)
            .ToList();

        // Checked before ToDictionary so duplicates raise a message listing the ids, rather than
        // ToDictionary's generic duplicate-key error.
        EnsureTargetWorkordersAreUnique(targetWorkorders);

        var overheadDistribution =
            targetWorkorders.ToDictionary(t => t.WorkorderId, t => t.OverheadDistributionPercentage);

        return DistributeQuantities(targetWorkorders, overheadDistribution);

        void EnsureTargetWorkordersAreUnique(List<ITargetWorkorderModelResult> workorders)
        {
            var ids = workorders.Select(w => w.WorkorderId).ToArray();
            var checker = new HashSet<int>(ids.Length); // pre-size

            // if Add(id) == false, that id is a duplicate
            var duplicates = ids.Where(id => !checker.Add(id)).ToArray();

            if (duplicates.Any())
            {
                throw new InvalidOperationException(
                    $"Duplicate target workorders are not allowed: {string.Join(", ", duplicates)}");
            }
        }
    }

    /// <summary>
    /// Builds an empty create model for every target workorder, then fills it line by line with
    /// zone-based lines and, when enabled, overhead lines. It finally creates reports only for
    /// models that received lines and returns whether any were created.
    /// </summary>
    internal bool CreateTimeReports(
        List<IProcessedTimeReportLineModelResult> processedTimeReportLines,
        List<ITargetWorkorderModelResult> targetWorkorders,
        Dictionary<int, decimal> overheadDistribution)
    {
        _logger.LogInformation("CreateTimeReports()");
        // First throws on an empty list. The caller only calls this with at least one line.
        var sourceTimeReportId = processedTimeReportLines.First().SourceTimeReportId;

        var timeReportCreateModels = CreateTimeReportCreateModels(targetWorkorders, sourceTimeReportId);

        var targetWorkordersByArticle = GetTargetWorkordersByArticle(processedTimeReportLines);

        // Tracks workorders that got zero children due to minimum time-in-zone threshold.
        // Their overhead shares are redistributed to other workorders.
        var disqualifiedWorkorders = new HashSet<int>();

        // Kept for -1 processing: updated on each match iteration so the last match's distribution is available.
        Dictionary<string, Dictionary<int, decimal>>? effectiveDistributionByArticle = null;

        foreach (var processedTimeReportLine in processedTimeReportLines)
        {
            // Only real workorder keys are split by zone time here; the -1 overhead entry is
            // handled below.
            var matchedTargetWorkorders = processedTimeReportLine.CoordinateDictionary.Keys
                .Where(key => key != -1).ToHashSet();

            _logger.LogWarning(
                $"Can't match zone with source time report {processedTimeReportLine.SourceTimeReportId}. Splitting skipped.");

            var quantityPrecision =
                _splittingService.GetArticleUnitPrecision(processedTimeReportLine.SourceTimeReportLineId);

            foreach (var targetWorkorderId in matchedTargetWorkorders)
            {
                var coordinateGroups = processedTimeReportLine.CoordinateDictionary[targetWorkorderId];
                var targetWorkorder = _targetWorkorders.First(t => t.WorkorderId == targetWorkorderId);
                // Sums segment durations. For example, 10:00–10:20 and 11:00–11:05 give 25
                // minutes.
                var totalMinutesInZone = coordinateGroups.Sum(s => (s.Last().Timestamp - s.First().Timestamp).TotalMinutes);
                var minimumTimeInZone = targetWorkorder.MinutesRequiredInZoneToRegisterAsWork;

                // The disqualified set lives across all lines, so once a workorder falls below its
                // minimum on one line, it also gets no overhead on later lines.
                if (minimumTimeInZone > 0 && totalMinutesInZone < minimumTimeInZone)
                {
                    _logger.LogDebug(
                        $"Workorder {targetWorkorderId}: total time in zone {totalMinutesInZone:F1} min " +
                        $"is below required {minimumTimeInZone} min. Skipping time report creation and overhead.");
                    disqualifiedWorkorders.Add(targetWorkorderId);
                    continue;
                }

                // For example, with precision 1 and segment quantities 0.3 and 0.4, aggregating
                // first gives 0.7, which rounds to 1, while rounding each segment gives 1 + 1 = 2.
                if (targetWorkorder.ApplyMinimumAfterwards)
                {
                    // Aggregate ALL coordinate groups together first, then apply minimum rounding once
                    var aggregatedQuantity =
                        GetQuantityForTimeReportLine(processedTimeReportLine, coordinateGroups);
                    _logger.LogDebug(
                        $"Workorder {targetWorkorderId}: summed {coordinateGroups.Count} segments to total quantity {aggregatedQuantity:F2} before applying minimum charge.");
                    var finalQuantity =
                        CalculateMinimumChargeableQuantity(aggregatedQuantity, quantityPrecision);

                    // Indexing by workorder id requires every matched workorder to be in the
                    // targetWorkorders argument.
                    timeReportCreateModels[targetWorkorderId].TimeReportLines.Add(
                        new TimeReportLineCreateModel(processedTimeReportLine,
                            coordinateGroups.SelectMany(s => s).ToList(), finalQuantity));
                }
                else
                {
                    // Old behavior: apply minimum to each coordinate group individually
                    foreach (var coordinates in coordinateGroups)
                    {
                        var quantity = CalculateMinimumChargeableQuantity(
                            GetQuantityForTimeReportLine(processedTimeReportLine, [coordinates]),
                            quantityPrecision);
                        timeReportCreateModels[targetWorkorderId].TimeReportLines.Add(
                            new TimeReportLineCreateModel(processedTimeReportLine, coordinates, quantity));
                    }
                }
            }

            // The distribution is recomputed for each line because disqualifiedWorkorders can grow
            // as lines are processed.
            if (_sourceSplitConfig.OverheadSplitEnabled)
            {
                effectiveDistributionByArticle = GetEffectiveDistributionByArticle(processedTimeReportLines, 
                    targetWorkorders, overheadDistribution, targetWorkordersByArticle, disqualifiedWorkorders);
                // We don't modify a source time report line with overhead distribution of -1
                CreateOverheadTimeReportLineCreateModels(targetWorkorders, effectiveDistributionByArticle,
                    processedTimeReportLine, quantityPrecision, timeReportCreateModels, disqualifiedWorkorders);
            }
        }

        var result = false;
        // Models without lines are skipped, so no empty target report is created.
        foreach (var timeReportCreateModel in timeReportCreateModels.Values
                     .Where(m => m.TimeReportLines.Any()))
        {
            result = true;
            var targetTimeReportId = _splittingService.CreateTimeReport(
                timeReportCreateModel.SourceTimeReportId, timeReportCreateModel.TargetWorkorderId);
            foreach (var timeReportLine in timeReportCreateModel.TimeReportLines)
            {
                CreateTimeReportLine(timeReportLine, targetTimeReportId);
            }

            // Runs once per created target report, so the source is marked split as soon as any
            // report is filled.
            _splittingService.SetSourceTimeReportAsSplit(timeReportCreateModel.SourceTimeReportId);
        }

        return result;
    }

    /// <summary>
    /// One model per target workorder; ToDictionary throws if a workorder id repeats.
    /// </summary>
    private static Dictionary<int, TimeReportCreateModel> CreateTimeReportCreateModels(
        List<ITargetWorkorderModelResult> targetWorkorders,
        int sourceTimeReportId)
    {
        return targetWorkorders.ToDictionary(targetWorkorder => targetWorkorder.WorkorderId,
            targetWorkorder => new TimeReportCreateModel(sourceTimeReportId, targetWorkorder.WorkorderId));
    }

    /// <summary>
    /// Adds one overhead line per eligible workorder for a source line. The line's overhead
    /// segments are aggregated once, multiplied by that workorder's normalised share, and rounded
    /// up to precision.
    /// </summary>
    private void CreateOverheadTimeReportLineCreateModels(
        List<ITargetWorkorderModelResult> targetWorkorders,
        Dictionary<string, Dictionary<int, decimal>> effectiveDistributionByArticle,
        IProcessedTimeReportLineModelResult processedTimeReportLine, double precision,
        Dictionary<int, TimeReportCreateModel> timeReportCreateModels,
        HashSet<int> disqualifiedWorkorders)
    {
        // Every article of the processed lines has an entry, because
        // GetEffectiveDistributionByArticle walks all of them.
        var distribution = effectiveDistributionByArticle[processedTimeReportLine.SourceTimeReportLineArticleNumber];
        var overheadCoordinateGroups = processedTimeReportLine.CoordinateDictionary[-1];
        // Aggregate ALL overhead segments first, then apply minimum rounding once.
        // This avoids 10 x CalculateMinimumChargeableQuantity(0.1) = 10 x 10 = 100.
        var overheadAggregatedQuantity =
            GetQuantityForTimeReportLine(processedTimeReportLine, overheadCoordinateGroups);

        if (!_sourceSplitConfig.OverheadSplitEnabled)
        {
            return;
        }

        // Candidates are the union over all articles, but only workorders present in this
        // article's own distribution receive a share below.
        var targetWorkorderIds = effectiveDistributionByArticle.SelectMany(x => x.Value.Keys).ToHashSet();
        foreach (var targetWorkorder in targetWorkorders.Where(w => targetWorkorderIds.Contains(w.WorkorderId)))
        {
            // Skip workorders disqualified due to insufficient zone time —
            // their overhead was already redistributed to others by this point.
            if (disqualifiedWorkorders.Contains(targetWorkorder.WorkorderId))
            {
                _logger.LogDebug($"Workorder {targetWorkorder.WorkorderId}: skipped overhead due to insufficient zone time.");
                continue;
            }

            if (distribution.TryGetValue(targetWorkorder.WorkorderId, out var assignmentPercentage))
            {
                // For example, 2.0 overhead with a 0.25 share gives 0.5, which stays 0.5 at
                // precision 0.25.
                var quantity = overheadAggregatedQuantity * assignmentPercentage;
                if (quantity <= decimal.Zero)
                {
                    continue;
                }

                // Each overhead line carries all of the source line's overhead coordinates. No
                // overhead coordinates means no overhead line.
                var coordinates = overheadCoordinateGroups.SelectMany(s => s).ToList();
                if (coordinates.None())
                {
                    continue;
                }

                var finalQuantity =
                    CalculateMinimumChargeableQuantity(quantity, precision);

                if (!string.IsNullOrWhiteSpace(_sourceSplitConfig.OverheadArticleNumber))
                {
                    // The overhead article is looked up within the company of the workorder that
                    // receives the line.
                    var overheadWo = targetWorkorders.First(w =>
                        w.WorkorderId == targetWorkorder.WorkorderId);
                    var overheadArticle = _splittingService.GetArticleForOverhead(
                        _sourceSplitConfig.OverheadArticleNumber,
                        overheadWo.WorkorderCompanyId);
                    timeReportCreateModels[targetWorkorder.WorkorderId].TimeReportLines.Add(
                        new TimeReportLineCreateModel(processedTimeReportLine, coordinates, finalQuantity,
                            overheadArticle: overheadArticle));
                }
                else
                {
                    timeReportCreateModels[targetWorkorder.WorkorderId].TimeReportLines.Add(
                        new
                        TimeReportLineCreateModel(processedTimeReportLine, coordinates, finalQuantity));
                }
            }
        }
    }

    /// <summary>
    /// Groups lines by article number and unions their matched workorder ids. For example, lines
    /// A{3,5}, A{5,8} and B{} give A→{3,5,8} and B→{}.
    /// </summary>
    private static Dictionary<string, HashSet<int>>
        GetTargetWorkordersByArticle(List<IProcessedTimeReportLineModelResult> processedTimeReportLines)
    {
        return processedTimeReportLines
            .GroupBy(line => line.SourceTimeReportLineArticleNumber,
                line => line.CoordinateDictionary.Keys.Where(key => key != -1))
            .ToDictionary(grouping => grouping.Key,
                grouping => grouping.SelectMany(id => id).ToHashSet());
    }

    /// <summary>
    /// Picks which workorders share overhead for each article: those matched for that article,
    /// otherwise every workorder matched by any article, otherwise all targets. Their percentages
    /// are then normalised without the disqualified ones.
    /// </summary>
    private Dictionary<string, Dictionary<int, decimal>> GetEffectiveDistributionByArticle(
        List<IProcessedTimeReportLineModelResult> processedTimeReportLines,
        List<ITargetWorkorderModelResult> targetWorkorders,
        Dictionary<int, decimal> overheadDistribution,
        Dictionary<string, HashSet<int>> targetWorkordersByArticle,
        HashSet<int> disqualified)
    {
        var result = new Dictionary<string, Dictionary<int, decimal>>();
        foreach (var articleNumber in processedTimeReportLines.Select(x =>
                     x.SourceTimeReportLineArticleNumber))
        {
            HashSet<int> matchingWorkorders;
            if (targetWorkordersByArticle.TryGetValue(articleNumber, out var ids) && ids.Any())
            {
                matchingWorkorders = ids;
            }
            else if (targetWorkordersByArticle.Values.Any(workorderIds => workorderIds.Any()))
            {
                matchingWorkorders = targetWorkordersByArticle.Values.SelectMany(id => id).ToHashSet();
            }
            else
            {
                matchingWorkorders = targetWorkorders.Select(w => w.WorkorderId).ToHashSet();
            }

            var effectiveDistribution =
                CalculateOverheadDistribution(overheadDistribution, matchingWorkorders, disqualified);
            // A repeated article number gives the same inputs, so merging overwrites with equal
            // values and keeps the first dictionary instance.
            if (result.TryGetValue(articleNumber, out var existingDistribution))
            {
                foreach (var overheadDistributionModel in effectiveDistribution)
                {
                    existingDistribution[overheadDistributionModel.Key] = overheadDistributionModel.Value;
                }

                continue;
            }

            result[articleNumber] = effectiveDistribution;
        }

        return result;
    }

    /// <summary>
    /// Used by the percentage path. After creating the line, it copies the source tracking and its
    /// GPS data from the source tracking id onto the new line.
    /// </summary>
    private void CreateTimeReportLine(int sourceTimeReportLineId, int targetTimeReportId, decimal quantity,
        decimal? trackingQuantity = null, IArticleModelResult? overheadArticle = null)
    {
        var timeReportLineId = _splittingService.CreateTimeReportLine(sourceTimeReportLineId, targetTimeReportId,
            quantity, trackingQuantity, overheadArticle);

        //this is for those who don't track their resources
        var sourceTrackingId = _splittingService.GetTrackingId(sourceTimeReportLineId);
        // Ids below 1, including the -1 default, mean the source line has no tracking to copy.
        if (sourceTrackingId < 1)
        {
            return;
        }

        var trackingId = _splittingService.CreateTracking(sourceTrackingId, timeReportLineId);
        _splittingService.CreateGps(sourceTrackingId, trackingId);
    }

    /// <summary>
    /// Used by the zone path. It copies only the coordinates assigned to this line model into the
    /// new tracking, not the whole source track.
    /// </summary>
    private void CreateTimeReportLine(TimeReportLineCreateModel lineModel, int targetTimeReportId)
    {
        var timeReportLineId = _splittingService.CreateTimeReportLine(lineModel.SourceTimeReportLineId,
            targetTimeReportId,
            lineModel.Quantity, lineModel.TrackingQuantity, lineModel.OverheadArticle);

        //this is for those who don't track their resources
        if (lineModel.SourceTrackingId < 1)
        {
            return;
        }

        var trackingId =
            _splittingService.CreateTracking(lineModel.SourceTrackingId, timeReportLineId);
        _splittingService.CreateGps(trackingId,
            lineModel.Coordinates.Select(c => new CoordinateModel(c)));
    }

    /// <summary>
    /// Turns percentages into fractions that add up to 1 over the eligible workorders. For example,
    /// shares 30, 20 and 50 with the 50 disqualified give a sum of 50, so the fractions are 0.6 and
    /// 0.4.
    /// </summary>
    private Dictionary<int, decimal> CalculateOverheadDistribution(IDictionary<int, decimal> overheadDistribution,
        ISet<int> keys, HashSet<int>? disqualified = null)
    {
        // If overhead split is disabled, all workorders get 0%
        if (!_sourceSplitConfig.OverheadSplitEnabled)
        {
            return keys.ToDictionary(k => k, _ => 0m);
        }

        disqualified ??= [];

        // This total includes disqualified workorders, so the configuration check does not depend
        // on zone times.
        var totalPercentage = overheadDistribution
            .Where(x => keys.Contains(x.Key))
            .Sum(d => d.Value);

        if (totalPercentage <= 0)
        {
            throw new Exception(
                $"Invalid overhead configuration: The total overhead percentage shares for configured workorders is {totalPercentage}%. Either disable overhead splitting or configure overhead percentage to be greater than 0.");
        }

        var workordersWithoutDisqualifiedWorkorders = keys.Except(disqualified).ToHashSet();

        var distributionSum = overheadDistribution
            .Where(d => workordersWithoutDisqualifiedWorkorders.Contains(d.Key))
            .Sum(d => d.Value);

        // The sum after removing disqualified workorders must not exceed 100 percent.
        if (distributionSum > 100)
        {
            throw new OverflowException(
                $"The sum of overhead percentage shares for workorders " +
                $"'{string.Join(", ", workordersWithoutDisqualifiedWorkorders)}' is {distributionSum}%. Must be <= 100%.");
        }

        // Zero-share results, here and when splitting is disabled, cover every key, so callers
        // that index by workorder id still find an entry.
        if (distributionSum <= 0)
        {
            _logger.LogDebug("Overhead distribution skipped because even though the overhead distribution was correctly configured, none of the applicable workorders had any overhead distribution set on them.");
            return keys.ToDictionary(k => k, _ => 0m);
        }

        // Disqualified workorders are left out of the result. Each remaining key must exist in
        // overheadDistribution.
        return workordersWithoutDisqualifiedWorkorders.ToDictionary(k => k,
            v => overheadDistribution[v] / distributionSum);
    }

    /// <summary>
    /// The source line's unit selects the aggregator that turns coordinate segments into a
    /// quantity.
    /// </summary>
    private decimal GetQuantityForTimeReportLine(IProcessedTimeReportLineModelResult processedTimeReportLine,
        IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>> coordinateSegments)
    {
        var quantityType =
            _splittingService.GetUnit(processedTimeReportLine.SourceTimeReportLineId);
        var quantityAggregator = _quantityStrategy.GetAggregator(quantityType);
        return quantityAggregator.Aggregate(coordinateSegments);
    }

    /// <summary>
    /// Rounds up to the next multiple of precision. For example, 7 at precision 2 has remainder 1,
    /// giving 8. Precision must be non-zero, since decimal modulo by zero throws.
    /// </summary>
    private static decimal CalculateMinimumChargeableQuantity(decimal actualQuantity, double precision)
    {
        decimal decimalPrecision = Convert.ToDecimal(precision);
        // Find how much is left over
        decimal remainder = actualQuantity % decimalPrecision;
        // Exact multiples pass through unchanged. The result is then rounded to two decimals with
        // Math.Round's default to-even midpoint rule.
        return Math.Round(remainder == decimal.Zero ? actualQuantity : actualQuantity + decimalPrecision - remainder, 2);
    }
}
