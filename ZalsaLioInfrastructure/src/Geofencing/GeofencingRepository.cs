/*
 * Persists geography shapes parsed from well-known text, opening a fresh database context for each
 * call. After each add or update, a SQL batch repairs the saved row in place if SQL Server deems
 * the shape invalid. Lookups and deletes match on identifier plus resource id.
 */
using System;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.Geofencing;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using System.Data.Entity.Spatial;
using System.Data.SqlClient;

namespace ZalsaLio.Infrastructure.Geofencing
{
    public class GeofencingRepository : IGeofencingRepository
    {
        /// <summary>
        /// Only an invalid row is touched. MakeValid fixes it first. If that changed a row, a shape
        /// with an envelope angle above 90 degrees (covering more than a hemisphere) then has its
        /// ring orientation flipped by ReorientObject.
        /// </summary>
        internal const string RepairInvalidGeoShapeSql = @"UPDATE geoshape SET geo_shape = geo_shape.MakeValid() WHERE id = @id AND geo_shape.STIsValid() = 0;
IF @@ROWCOUNT > 0
    UPDATE geoshape SET geo_shape = geo_shape.ReorientObject() WHERE id = @id AND geo_shape.EnvelopeAngle() > 90;";

        private readonly ISystemOptions _systemOptions;
        private readonly ILogger _logger;

        public GeofencingRepository(ISystemOptions systemOptions, ILogger<GeofencingRepository> logger)
        {
            _systemOptions = systemOptions;
            _logger = logger;
        }

        /// <summary>
        /// Any failure, including text that FromText cannot parse, is logged and swallowed, so
        /// callers get no signal that the shape was not stored.
        /// </summary>
        public void AddGeoShape(IGeoShapeDto geoShape)
        {
            try
            {
                using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
                {
                    var entity = db.GeoShapes.Add(new GeoShape()
                    {
                        Identifier = geoShape.GeoShapeId,
                        GeographyShape = DbGeography.FromText(geoShape.GeoShapeAsWkt),
                        Created = DateTime.Now,
                        Modified = DateTime.Now,
                        ResourceType = geoShape.ResourceType,
                        ResourceId = geoShape.ResourceId,
                        SourceUrl = geoShape.SourceUrl
                    });
                    db.SaveChanges();

                    // Must follow SaveChanges because the batch works on the stored row by its
                    // database-assigned id. The tracked entity is not refreshed with the repaired
                    // shape.
                    RepairInvalidGeoShape(db, entity.Id, entity.Identifier, entity.ResourceId);
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, ex.Message);
            }
        }

        /// <summary>
        /// Returns null when no shape matches. SingleOrDefault throws if the identifier and
        /// resource id pair matches more than one row.
        /// </summary>
        public int? GetExistingGeoShapeId(string identifier, int resourceId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
                return db.GeoShapes.SingleOrDefault(x => x.Identifier == identifier && x.ResourceId == resourceId)?.Id;
        }

        public void DeleteGeoShape(string identifier, int resourceId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var existingGeoShape = db.GeoShapes.SingleOrDefault(x => x.Identifier == identifier && x.ResourceId == resourceId);
                if (existingGeoShape != null)
                {
                    db.GeoShapes.Remove(existingGeoShape);
                    db.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Removes every shape in one statement without loading any entities.
        /// </summary>
        public void TruncateGeoShapes()
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                db.Database.ExecuteSqlCommand("TRUNCATE TABLE dbo.geoshape");
            }
        }

        /// <summary>
        /// An unknown id is silently ignored. Unlike AddGeoShape, parse and save errors propagate
        /// to the caller.
        /// </summary>
        public void UpdateGeoShape(int id, string geoShape, string sourceUrl)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var existingGeoShape = db.GeoShapes.Find(id);
                if (existingGeoShape == null)
                {
                    return;
                }

                existingGeoShape.GeographyShape = DbGeography.FromText(geoShape);
                existingGeoShape.Modified = DateTime.Now;
                existingGeoShape.SourceUrl = sourceUrl;
                db.SaveChanges();

                RepairInvalidGeoShape(db, existingGeoShape.Id, existingGeoShape.Identifier, existingGeoShape.ResourceId);
            }
        }

        /// <summary>
        /// Repair failures are only logged, so the shape already committed by SaveChanges stays as
        /// it was stored.
        /// </summary>
        private void RepairInvalidGeoShape(Entities db, int id, string identifier, int? resourceId)
        {
            try
            {
                var rowsAffected = db.Database.ExecuteSqlCommand(RepairInvalidGeoShapeSql, new SqlParameter("@id", id));
                // A positive count means the MakeValid update changed the row. A shape that is
                // already valid affects zero rows and logs nothing.
                if (rowsAffected > 0)
                    _logger.LogWarning($"Repaired invalid geoshape {id} with identifier '{identifier}' on resource {resourceId} with MakeValid.");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, $"Failed to repair geoshape {id} with identifier '{identifier}' on resource {resourceId}.");
            }
        }
    }
}
