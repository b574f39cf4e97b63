/*
 * Tests ProjectSegmentsParser with a stub repository whose lookups are simple arithmetic, so each
 * expected segment can be traced by hand. Parser builds a parser from two segment lengths and the
 * dash flag, and Segments flattens a result into one tuple for a single assertion. The last test
 * wraps the parser in a factory and a strategy to check that an Unknown reference type still
 * reaches it.
 */
using System.Collections.Generic;
using Xunit;
using ZalsaLio.Core.Infrastructure.Project;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser;
using ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser.ProjectReferenceSegments;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.ProjectSegments;

namespace ZalsaLio.Core.SharedKernel.Tests
{
    public class ParserTests
    {
        class Projects : IProjectRepository
        {
            public IEnumerable<IProjectDtoResult> List(IProjectQueryDto dto) => null;
            /// <summary>
            /// In this stub, Project0 is Project1 times ten and Project1 is Project2 plus one. So 7
            /// gives 8 and then 80.
            /// </summary>
            public int GetProject0(int project1, int project2) => project1 * 10;
            public int GetProject1(int project2) => project2 + 1;
            public bool CheckIfProjectExists(string strprojectNo, int company) => false;
            public void AddSyncPost(IAddSyncPostDto dto) { }
        }

        static ProjectSegmentsParser Parser(int length0, int length1, bool withoutDash) =>
            new(new Projects(), new SystemOptions { ProjectSegmentsOptions = new ProjectSegmentsOptions { ProjectFormat0Length = length0, ProjectFormat1Length = length1, ProjectFormatWithoutDash = withoutDash } });

        static (int, int, int) Segments(IProjectSegments s) => (s.Project0, s.Project1, s.Project2);

        [Fact]
        public void SplitsProjectNumbersByTheConfiguredFormat()
        {
            Assert.Equal((12, 345, 6), Segments(Parser(2, 3, false).Parse("12-345-6")));
            Assert.Equal((12, 345, 6), Segments(Parser(2, 3, true).Parse("123456")));
            // These five digits fill only the two fixed segments, and the test expects every
            // segment to come back as 0.
            Assert.Equal((0, 0, 0), Segments(Parser(2, 3, true).Parse("12345")));
        }

        [Fact]
        public void LooksUpSegmentsMissingFromTheFormat()
        {
            // Project1 comes from Project2, then Project0 from Project1.
            Assert.Equal((80, 8, 7), Segments(Parser(0, 0, false).Parse("7")));
        }

        [Fact]
        public void UnknownReferenceTypeTriesEveryParser()
        {
            var projectFactory = new ProjectReferenceSegmentParserFactory(Parser(0, 0, false));
            var strategy = new ReferenceSegmentParserStrategy(new IReferenceSegmentParserFactory[] { projectFactory });

            Assert.IsType<ProjectReferenceSegmentsParser>(strategy.Create(ReferenceType.Project));
            Assert.True(strategy.Create(ReferenceType.Unknown).TryParse("7", out var segments));
            // The only source of 8 is the stub's GetProject1 on 7, which shows that the Unknown
            // path reached the project parser.
            Assert.Equal(8, segments.Project1);
        }
    }
}
