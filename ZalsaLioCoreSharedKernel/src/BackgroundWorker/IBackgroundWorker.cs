/*
 * Contract for a startable worker that exposes its run interval.
 */
using System;

namespace ZalsaLio.Core.SharedKernel.BackgroundWorker
{
    public interface IBackgroundWorker
    {
        void Start();
        TimeSpan Interval { get; }

    }
}
