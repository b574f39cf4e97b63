/*
 * Builds a tree of timed messages: each logger starts its own stopwatch when it is created, Add
 * appends plain lines, and Section appends a child logger with its own timer. Format walks the
 * tree depth-first, printing each logger as its message plus elapsed time, with each child one
 * indent deeper.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;

namespace ZalsaLio.Core.Types;

public class MessageLogger : IDisposable
{
    public const string INDENT = "    ";

    public string Message { get; private set; }

    public MessageLogger(string message)
    {
        Message = message;
        // Timing starts here, so a section measures from the moment Section created it.
        _watch = Stopwatch.StartNew();
    }

    /// <summary>
    /// Logger sections and strings.
    /// </summary>
    private List<object>? _children;
    private readonly Stopwatch _watch;

    private void AddChild(object child)
    {
        if (_children == null)
        {
            _children = new List<object> { child };
        }
        else
        {
            _children.Add(child);
        }
    }

    public MessageLogger Add(string message)
    {
        AddChild(message);
        return this;
    }

    /// <summary>
    /// Returns the child rather than this, so calls on the result go into the nested section.
    /// </summary>
    public MessageLogger Section(string message)
    {
        var section = new MessageLogger(message);
        AddChild(section);
        return section;
    }

    private void WriteIndentTo(StringBuilder sb, int level)
    {
        // The newline is skipped before the first line so the output has no leading blank line.
        if (sb.Length > 0)
        {
            sb.AppendLine();
        }

        while (level > 0)
        {
            sb.Append(INDENT);
            level--;
        }
    }

    protected void FormatTo(StringBuilder sb, int level)
    {
        WriteIndentTo(sb, level);
        sb.Append(Message);
        // Shows the time so far while the logger is running; after Dispose the value is frozen.
        sb.Append($" - {_watch.Elapsed}");

        // A logger with no Add or Section calls still has a null list and prints only its own
        // line.
        if (_children == null)
        {
            return;
        }

        level++;

        foreach (var item in _children)
        {
            if (item is string line)
            {
                WriteIndentTo(sb, level);
                sb.Append(line);
            }
            else if (item is MessageLogger section)
            {
                section.FormatTo(sb, level);
            }
        }
    }

    public string Format()
    {
        StringBuilder sb = new StringBuilder();
        FormatTo(sb, 0);
        return sb.ToString();
    }

    public void Dispose()
    {
        _watch.Stop();
    }
}
