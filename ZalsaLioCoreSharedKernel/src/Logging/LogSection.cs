/*
 * Handle returned by LogBuilder.Section. It records a start time only when timing is on. Its
 * Dispose hands it back to the builder, which outdents and writes the section footer.
 */
using System;

namespace ZalsaLio.Core.SharedKernel.Logging
{
    internal sealed class LogSection : ILogSection, IDisposable
    {
        private readonly LogBuilder _builder;
        internal readonly bool TrackTime;
        internal readonly DateTime Start;
        internal readonly long TotalMemoryAtStart;

        internal LogSection(LogBuilder builder, bool trackTime)
        {
            _builder = builder;
            TrackTime = trackTime;
            // With timing off, Start keeps its default value, so Duration would be meaningless.
            // CloseSection reads Duration only when TrackTime is true.
            if (trackTime)
            {
                Start = DateTime.UtcNow;
            }
        }

        internal TimeSpan Duration => DateTime.UtcNow - Start;
        internal double MemoryDeltaMB => (GC.GetTotalMemory(false) - TotalMemoryAtStart) / 1024.0;

        public void Dispose()
        {
            _builder.CloseSection(this);
        }
    }
}
