/*
 * Parser that turns a project string into an IProjectSegments value.
 */
using ZalsaLio.Core.Types.ProjectSegments;

namespace ZalsaLio.Core.SharedKernel.ProjectSegments
{
    public interface IProjectSegmentsParser
    {
        IProjectSegments Parse(string project);
    }
}
