/*
 * Splits time reports across workorders. Query methods read source and target workorders, reports,
 * lines, quantities and GPS coordinates from the repository and wrap each DTO in a model result.
 * The Create methods build copy DTOs at four levels (report, line, tracking and GPS), and each
 * takes a target id from the level above, so a report is copied first and each returned id feeds
 * the next level. The remaining methods compute time and distance spent in an area and parse the
 * unit and precision from an article's parameter string.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class TimeReportSplittingService : ITimeReportSplittingService
    {
        public TimeReportSplittingService(ITimeReportSplittingRepository timeReportSplittingRepository, ILogger<TimeReportSplittingService> logger)
        {
            _timeReportSplittingRepository = timeReportSplittingRepository;
            _logger = logger;
        }

        private readonly ITimeReportSplittingRepository _timeReportSplittingRepository;
        private readonly ILogger<TimeReportSplittingService> _logger;

        /// <summary>
        /// The Select is deferred, so wrappers are created on enumeration and created again each
        /// time. GetSourceTimeReports, GetTimeReportLines and the coordinate queries work the same
        /// way.
        /// </summary>
        public IEnumerable<ISourceWorkorderModelResult> GetSourceWorkorders()
        {
            var workorders = _timeReportSplittingRepository.GetSourceWorkorders();
            return workorders.Select(x => new SourceWorkorderModelResult(x));
        }

        public IEnumerable<ISourceTimeReportModelResult> GetSourceTimeReports(int workorderId)
        {
            var timeReports = _timeReportSplittingRepository.GetSourceTimeReports(workorderId);
            return timeReports.Select(x => new SourceTimeReportModelResult(x));
        } 

        public IEnumerable<ITargetWorkorderModelResult> GetAllTargetWorkordersForSplitId(int timeReportSplitId)
        {
            var targetWorkorders = _timeReportSplittingRepository.GetAllTargetWorkordersForSplitId(timeReportSplitId);

            // ToList reads the repository sequence immediately and builds the wrappers once,
            // unlike the deferred queries.
            return targetWorkorders.Select(x => new TargetWorkorderModelResult(x)).ToList();
        }

        public IEnumerable<ITargetWorkorderModelResult> GetTargetWorkorders(ISourceWorkorderModel sourceWorkorder)
        {
            // The source workorder model is wrapped in SourceWorkorderDto so the repository
            // receives its group and workorder ids through the DTO interface. The result is then
            // materialised with ToList.
            return _timeReportSplittingRepository.GetTargetWorkorders(new SourceWorkorderDto(sourceWorkorder))
                .Select(x => new TargetWorkorderModelResult(x))
                .ToList();
        }

        public int GetTrackingId(int timeReportLineId) =>
            _timeReportSplittingRepository.GetTrackingId(timeReportLineId);

        public IArticleModelResult GetArticleForOverhead(string articleNumber, int companyId)
        {
            var article = _timeReportSplittingRepository.GetArticleForOverhead(articleNumber, companyId);
            return new ArticleModelResult(article);
        }

        public void SetSourceTimeReportAsSplit(int timeReportId)
        {
            _timeReportSplittingRepository.SetSourceTimeReportAsSplit(timeReportId);
        }

        public IEnumerable<ITimeReportLineModelResult> GetTimeReportLines(int timeReportTimeReportId)
        {
            return _timeReportSplittingRepository.GetTimeReportLines(timeReportTimeReportId)
                .Select(m => new TimeReportLineModelResult(m));
        }

        public IEnumerable<ICoordinateModelResult> GetCoordinatesFromTimeReportLine(int timeReportLineId, int timeReportSplittingId)
        {
            return _timeReportSplittingRepository
                .GetCoordinatesFromTimeReportLine(timeReportLineId, timeReportSplittingId)
                .Select(c => new CoordinateModelResult(c));
        } 

        public int CreateTimeReport(int sourceTimeReportId, int targetWorkorderId)
        {
            var copyTimeReportDto = new CopyTimeReportDto(sourceTimeReportId, targetWorkorderId);
            return _timeReportSplittingRepository.CopyTimeReport(copyTimeReportDto);
        }

        public int CreateTimeReportLine(int sourceTimeReportLineId, int targetTimeReportId, decimal quantity, decimal? trackingQuantity = null, IArticleModelResult overheadArticle = null)
        {
            // A null overhead article is passed on as a null ArticleDto. Otherwise the model is
            // wrapped so the repository reads its numbers and names through IArticleDto.
            ArticleDto articleDto = overheadArticle == null
                ? null
                : new ArticleDto(overheadArticle);

            var copyTimeReportLineDto = new CopyTimeReportLineDto
            {
                SourceTimeReportLineId = sourceTimeReportLineId,
                TargetTimeReportId = targetTimeReportId,
                Quantity = quantity,
                TrackingQuantity = trackingQuantity,
                OverheadArticle = articleDto
            };
            return _timeReportSplittingRepository.CopyTimeReportLine(copyTimeReportLineDto);
        }

        public int CreateTracking(int sourceTrackingId, int targetTimeReportLineId)
        {
            var copyTrackingDto = new CopyTrackingDto
            {
                SourceTrackingId = sourceTrackingId,
                TargetTimeReportLineId = targetTimeReportLineId
            };

            return _timeReportSplittingRepository.CopyTracking(copyTrackingDto);
        }

        public void CreateGps(int targetTrackingId, IEnumerable<ICoordinateModel> coordinateIds)
        {
            // SourceCoordinateIds is a deferred projection of GpsId over the given coordinates, so
            // it is evaluated when the repository enumerates it, not here.
            var copyGpsDto = new CopyGpsDto
            {
                TargetTrackingId = targetTrackingId,
                SourceCoordinateIds = coordinateIds.Select(x => x.GpsId)
            };

           _timeReportSplittingRepository.CopyGps(copyGpsDto);
        }

        /// <summary>
        /// This overload copies by tracking ids alone and leaves the choice of coordinates to the
        /// repository, while the other overload passes an explicit set of GPS ids.
        /// </summary>
        public void CreateGps(int sourceTrackingId, int targetTrackingId)
        {            
            _timeReportSplittingRepository.CopyGps(sourceTrackingId, targetTrackingId);
        }

        public IEnumerable<ITimeReportLineQuantityModelResult> GetQuantityForTimeReportLine(int timeReportId)
        {
            return _timeReportSplittingRepository.GetQuantityForTimeReportLine(timeReportId)
                .Select(quantityModel => new TimeReportLineQuantityModelResult(quantityModel));
        }

        public IEnumerable<ICoordinateModelResult> GetAllCoordinatesForTracking(int trackingId)
        {
            return _timeReportSplittingRepository.GetAllCoordinatesForTracking(trackingId)
                .Select(c => new CoordinateModelResult(c));
        }

        /// <summary>
        /// Returns exitTime minus entryTime as a TimeSpan, e.g. 10:00 to 10:30 gives 00:30:00. An
        /// exit before the entry yields a negative span.
        /// </summary>
        public TimeSpan CalculateSecondsInArea(DateTime entryTime, DateTime exitTime)
        {
            return exitTime.Subtract(entryTime);
        }

        /// <summary>
        /// Adds up the kilometre distances between consecutive points in the order they are
        /// enumerated, so the result depends on the input being ordered. Empty or single-point
        /// input gives 0. A null entry is skipped and also becomes the previous point, so for A,
        /// null, B neither pair is counted and the result is 0.
        /// </summary>
        public decimal CalculateDistanceInArea(IEnumerable<ICoordinateModel> coordinates)
        {
            double distance = 0;
            ICoordinateModel previousCoordinate = null;
            foreach (var coordinate in coordinates)
            {
                if (previousCoordinate != null && coordinate != null)
                {
                    distance += Distance((double)previousCoordinate.Latitude, (double)previousCoordinate.Longitude, (double)coordinate.Latitude, (double)coordinate.Longitude, 'K');
                }
                previousCoordinate = coordinate;
            }

            return Convert.ToDecimal(distance);
        }

        /// <summary>
        /// Calculates the distance between two lat, long
        /// </summary>
        private static double Distance(double latitude1, double longitude1, double latitude2, double longitude2, char unit = 'K')
        {
            if ((latitude1.Equals(latitude2)) && (longitude1.Equals(longitude2)))
            {
                return 0;
            }

            var lon = longitude1 - longitude2;
            // Spherical law of cosines: the cosine of the central angle between the two points,
            // computed from their latitudes and the longitude difference.
            var dist = Math.Sin(DegreesToRadians(latitude1)) * Math.Sin(DegreesToRadians(latitude2)) + Math.Cos(DegreesToRadians(latitude1)) * Math.Cos(DegreesToRadians(latitude2)) * Math.Cos(DegreesToRadians(lon));
            // Rounding can push the cosine slightly outside [-1, 1], where Math.Acos returns NaN,
            // so clamping keeps nearby points at a finite distance.
            dist = Math.Acos(Math.Max(-1.0, Math.Min(1.0, dist)));
            dist = RadiansToDegrees(dist);
            // Degrees times 60 gives nautical miles, at one arc minute each, and times 1.1515
            // gives statute miles. For example, one degree of latitude gives 60 × 1.1515 = 69.09
            // miles, which the 'K' case turns into about 111.19 km.
            dist = dist * 60 * 1.1515;

            // Any unit other than 'K' or 'N' leaves the value in statute miles.
            // CalculateDistanceInArea always passes 'K'.
            switch (unit)
            {
                // Kilometers
                case 'K':
                    dist = dist * 1.609344;
                    break;
                // Nautical miles
                case 'N':
                    dist = dist * 0.8684;
                    break;
            }

            return dist;
        }

        /*::  This function get the radian value             :*/
        /*::  It converts decimal degrees to radians             :*/
        static double DegreesToRadians(double deg)
        {
            return (deg * Math.PI / 180.0);
        }
        /*::  This function converts radians to decimal degrees :*/
        static double RadiansToDegrees(double rad)
        {
            return (rad / Math.PI * 180.0);
        }

        public string GetUnit(int timeReportLineId)
        {
            // The unit string is a list of key=value pairs separated by '&'. The first pair that
            // starts with "type=" decides the result, e.g. "type=km&precision=0.1" gives "km", and
            // with no such pair the result is "marker".
            var articleUnit = _timeReportSplittingRepository.GetUnit(timeReportLineId)
                .Split('&');

            var unitParameter = articleUnit.FirstOrDefault(s => s.StartsWith("type="));

            if (string.IsNullOrEmpty(unitParameter))
            {
                return "marker";
            }

            var splitParameter = unitParameter.Split('=');

            // Last takes the text after the final '=', so "type=" alone gives an empty string
            // rather than the default, and "type=a=b" gives "b".
            return splitParameter.Last();
        }

        /// <summary>
        /// Gets the article unit parameter precision and parses it as a double
        /// </summary>
        public double GetArticleUnitPrecision(int timeReportLineId)
        {
            var parameterString = _timeReportSplittingRepository.GetArticleUnitParameter(timeReportLineId);
            // The \b stops keys such as "xprecision" from matching, and the capture ends at '&' or
            // '#'. The loop keeps the last match, so "precision=1&precision=0,5" yields "0,5".
            var match = Regex.Match(parameterString, @"\bprecision=([^&#]+)");
            var precision = String.Empty;
            while (match.Success) {
              precision = match.Groups[1].Value;
              match = match.NextMatch();
            }

            // A missing or blank value is not treated as an error: it is logged at information
            // level and 0.1 is returned.
            if (string.IsNullOrWhiteSpace(precision))
            {
                double fallbackValue = 0.1;
                _logger.LogInformation($"Failed to parse unit precision for time report line '{timeReportLineId}'," +
                                       $" using fallback value: '{fallbackValue}'. Parameter string was: '{parameterString}'.");
                return fallbackValue;
            }

            // The comma becomes a point so that the invariant-culture parse, which allows group
            // separators under NumberStyles.Any, reads "0,5" as 0.5 rather than 5.
            precision = precision.Replace(',', '.');
            double number;
            if (Double.TryParse(
                    precision, 
                    NumberStyles.Any, 
                    CultureInfo.InvariantCulture, 
                    out number))
            {
                return number;
            }

            // A value that is present but not numeric, such as "abc", throws instead of falling
            // back to the default.
            throw new Exception($"Could not parse '{precision}' as a double.");
        }
    }
}
