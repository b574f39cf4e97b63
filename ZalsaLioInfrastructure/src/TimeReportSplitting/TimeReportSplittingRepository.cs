/*
 * Data access for splitting approved time reports from source workorders onto target workorders,
 * with geofence zones and GPS tracking deciding the split. The read methods return active
 * splitting configurations, source time reports not yet split, target workorders, report lines
 * with quantities and tracking ids, and GPS coordinates matched against target zones. The copy
 * methods each insert a copy of a source row and return the new id, and that id is the target of
 * the next copy: report id to line, line id to tracking, tracking id to GPS.
 * SetSourceTimeReportAsSplit then marks the source report as processed, so GetSourceTimeReports
 * stops returning it. Every public method opens and disposes its own context and materializes its
 * results inside it, so calls share only the options and logger.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    public class TimeReportSplittingRepository : ITimeReportSplittingRepository
    {
        private readonly ISystemOptions _systemOptions;
        private readonly ILogger _logger;
        /// <summary>
        /// Batch size for the coordinate copy in CopyGps(int, int): pending inserts are flushed
        /// with SaveChanges every this many coordinates instead of once per row.
        /// </summary>
        private const int DB_SAVE_CHANGES_INTERVAL = 500;
        /// <summary>
        /// Values of int_type on a time report splitting link; the raw SQL in
        /// GetCoordinatesByTrackingId uses the literal 1 for Target, so the two must stay equal.
        /// </summary>
        private enum SourceTargetEnum
        {
            Source = 0,
            Target = 1
        }
        /// <summary>
        /// Values of TimeReport.Split: reports with New or a null Split are picked up as unsplit,
        /// and Processed is written once a report has been split.
        /// </summary>
        private enum SplitEnum
        {
            New = 0,
            Processed = 1
        }
        /// <summary>
        /// Values of the int switches on a time report splitting (int_overhead_splitsetting, int_skipgeofencing).
        /// </summary>
        private enum IsActive
        {
            No = 0,
            Yes = 1
        }

        /// <summary>
        /// Only the connection string and the logger are kept; no context lives beyond a single
        /// call.
        /// </summary>
        public TimeReportSplittingRepository(ISystemOptions systemOptions, ILogger<TimeReportSplittingRepository> logger)
        {
            _systemOptions = systemOptions;
            _logger = logger;
        }

        /// <summary>
        /// Loads the source report as a tracked entity, rewrites its split reference, workorder,
        /// timestamps and split state, then Add switches it to Added, so SaveChanges inserts a new
        /// row and leaves the source row unchanged. The id read back after saving is returned as
        /// the copy's id. An unknown source id throws KeyNotFoundException before anything is
        /// written.
        /// </summary>
        public int CopyTimeReport(ICopyTimeReportDto dto)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var timeReport = db.TimeReport.FirstOrDefault(x => x.Id == dto.SourceTimeReportId);

                if (timeReport is null)
                {
                    throw new KeyNotFoundException(string.Format("{0} with Id: {1} not found.", nameof(TimeReport), dto.SourceTimeReportId));
                }

                timeReport.SplitReference = dto.SourceTimeReportId;
                timeReport.WorkorderId = dto.TargetWorkorderId;
                timeReport.Modified = timeReport.Created = DateTime.Now;
                // The copy starts as New (0), so it is a candidate for a later split like any
                // unsplit report.
                timeReport.Split = 0;

                var targetTimeReport = db.TimeReport.Add(timeReport);

                db.SaveChanges();

                LogInfo($"Copied time report id '{dto.SourceTimeReportId}' to '{targetTimeReport.Id}', target workorder id '{dto.TargetWorkorderId}'.");

                return targetTimeReport.Id;
            }
        }

        /// <summary>
        /// Same copy-by-re-adding pattern as CopyTimeReport, applied to one line: the copy is moved
        /// to TargetTimeReportId and gets the DTO's quantities. When an overhead article is given,
        /// its number, name and imported number and name replace the source line's article. Without
        /// one, the copy keeps the source line's article.
        /// </summary>
        public int CopyTimeReportLine(ICopyTimeReportLineDto dto)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var timeReportLine = db.timereport_line.FirstOrDefault(x => x.id == dto.SourceTimeReportLineId);

                if (timeReportLine is null)
                {
                    throw new KeyNotFoundException(string.Format("{0} with Id: {1} not found.", nameof(timereport_line), dto.SourceTimeReportLineId));
                }

                if (dto.OverheadArticle is not null)
                {
                    IArticleDto a = dto.OverheadArticle;
                    timeReportLine.str_article_no = a.ArticleNumber;
                    timeReportLine.str_name = a.Name;
                    timeReportLine.str_imported_articleno = a.ImportedArticleNumber;
                    timeReportLine.str_imported_name = a.ImportedName;
                }

                timeReportLine.dec_quantity = dto.Quantity;
                timeReportLine.dec_trackingquantity = dto.TrackingQuantity;

                timeReportLine.int_timereport = dto.TargetTimeReportId;

                timeReportLine.time_modified = timeReportLine.time_created = DateTime.Now;

                var targetTimeReportLine = db.timereport_line.Add(timeReportLine);

                db.SaveChanges();

                LogInfo($"Copied time report line id '{dto.SourceTimeReportLineId}' to '{targetTimeReportLine.id}', target time report id '{dto.TargetTimeReportId}'.");

                return targetTimeReportLine.id;
            }
        }

        /// <summary>
        /// Reads the TIMEREPORT tracking row without change tracking, so Add sees a detached entity
        /// and inserts it as a new row pointing at the target line. A tracking id that exists with
        /// another resource type counts as not found and throws.
        /// </summary>
        public int CopyTracking(ICopyTrackingDto dto)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var trackingTimeReport = db.tracking.AsNoTracking()
                    .FirstOrDefault(t => t.id == dto.SourceTrackingId && t.int_resourcetype == (int)ResourceType.TIMEREPORT);

                if (trackingTimeReport is null)
                {
                    throw new KeyNotFoundException(string.Format("{0} with Id: {1} not found.", nameof(tracking), dto.SourceTrackingId));
                }

                trackingTimeReport.int_resource = dto.TargetTimeReportLineId;

                trackingTimeReport.time_modified = trackingTimeReport.time_created = DateTime.Now;

                var targetTracking = db.tracking.Add(trackingTimeReport);

                db.SaveChanges();

                LogInfo($"Copied tracking with id '{dto.SourceTrackingId}' to '{targetTracking.id}', time report line id '{dto.TargetTimeReportLineId}'.");

                return targetTracking.id;
            }
        }

        /// <summary>
        /// Copies the given GPS rows in a single INSERT ... SELECT, setting int_resource to the
        /// target tracking id and taking every other column from the source row. Example: ids [5,
        /// 9] build "VALUES (5),(9)", the CTE joins those ids to gps, and two rows are inserted and
        /// logged as affected. The id list goes into the SQL text, so at least one id must be
        /// passed for the VALUES clause to be valid.
        /// </summary>
        public void CopyGps(ICopyGpsDto dto)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Allows the command to run for up to 90 seconds.
                db.Database.CommandTimeout = 90;
                int rowsAffected = db.Database.ExecuteSqlCommand(
                    @"WITH gps_id_cte -- common table expression
                    AS (
	                    SELECT *
	                    FROM (
		                    VALUES " + string.Join(",", dto.SourceCoordinateIds.Select(i => $"({i})")) + @"
                            ) AS x(id)
                        )
                    INSERT INTO gps(
                        int_resource,
                        dec_latitude,
                        dec_longitude,
                        time_timestamp,
                        dec_heading,
                        dec_speed,
                        int_resourcetype,
                        int_salesman,
                        int_flags,
                        int_workorder,
                        int_processed,
                        time_received,
                        int_satellites,
                        int_gsmsignal,
                        int_voltage,
                        dec_temperature,
                        str_badge,
                        int_speedlimit
                    )
                    SELECT @intResource AS int_resource,
                        gps.dec_latitude,
                        gps.dec_longitude,
                        gps.time_timestamp,
                        gps.dec_heading,
                        gps.dec_speed,
                        gps.int_resourcetype,
                        gps.int_salesman,
                        gps.int_flags,
                        gps.int_workorder,
                        gps.int_processed,
                        gps.time_received,
                        gps.int_satellites,
                        gps.int_gsmsignal,
                        gps.int_voltage,
                        gps.dec_temperature,
                        gps.str_badge,
                        gps.int_speedlimit
                    FROM gps
                    JOIN gps_id_cte ON gps_id_cte.id = gps.id",
                    new SqlParameter("@intResource", dto.TargetTrackingId));

                LogInfo($"Copied {rowsAffected} coordinates to tracking id: {dto.TargetTrackingId}.");
            }
        }

        /// <summary>
        /// Copy all GPS from source to target.
        /// </summary>
        /// <param name="sourceTrackingId">Source tracking id.</param>
        /// <param name="targetTrackingId">Target tracking id.</param>
        public void CopyGps(int sourceTrackingId, int targetTrackingId)
        {
            // Copies every TRACKING-type coordinate of the source tracking to the target within
            // one transaction. If anything throws before Commit, disposing the transaction rolls
            // back all the inserts, including the batches already saved.
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                using (var trans = db.Database.BeginTransaction())
                {
                    int saveCounter = 0;
                    // Change detection and validation are switched off during the bulk insert and
                    // the previous settings are restored in finally, whatever the outcome.
                    var oldAutoDetectChanges = db.Configuration.AutoDetectChangesEnabled;
                    var oldValidateOnSave = db.Configuration.ValidateOnSaveEnabled;
                    try
                    {
                        db.Configuration.AutoDetectChangesEnabled = false;
                        db.Configuration.ValidateOnSaveEnabled = false;

                        // The source rows are read without change tracking and fully loaded before
                        // the loop, so adding them back as new entities does not interfere with
                        // the query.
                        foreach (var coordinate in db.gps.AsNoTracking().Where(g => g.int_resource == sourceTrackingId && g.int_resourcetype == (int)ResourceType.TRACKING).ToList())
                        {
                            coordinate.int_resource = targetTrackingId;
                            db.gps.Add(coordinate);

                            // The post-increment makes the first check see 0, so the first
                            // coordinate is saved on its own and later batches are flushed at
                            // counts 500, 1000 and so on. For 1200 coordinates that gives saves
                            // after rows 1, 501 and 1001, plus the final save below for the last
                            // 199.
                            if (saveCounter++ % DB_SAVE_CHANGES_INTERVAL == 0)
                            {
                                db.SaveChanges();
                            }
                        }

                        db.SaveChanges();
                        trans.Commit();

                        LogInfo($"Copied all coordinates from tracking id: {sourceTrackingId} to {targetTrackingId}.");
                    }
                    finally
                    {
                        db.Configuration.AutoDetectChangesEnabled = oldAutoDetectChanges;
                        db.Configuration.ValidateOnSaveEnabled = oldValidateOnSave;
                    }
                }
            }
        }

        /// <summary>
        /// ToList runs the projection before the context is disposed; returning the bare query
        /// would fail on enumeration.
        /// </summary>
        public IEnumerable<ITimeReportLineDtoResult> GetTimeReportLines(int timeReportId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.timereport_line.Where(x => x.int_timereport == timeReportId).Select(TimeReportLineDtoResult.Projection).ToList();
            }
        }

        /// <summary>
        /// Joins TIMEREPORT-type tracking rows to the given line and returns the first tracking id.
        /// When the line has no tracking, FirstOrDefault yields 0 instead of throwing.
        /// </summary>
        public int GetTrackingId(int timeReportLineId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.tracking.Where(t => t.int_resourcetype == (int)ResourceType.TIMEREPORT)
                    .Join(
                        db.timereport_line.Where(trl => trl.id == timeReportLineId),
                        t => t.int_resource,
                        trl => trl.id,
                        (t, trl) => t.id).FirstOrDefault();
            }
        }

        /// <summary>
        /// Returns one entry per line of the given time report, not of a single line. A null
        /// quantity becomes 0, while the tracking quantity is passed through unchanged, including
        /// null.
        /// </summary>
        public IEnumerable<ITimeReportLineQuantityDtoResult> GetQuantityForTimeReportLine(int timeReportId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.timereport_line
                    .Where(timereportLine => timereportLine.int_timereport == timeReportId)
                    .Select(x => new TimeReportLineQuantityDtoResult
                    {
                        Id = x.id,
                        Quantity = x.dec_quantity ?? 0m,
                        TrackingQuantity = x.dec_trackingquantity
                    })
                    .ToList();
            }
        }

        /// <summary>
        /// Every GPS point of the tracking is returned in timestamp order, whether or not it lies
        /// in a zone. The full outer join with "gps_geo.id IS NOT NULL" keeps all points and drops
        /// zones that matched no point. A point outside every zone of the active splitting's target
        /// workorders gets a null ResourceId, and a point inside two zones appears twice.
        /// ResourceType echoes the requested shape resource type, by default WORKORDER, even for
        /// unmatched points.
        /// </summary>
        public IEnumerable<ICoordinateDtoResult> GetCoordinatesByTrackingId(int trackingId, int timeReportSplittingId, int resourceType = (int)ResourceType.WORKORDER)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                //Join to find gps coordinates that lies inside a workorder's geofence.
                return db.Database.SqlQuery<CoordinateDtoResult>(
                    @"SELECT
                        gps_geo.id AS GpsId,
                        @trackingId AS TrackingId,
                        gps_geo.dec_longitude AS Longitude,
                        gps_geo.dec_latitude AS Latitude,
                        gps_geo.time_timestamp AS Timestamp,
                        active_geoshape.int_resource AS ResourceId,
                        @geoShapeResourceType AS ResourceType
                    FROM (
	                    SELECT geoshape.id, geoshape.int_resource, geoshape.geo_shape
	                    FROM geoshape
	                    JOIN timereport_splitting_link AS tsl ON tsl.int_workorder = geoshape.int_resource
	                    JOIN timereport_splitting AS ts ON ts.id = tsl.int_timereport_splitting
	                    WHERE geoshape.int_resourcetype = @geoShapeResourceType
		                    AND ISNULL(geoshape.bit_deleted, 0) = 0 -- the web marks a removed zone as deleted
		                    AND ts.id = @timeReportSplittingId
		                    AND ts.int_active = 1 -- splitting is active
		                    AND tsl.int_type = 1 -- int_workorder is target
	                    ) AS active_geoshape
                    FULL OUTER JOIN (
	                    SELECT id, time_timestamp, dec_latitude, dec_longitude, GEOGRAPHY::Point(gps.dec_latitude, gps.dec_longitude, 4326) AS geo_point
	                    FROM gps with(nolock)
	                    WHERE gps.int_resource = @trackingId
                            AND gps.int_resourcetype = @trackingResourceType
	                    ) AS gps_geo ON geo_point.STIntersects(active_geoshape.geo_shape) = 1
                    WHERE gps_geo.id IS NOT NULL
                    ORDER BY gps_geo.time_timestamp;",
                    new SqlParameter("@trackingId", trackingId),
                    new SqlParameter("@timeReportSplittingId", timeReportSplittingId),
                    new SqlParameter("@trackingResourceType", (int)ResourceType.TRACKING),
                    new SqlParameter("@geoShapeResourceType", resourceType)).ToList();
            }
        }

        /// <summary>
        /// Finds the TIMEREPORT tracking of the line and delegates to GetCoordinatesByTrackingId
        /// with the default WORKORDER shape type. A line without tracking is logged and yields an
        /// empty sequence, not an exception.
        /// </summary>
        public IEnumerable<ICoordinateDtoResult> GetCoordinatesFromTimeReportLine(int timeReportLineId, int timeReportSplittingId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var trackingId = db.tracking.FirstOrDefault(t => t.int_resource == timeReportLineId && t.int_resourcetype == (int)ResourceType.TIMEREPORT)?.id;

                if (!trackingId.HasValue)
                {
                    _logger.LogInformation($"{nameof(trackingId)} for {nameof(timeReportLineId)} '{timeReportLineId}' not found.");
                    return Enumerable.Empty<ICoordinateDtoResult>();
                }
                else
                {
                    return GetCoordinatesByTrackingId(trackingId.Value, timeReportSplittingId);
                }
            }
        }

        /// <summary>
        /// Returns the Source links of every splitting whose Active equals 1, each with its
        /// splitting's configuration. A null workorder or group id becomes 0, and the int switches
        /// count as enabled only when equal to IsActive.Yes, so any other value reads as false.
        /// </summary>
        public IEnumerable<ISourceWorkorderDtoResult> GetSourceWorkorders()
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.TimeReportSplittingLink
                    .Include(tl => tl.TimeReportSplitting)
                    .Where(tl => tl.TimeReportSplitting.Active == 1 && tl.Type == (int)SourceTargetEnum.Source)
                    .Select(x => new SourceWorkorderDtoResult
                    {
                        WorkorderId = x.WorkorderId ?? 0,
                        GroupId = x.GroupId ?? 0,
                        Config = new TimeReportSplittingConfigDtoResult
                        {
                            Name = x.TimeReportSplitting.Name,
                            Active = x.TimeReportSplitting.Active == 1,
                            OverheadSplitEnabled = x.TimeReportSplitting.OverheadSplitSetting == (int)IsActive.Yes,
                            OverheadArticleNumber = x.TimeReportSplitting.OverheadArticleNumber,
                            OverheadMargin = x.TimeReportSplitting.OverheadMargin ?? 0,
                            SkipGeofencing = x.TimeReportSplitting.SkipGeofencing == (int)IsActive.Yes
                        }
                    })
                    .ToList();
            }
        }

        /// <summary>
        /// Target links of the group are inner-joined to Workorder, so a link whose workorder row
        /// is missing is dropped. A null share becomes 0% and a null company becomes 0.
        /// </summary>
        public IEnumerable<ITargetWorkorderDtoResult> GetAllTargetWorkordersForSplitId(int timeReportSplitId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.TimeReportSplittingLink
                    .Where(t => t.GroupId == timeReportSplitId && t.Type == (int)SourceTargetEnum.Target)
                    .Join(db.Workorder,
                    link => link.WorkorderId, workorder => workorder.Id,
                    (link, workorder) => new TargetWorkorderDtoResult
                    {
                        GroupId = timeReportSplitId,
                        WorkorderId = workorder.Id,
                        OverheadDistributionPercentage = link.PercentageShare ?? 0m,
                        WorkorderCompanyId = workorder.CompanyId ?? 0
                    }
                    )
                    .ToList();
            }
        }

        /// <summary>
        /// Unlike GetAllTargetWorkordersForSplitId, this keeps only target workorders that have at
        /// least one geoshape, matched on the shape's ResourceId alone. A workorder with several
        /// shapes would give identical rows, which Distinct collapses to one per link.
        /// </summary>
        public IEnumerable<ITargetWorkorderDtoResult> GetTargetWorkorders(ISourceWorkorderDto sourceWorkorder)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                //This query joins target workorders with their time report splitting link and their geoshape.
                return (from linkShape in
                            db.TimeReportSplittingLink.Where(t => t.GroupId == sourceWorkorder.GroupId && t.Type == (int)SourceTargetEnum.Target)
                            .Join(db.GeoShapes,
                                timeReportSplittingLink => timeReportSplittingLink.WorkorderId, geoShape => geoShape.ResourceId,
                                (timeReportSplittingLink, geoShape) => new
                                {
                                    GroupId = timeReportSplittingLink.GroupId ?? 0,
                                    WorkorderId = (int)geoShape.ResourceId,
                                    OverheadDistributionPercentage = timeReportSplittingLink.PercentageShare ?? 0,
                                    MinutesRequiredInZone = timeReportSplittingLink.MinutesRequiredInZone,
                                    ApplyMinimumChargeAfterwards = timeReportSplittingLink.ApplyMinimumChargeAfterwards,
                                }
                            )

                        //Then join that workorder id with the workorder id in the time report splitting link, to get the connected workorder.
                        join workorder in db.Workorder on linkShape.WorkorderId equals workorder.Id
                        select new TargetWorkorderDtoResult
                        {
                            // A null link group id was already mapped to 0 in the inner
                            // projection.
                            GroupId = linkShape.GroupId,
                            WorkorderId = linkShape.WorkorderId,
                            OverheadDistributionPercentage = linkShape.OverheadDistributionPercentage,
                            WorkorderCompanyId = workorder.CompanyId ?? 0,
                            MinutesRequiredInZoneToRegisterAsWork = linkShape.MinutesRequiredInZone,
                            ApplyMinimumAfterwards = linkShape.ApplyMinimumChargeAfterwards
                        }).Distinct().ToList();
            }
        }

        /// <summary>
        /// Picks the workorder's reports that are Approved and whose Split is New or null; reports
        /// marked Processed by SetSourceTimeReportAsSplit are excluded.
        /// </summary>
        public IEnumerable<ISourceTimeReportDtoResult> GetSourceTimeReports(int workorderId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.TimeReport.Where(x => x.WorkorderId == workorderId && (x.Split == (int)SplitEnum.New || x.Split == null) && x.Status == (int)TimereportStatus.Approved).Select(x => new SourceTimeReportDtoResult
                {
                    WorkorderId = x.WorkorderId,
                    TimeReportId = x.Id
                }).ToList();
            }
        }

        /// <summary>
        /// Returns every point of the tracking ordered by timestamp, with no zone check. Null
        /// coordinates become 0, a null timestamp becomes default(DateTime), and ResourceId always
        /// equals trackingId because of the filter.
        /// </summary>
        public IEnumerable<ICoordinateDtoResult> GetAllCoordinatesForTracking(int trackingId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.gps.Where(g => g.int_resource == trackingId && g.int_resourcetype == (int)ResourceType.TRACKING)
                    .Select(c => new CoordinateDtoResult
                    {
                        GpsId = c.id,
                        Latitude = c.dec_latitude ?? 0m,
                        Longitude = c.dec_longitude ?? 0m,
                        ResourceId = (int?)(c.int_resource ?? 0),
                        ResourceType = c.int_resourcetype ?? 0,
                        Timestamp = c.time_timestamp ?? default,
                        TrackingId = trackingId
                    }).OrderBy(c => c.Timestamp).ToList();
            }
        }

        /// <summary>
        /// Left-joins the article to its imported link for the company and then to the company's
        /// imported article, so a missing link or imported article gives empty strings, not a
        /// missing result. Only an unknown article number throws KeyNotFoundException.
        /// </summary>
        public IArticleDtoResult GetArticleForOverhead(string articleNumber, int companyId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.article.Where(a => a.str_no == articleNumber).SelectMany(
                article => db.article_imported_link.Where(ail => article.id == ail.int_article && ail.int_company == companyId).DefaultIfEmpty(),
                (article, articleImportedLink) => new
                {
                    article,
                    articleImportedLink
                }).SelectMany(articleLink => db.imported_article.Where(ia => articleLink.articleImportedLink.int_company == ia.int_company && articleLink.articleImportedLink.str_imported_articleno == ia.str_no).Where(ia => ia.int_company == companyId).DefaultIfEmpty(),
                (articleLink, importedArticle) => new ArticleDtoResult
                {
                    Name = articleLink.article.str_name,
                    ArticleNumber = articleLink.article.str_no,
                    ImportedArticleNumber = importedArticle.str_no ?? string.Empty,
                    ImportedName = importedArticle.str_name ?? string.Empty,
                }
                ).FirstOrDefault() ?? throw new KeyNotFoundException($"Overhead article with article number '{articleNumber}' not found.");
            }
        }

        /// <summary>
        /// Attaches a stub holding only the id and marks Split alone as modified, so the UPDATE
        /// writes just that column without loading the row. If no row has that id, the update
        /// affects nothing and SaveChanges throws.
        /// </summary>
        public void SetSourceTimeReportAsSplit(int timeReportId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var timeReport = db.TimeReport.Attach(new TimeReport { Id = timeReportId });
                timeReport.Split = (int)SplitEnum.Processed;
                db.Entry(timeReport).Property(tr => tr.Split).IsModified = true;

                // Validation is switched off for this save because the stub carries only Id and
                // Split; the previous setting is restored afterwards.
                bool oldValidateOnSaveEnabled = db.Configuration.ValidateOnSaveEnabled;
                try
                {
                    db.Configuration.ValidateOnSaveEnabled = false;
                    db.SaveChanges();
                }
                finally
                {
                    db.Configuration.ValidateOnSaveEnabled = oldValidateOnSaveEnabled;
                }
            }
        }

        /// <summary>
        /// Resolves the unit in three lookups: the id of the "timereport_button" property, the
        /// button number on the line's TIMEREPORT tracking, and the object_value parameter for that
        /// property and button. First throws InvalidOperationException when any lookup finds
        /// nothing.
        /// </summary>
        public string GetUnit(int timeReportLineId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var objectPropertyId = db.object_property.First(x => x.str_name == "timereport_button").id;
                var buttonNumber = db.tracking.First(x => x.int_resourcetype == (int)ResourceType.TIMEREPORT && x.int_resource == timeReportLineId).int_button;
                return db.object_value.First(x => x.int_property == objectPropertyId && x.int_no == buttonNumber).str_parameter;
            }
        }

        /// <summary>
        /// Maps the line's int_unit through the object_value rows of the 'article_unit' property.
        /// No row gives KeyNotFoundException, and more than one row makes SingleOrDefault throw
        /// InvalidOperationException.
        /// </summary>
        public string GetArticleUnitParameter(int timeReportLineId)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.Database.SqlQuery<string>(
                    @"SELECT ov.str_parameter
                    FROM timereport_line AS trl
                    JOIN object_property op ON op.str_name = 'article_unit'
                    JOIN object_value AS ov ON ov.int_property = op.id AND ov.int_no = trl.int_unit
                    WHERE trl.id = @timeReportLineId",
                new SqlParameter("@timeReportLineId", timeReportLineId)).SingleOrDefault() ?? throw new KeyNotFoundException($"Failed to get article unit parameter for {nameof(timeReportLineId)} '{timeReportLineId}'.");
            }
        }

        public IDictionary<string, int> GetArticleForTimeReportLines(IEnumerable<int> timeReportLineIds)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Keyed by article number: lines sharing an article give the first (lowest id) of
                // them, and a line without an article number is left out.
                return db.timereport_line.Where(l => timeReportLineIds.Contains(l.id) && l.str_article_no != null).Select(l => new
                {
                    Article = l.str_article_no,
                    TimeReportLineId = l.id
                }).AsEnumerable().GroupBy(l => l.Article).ToDictionary(g => g.Key, g => g.Min(l => l.TimeReportLineId));
            }
        }

        /// <summary>
        /// Calls to this method are compiled only when the DEBUG_DISABLED symbol is defined; once
        /// enabled, every SQL statement the context sends is written to the debug output.
        /// </summary>
        [Conditional("DEBUG_DISABLED")]
        private void DatabaseDebugLogQuery(Entities db)
        {
            db.Database.Log = s => System.Diagnostics.Debug.Write(s);
        }

        /// <summary>
        /// Every copy method reports its source and target ids through this at information level.
        /// </summary>
        private void LogInfo(string logData)
        {
            _logger.LogInformation(logData);
        }
    }
}
