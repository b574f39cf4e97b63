/*
 * Splits a project reference string into three integer segments according to the configured
 * formats. The string is cut either at fixed widths or at dashes, depending on the options read
 * once in the constructor. Any segment configured with zero length is then looked up in the
 * project repository instead.
 */
using ZalsaLio.Core.Infrastructure.Project;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.ProjectSegments;

namespace ZalsaLio.Core.SharedKernel.ProjectSegments
{
    public class ProjectSegmentsParser : IProjectSegmentsParser
    {
        private readonly IProjectRepository _projectRepository;
        private readonly IProjectSegmentsOptions _projectSegmentsOptions;

        public ProjectSegmentsParser(IProjectRepository projectRepository, ISystemOptions systemOptions)
        {
            _projectRepository = projectRepository;
            _projectSegmentsOptions = systemOptions.ProjectSegmentsOptions;
        }
        
        public IProjectSegments Parse(string project)
        {
            // Null or empty input returns empty segments and makes no repository calls.
            if (string.IsNullOrEmpty(project)) return new global::ZalsaLio.Core.Types.ProjectSegments.ProjectSegments();

            var segments = _projectSegmentsOptions.ProjectFormatWithoutDash
                ? GetSegmentsWithoutDash(project) : GetSegmentsWithDash(project);

            // Project1 must be filled before Project0 because the Project0 lookup takes Project1
            // as input, so swapping these blocks would pass an unfilled Project1. The lookups also
            // run when parsing returned empty segments for input that was too short.
            if (_projectSegmentsOptions.ProjectFormat1Length == 0)
            {
                segments.Project1 = _projectRepository.GetProject1(segments.Project2);    
            }
            
            if (_projectSegmentsOptions.ProjectFormat0Length == 0)
            {
                segments.Project0 = _projectRepository.GetProject0(segments.Project1, segments.Project2);    
            }
            
            return segments;
        }

        private global::ZalsaLio.Core.Types.ProjectSegments.ProjectSegments GetSegmentsWithoutDash(string project)
        {
            // Project2 has no configured width and takes the rest of the string, so the input
            // needs at least one character beyond the first two widths. With widths 2 and 3,
            // "1234567" splits into "12", "345" and "67" before ToInt.
            if (project.Length < _projectSegmentsOptions.ProjectFormat0Length + _projectSegmentsOptions.ProjectFormat1Length + 1)
            {
                return new global::ZalsaLio.Core.Types.ProjectSegments.ProjectSegments();
            }
            
            return new global::ZalsaLio.Core.Types.ProjectSegments.ProjectSegments
            {
                Project0 = project.Substring(0, _projectSegmentsOptions.ProjectFormat0Length)
                    .ToInt(),
                Project1 = project.Substring(_projectSegmentsOptions.ProjectFormat0Length, _projectSegmentsOptions.ProjectFormat1Length)
                    .ToInt(),
                Project2 = project.Substring(_projectSegmentsOptions.ProjectFormat0Length + _projectSegmentsOptions.ProjectFormat1Length)
                    .ToInt()
            };
        }
        
        private global::ZalsaLio.Core.Types.ProjectSegments.ProjectSegments GetSegmentsWithDash(string project)
        {
            var segments = new global::ZalsaLio.Core.Types.ProjectSegments.ProjectSegments();

            var parts = project.Split('-');
            int index = 0;

            // Parts are consumed in order only for segments that have a width. With width 0 for
            // the first segment, "345-67" fills Project1 and Project2. Missing parts leave the
            // default and extra parts are ignored.
            if (_projectSegmentsOptions.ProjectFormat0Length > 0)
            {
                segments.Project0 = parts.Length > index
                    ? parts[index++].ToInt()
                    : default;               
            }

            if (_projectSegmentsOptions.ProjectFormat1Length > 0)
            {
                segments.Project1 = parts.Length > index
                    ? parts[index++].ToInt()
                    : default;                
            }

            segments.Project2 = parts.Length > index
                ? parts[index].ToInt()
                : default;

            return segments;
        }
    }
}
