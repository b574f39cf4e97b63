/*
 * Flattens an exception chain into text by following InnerException from the outermost exception
 * inward. For each level it writes the message, the Data entries as key: value lines, and the
 * stack trace when one is present.
 */
using System;
using System.Text;

namespace ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages
{
    public static class ExceptionConcatenateMessages
    {
        public static string ConcatenateMessages(this System.Exception @this)
        {
            var sb = new StringBuilder();
            var exception = @this;

            // The do-while writes the starting exception unconditionally, so a null receiver
            // throws on its first Message read. For an AggregateException only InnerException, its
            // first inner exception, is followed.
            do
            {
                sb.AppendLine(exception.Message);

                foreach (System.Collections.DictionaryEntry entry in exception.Data)
                {
                    sb.AppendFormat("{0}: {1}{2}", entry.Key, entry.Value, Environment.NewLine);
                }

                if (exception.StackTrace != null)
                {
                    sb.AppendLine(exception.StackTrace);
                }

                exception = exception.InnerException;
            } while (exception != null);

            return sb.ToString();
        }
    }
}
