using System;
using System.Collections.Generic;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance
{
    /// <summary>
    /// Output of one step, handed back into the report of the run.
    /// </summary>
    public sealed class MaintenanceLog
    {
        private readonly List<string> _lines = [];

        public IReadOnlyList<string> Lines => _lines;

        public bool HasWarnings { get; private set; }

        public void Line(string text)
        {
            // "\r\n" is normalized first so no stray '\r' remains. Multi-line text becomes one
            // entry per line, each indented in the report. Null adds a single empty line.
            foreach (var line in (text ?? string.Empty).Replace("\r\n", "\n").Split('\n'))
            {
                _lines.Add(line);
            }
        }

        public void Warning(string text)
        {
            // This flag alone turns the step's status into Warning.
            HasWarnings = true;

            Line("Warning: " + text);
        }
    }
}
