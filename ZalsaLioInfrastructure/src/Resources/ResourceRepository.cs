/*
 * Finds geographic shape identifiers linked to work orders, projects or vehicles. GetResource runs
 * one dynamic SQL batch for each mapping field whose name starts with workorder_, project_ or
 * vehicle_. The batch reads the table and column that object_property records for that name, then
 * selects rows of that table whose str_customtext30 equals the given identity value. Each row's
 * comma-separated column value is split into one result per identifier. The prefix decides which
 * of the three result classes is created, each with a fixed ResourceType, and fields with other
 * prefixes are skipped.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using ZalsaLio.Core.Infrastructure.Resource;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Resources
{
    public class ResourceRepository : IResourceRepository
    {
        /// <summary>
        /// Row shape for SqlQuery: the dynamic SELECT names its columns ResourceId and
        /// GeoShapeIdentifiersString so they bind to these properties by name.
        /// </summary>
        private class ResourceDto
        {
            public int ResourceId { get; set; }
            public string GeoShapeIdentifiersString { get; set; }
        }

        private readonly ISystemOptions _systemOptions;

        public ResourceRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public IEnumerable<IResourceDtoResult> GetResource(IResourceDto resourceDto)
        {
            // Table and column names come from the object_property lookup and are joined into the
            // SELECT text, while the identity value is the only parameter passed. Rows where that
            // column is null or empty are left out, so the later Split always gets a non-empty
            // string.
            var dynamicSql = @"declare @table nvarchar(256), @field nvarchar(256)
                select @table=str_table, @field=str_field
                from object_property
                where str_name = @customText;

                declare @sql nvarchar(max) = 'SELECT Id AS ResourceId, ' + @field + ' AS GeoShapeIdentifiersString \
                FROM ' + @table + ' WHERE ' + @field + ' IS NOT NULL AND ' + @field + ' != '''' AND str_customtext30 = @identifier'
                
                execute sp_executesql @sql, N'@identifier nvarchar(max)', @identifier = @melroroIdentifier";

            // The context must stay open through the loops, because each SqlQuery result runs and
            // is read only while it is being enumerated inside them.
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var results = new List<IResourceDtoResult>();
                // Separates "no field had a known prefix" (null result) from "a prefix matched but
                // no rows came back" (empty list).
                var matched = false;
                // Each field runs its own query, so results from several fields are appended in
                // field order and may repeat identifiers.
                foreach (var mappingField in resourceDto.MappingFields)
                {
                    if (mappingField.StartsWith("workorder_"))
                    {
                        var workorderResources = context.Database.SqlQuery<ResourceDto>(dynamicSql, new SqlParameter("customText", mappingField), new SqlParameter("melroroIdentifier", resourceDto.IdentityValue));
                        foreach (var workorderResource in workorderResources)
                        {
                            // Splitting and trimming turns "A1, B2 ,C3" into A1, B2 and C3; two
                            // adjacent commas yield an empty identifier, which is kept.
                            var values = workorderResource.GeoShapeIdentifiersString.Split(',').Select(s => s.Trim());
                            foreach (var value in values)
                            {
                                results.Add(new WorkorderResource
                                {
                                    ResourceId = workorderResource.ResourceId,
                                    GeoShapeIdentifier = value
                                });
                            }
                        }

                        matched = true;
                        // Skips the remaining prefix checks once this branch has handled the
                        // field.
                        continue;
                    }
                    if (mappingField.StartsWith("project_"))
                    {
                        var workorderResources = context.Database.SqlQuery<ResourceDto>(dynamicSql, new SqlParameter("customText", mappingField), new SqlParameter("melroroIdentifier", resourceDto.IdentityValue));
                        foreach (var projectResource in workorderResources)
                        {
                            var values = projectResource.GeoShapeIdentifiersString.Split(',').Select(s => s.Trim());
                            foreach (var value in values)
                            {
                                results.Add(new ProjectResource
                                {
                                    ResourceId = projectResource.ResourceId,
                                    GeoShapeIdentifier = value
                                });
                            }
                        }

                        matched = true;
                        continue;
                    }

                    if (mappingField.StartsWith("vehicle_"))
                    {
                        var workorderResources = context.Database.SqlQuery<ResourceDto>(dynamicSql, new SqlParameter("customText", mappingField), new SqlParameter("melroroIdentifier", resourceDto.IdentityValue));
                        foreach (var vehicleResource in workorderResources)
                        {
                            var values = vehicleResource.GeoShapeIdentifiersString.Split(',').Select(s => s.Trim());
                            foreach (var value in values)
                            {
                                results.Add(new VehicleResource
                                {
                                    ResourceId = vehicleResource.ResourceId,
                                    GeoShapeIdentifier = value
                                });
                            }
                        }

                        // This is the last branch, so no continue is needed after it.
                        matched = true;
                    }
                }

                // Returning inside the using block works because results is already a filled list,
                // not a query over the context.
                if (matched)
                    return results;
            }

            // Reached when MappingFields is empty or none of its names start with workorder_,
            // project_ or vehicle_.
            return null;
        }
    }

    /// <summary>
    /// ResourceType is computed and is always Project, so it cannot be set; DebuggerDisplay shows
    /// the key fields in the debugger.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("ResourceId = {ResourceId}, GeoShapeIdentifier = {GeoShapeIdentifier}, ResourceType = {ResourceType}")]
    public class ProjectResource : IResourceDtoResult
    {
        public int ResourceId { get; set; }
        public ResourceType ResourceType { get { return ResourceType.Project; } }
        public string IdentityColumnName { get; set; }
        public string IdentityValue { get; set; }
        public string GeoShapeIdentifier { get; set; }
    }

    /// <summary>
    /// Same shape as ProjectResource, but ResourceType is fixed to Vehicle.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("ResourceId = {ResourceId}, GeoShapeIdentifier = {GeoShapeIdentifier}, ResourceType = {ResourceType}")]
    public class VehicleResource : IResourceDtoResult
    {
        public int ResourceId { get; set; }
        public ResourceType ResourceType { get { return ResourceType.Vehicle; } }
        public string IdentityColumnName { get; set; }
        public string IdentityValue { get; set; }
        public string GeoShapeIdentifier { get; set; }
    }

    /// <summary>
    /// Same shape again, with ResourceType fixed to Workorder; the different property order has no
    /// effect on behavior.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("ResourceId = {ResourceId}, GeoShapeIdentifier = {GeoShapeIdentifier}, ResourceType = {ResourceType}")]
    public class WorkorderResource : IResourceDtoResult
    {
        public int ResourceId { get; set; }
        public ResourceType ResourceType { get { return ResourceType.Workorder; } }
        public string GeoShapeIdentifier { get; set; }
        public string IdentityColumnName { get; set; }
        public string IdentityValue { get; set; }
    }
}
