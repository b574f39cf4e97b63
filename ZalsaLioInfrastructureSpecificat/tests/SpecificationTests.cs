/*
 * Checks that WorkorderExternalReferenceSpecification matches only on external system, reference
 * and company together.
 */
using Xunit;
using ZalsaLio.Infrastructure.Specifications.Workorder;
using Wo = ZalsaLio.EntityFramework.Workorder;

namespace ZalsaLio.Infrastructure.Specifications.Tests
{
    public class SpecificationTests
    {
        [Fact]
        public void ExternalReferenceMatchesSystemReferenceAndCompany()
        {
            var w = Wo.Create(3, x => { x.ExternalSystem = "S"; x.ExternalReference = "R"; });
            // Criteria yields an expression, compiled here so it can be run against an in-memory
            // workorder.
            Assert.True(new WorkorderExternalReferenceSpecification("S", "R", 3).Criteria().Compile()(w));
            Assert.False(new WorkorderExternalReferenceSpecification("S", "R", 4).Criteria().Compile()(w));
            // An empty reference does not match a workorder that has no reference set, so "" is
            // not treated as a wildcard.
            Assert.False(new WorkorderExternalReferenceSpecification("S", "", 3).Criteria().Compile()(Wo.Create(3, x => x.ExternalSystem = "S")));
        }
    }
}
