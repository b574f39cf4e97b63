/*
 * Checks that ResourceRepository.GetResource reads resources through each named mapping field.
 * Every object_property entry maps a name to a table and column. One workorder and one project
 * share an identity value, and each of their working-site texts becomes one or more resources of
 * the matching type. Names carry a random suffix so each run sees only its own rows.
 */
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Xunit;
using ZalsaLio.Core.Infrastructure.Resource;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.Resources;

namespace ZalsaLio.Infrastructure.Tests
{
    public class ResourceRepositoryTests
    {
        class ResourceLookup : IResourceDto
        {
            public string IdentityColumnName { get; set; }
            public string IdentityValue { get; set; }
            public IEnumerable<string> MappingFields { get; set; }
        }

        [Fact]
        public void EveryMappingFieldGivesItsResources()
        {
            var u = Db.Random.Next().ToString();
            // Both property names point at str_workingsite, one in workorder and one in project.
            Db.Insert("object_property", "str_name, str_table, str_field", "workorder_geo" + u, "workorder", "str_workingsite");
            Db.Insert("object_property", "str_name, str_table, str_field", "project_geo" + u, "project", "str_workingsite");
            // A working site of "A, B" is expected to give two resources, "A" and "B", with the
            // space after the comma gone.
            var workorder = Db.Insert("workorder", "int_company, int_status, str_workingsite, str_customtext30", 1, 0, "A, B", "id" + u);
            var project = Db.Insert("project", "str_workingsite, str_customtext30", "C", "id" + u);

            var resources = new ResourceRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn })
                .GetResource(new ResourceLookup { IdentityColumnName = "str_customtext30", IdentityValue = "id" + u, MappingFields = new[] { "workorder_geo" + u, "project_geo" + u } })
                .ToList();

            // The sequence is compared in order: the workorder's resources in text order come
            // before the project's, following the order of MappingFields.
            Assert.Equal(new[] { (workorder, "A", typeof(WorkorderResource)), (workorder, "B", typeof(WorkorderResource)), (project, "C", typeof(ProjectResource)) },
                resources.Select(x => (x.ResourceId, x.GeoShapeIdentifier, x.GetType())));
        }
    }
}
