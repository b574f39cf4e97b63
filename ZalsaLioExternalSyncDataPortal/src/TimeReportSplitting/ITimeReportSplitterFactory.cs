/*
 * Contract that builds a splitter from one source time report, its target work orders and a
 * splitting configuration.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public interface ITimeReportSplitterFactory
    {
        ITimeReportSplitter Create(ISourceTimeReportModelResult sourceTimeReport, List<ITargetWorkorderModelResult> targetWorkorders, ITimeReportSplittingConfigModelResult sourceSplitConfig);
    }
}
