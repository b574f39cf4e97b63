/*
 * Builds one TimeReportSplitter per source time report. Each splitter gets the shared splitting
 * service, quantity strategy and logger, together with the report, target workorders and split
 * config of that call. TimeReportSplittingSync calls Create for each source report and then calls
 * SplitTimeReport on the result.
 */
using System;
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.TimeReportSplitting;
using ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting.QuantityAggregation;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public class TimeReportSplitterFactory : ITimeReportSplitterFactory
    {
        private readonly ITimeReportSplittingService _splittingService;

        private readonly IQuantityAggregatorStrategy _quantityStrategy;

        /// <summary>
        /// The logger is typed to the TimeReportSplitter category because it is handed on to each
        /// splitter.
        /// </summary>
        private readonly ILogger<TimeReportSplitter> _logger;

        public TimeReportSplitterFactory
        (
            ITimeReportSplittingService splittingService,
            IQuantityAggregatorStrategy quantityStrategy,
            ILogger<TimeReportSplitter> logger
        )
        {
            _splittingService = splittingService;
            _quantityStrategy = quantityStrategy;
            _logger = logger;
        }

        public ITimeReportSplitter Create
        (
            ISourceTimeReportModelResult sourceTimeReport,
            List<ITargetWorkorderModelResult> targetWorkorders,
            ITimeReportSplittingConfigModelResult sourceSplitConfig
        )
        {
            // Null arguments throw ArgumentNullException before any splitter exists; an empty
            // workorder list is accepted.
            sourceTimeReport = sourceTimeReport ?? throw new ArgumentNullException(nameof(sourceTimeReport));
            targetWorkorders = targetWorkorders ?? throw new ArgumentNullException(nameof(targetWorkorders));
            sourceSplitConfig = sourceSplitConfig ?? throw new ArgumentNullException(nameof(sourceSplitConfig));

            return new TimeReportSplitter(_splittingService, _quantityStrategy, _logger, sourceTimeReport, targetWorkorders, sourceSplitConfig);
        }

    }
}
