/*
 * Builds an indented plain-text log in a StringBuilder. The constructor writes the header line and
 * indents one level. Section writes a heading, indents, and returns a section whose disposal
 * outdents and writes the duration and a closing marker. Finalize or FinalizeWithException
 * outdents, adds the total duration when tracked, and returns the text. Sections should be
 * disposed in reverse order of opening, for example with nested using, so that the indentation
 * returns to its starting level.
 */
using System;
using System.Text;

namespace ZalsaLio.Core.SharedKernel.Logging
{
    public sealed class LogBuilder
    {
        private const string IndentText = "    ";
        private readonly DateTime Start;
        internal readonly long TotalMemoryAtStart;
        private readonly StringBuilder _sb = new();
        private int _indentCount = 0;
        public readonly bool TrackTime;

        public LogBuilder(string message, bool trackTime = true)
        {
            TrackTime = trackTime;
            Start = DateTime.UtcNow;
            AddMessage(message);
            _indentCount++;
        }

        public void AddMessage(string message)
        {
            // Each level adds four spaces, so at level 2 the message is preceded by eight spaces.
            // A local copy is counted down so the field keeps its value.
            var ic = _indentCount;
            while (ic-- > 0)
            {
                _sb.Append(IndentText);
            }

            _sb.AppendLine(message);
        }

        public ILogSection Section(string message, bool? trackTime = null, bool? trackMemory = null)
        {
            AddMessage("");
            AddMessage($"#### Section: {message}");
            _indentCount++;
            // A null trackTime inherits the builder's own TrackTime setting.
            return new LogSection(this, trackTime.GetValueOrDefault(TrackTime));
        }

        internal void CloseSection(LogSection section)
        {
            _indentCount--;
            if (section.TrackTime)
            {
                // The "c" format prints the constant form of the time span, for example
                // 00:01:02.5000000.
                AddMessage($"- Duration:  {section.Duration.ToString("c")}");
            }

            AddMessage("####");
            AddMessage("");
        }

        public string Finalize()
        {
            _indentCount--;
            if (TrackTime)
            {
                AddMessage($"- Duration:  {Duration.ToString("c")}");
            }

            return _sb.ToString();
        }

        public string FinalizeWithException(Exception ex)
        {
            _indentCount--;
            if (TrackTime)
            {
                AddMessage($"- Duration:  {Duration.ToString("c")}");
            }

            AddMessage("");
            // The full exception text, including its stack trace, is appended after a blank line,
            // below the duration.
            AddMessage(ex.ToString());
            return _sb.ToString();
        }
        
        internal TimeSpan Duration => DateTime.UtcNow - Start;
        internal double MemoryDeltaMB => (GC.GetTotalMemory(false) - TotalMemoryAtStart) / 1024.0;
    }
}
