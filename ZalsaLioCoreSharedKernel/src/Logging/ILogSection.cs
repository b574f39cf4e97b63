using System;

namespace ZalsaLio.Core.SharedKernel.Logging
{
    /// <summary>
    /// A section of a LogBuilder; disposing closes it.
    /// </summary>
    public interface ILogSection : IDisposable
    {
    }
}
