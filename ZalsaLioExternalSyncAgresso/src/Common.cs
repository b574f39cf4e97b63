/*
 * Turns raw XML text, taken either from a string or from a per-view file in the temp_agresso
 * folder, into an XDocument. On the way, stray '&' characters are escaped and characters XML does
 * not allow are removed; XML documents can also be saved to a dated log file. Both loading paths
 * stream the text through the chunked SanitizeXmlString(writer, reader) into a file under the
 * program's temp folder, parse that file and then delete it. A failure while sanitizing a string
 * is rethrown as SanitizeXmlStringException, which carries the original text.
 */
using ZalsaLio.Core.Types.Extensions.String.UniqueFilename;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace ZalsaLio.ExternalSync.Agresso
{
    /// <summary>
    /// Carries the unsanitized text in Xml so callers can log the input that failed.
    /// </summary>
    public class SanitizeXmlStringException : Exception
    {
        public string Xml { get; }

        public SanitizeXmlStringException(string xml, Exception inner) : base("Unable to sanitize XML string", inner)
        {
            Xml = xml;
        }
    }

    public class Common
    {
        private static string PROGRAM_FOLDER = AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>
        /// Built by concatenation; the trailing backslash lets file names be appended directly.
        /// </summary>
        private static string LOG_FOLDER = PROGRAM_FOLDER + "logs\\";

        private static string TEMP_AGRESSO_FOLDER = PROGRAM_FOLDER + "temp_agresso\\";

        private static object logLock = new object();

        public static void Log(XDocument doc, string viewname)
        {
            if (!System.IO.Directory.Exists(LOG_FOLDER))
            {
                System.IO.Directory.CreateDirectory(LOG_FOLDER);
            }
            // One file per view per day, and a later save on the same day overwrites it. The date
            // part follows the current culture's short date format, with characters not allowed in
            // a file name replaced by '-'.
            doc.Save(LOG_FOLDER + viewname + "-" + string.Join("-", DateTime.Now.ToShortDateString().Split(Path.GetInvalidFileNameChars())) + ".xml");
        }

        /// <summary>
        /// Returns null when the temp_agresso folder or the view's file is missing. Otherwise the
        /// file is sanitized into a copy under the temp folder, and that copy is parsed and
        /// deleted; the source file is only read.
        /// </summary>
        public static XDocument FindXMLDocument(string viewname)
        {
            if (!System.IO.Directory.Exists(TEMP_AGRESSO_FOLDER))
            {
                return null;
            }
            else
            {
                if (!System.IO.File.Exists(TEMP_AGRESSO_FOLDER + viewname + ".xml"))
                {
                    return null;
                }

                string tempDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "temp");
                string path = Path.Combine(tempDirectory, $"{viewname}_{DateTime.Now.Ticks.ToString()}.xml");
                string filename = path.UniqueFilename();

                if (!System.IO.Directory.Exists(tempDirectory))
                {
                    System.IO.Directory.CreateDirectory(tempDirectory);
                }

                using (var writer = new StreamWriter(filename))
                {
                    using (var reader = new StreamReader(TEMP_AGRESSO_FOLDER + viewname + ".xml"))
                    {
                        SanitizeXmlString(writer, reader);
                    }
                }

                var xdoc = XDocument.Load(filename);
                File.Delete(filename);
                return xdoc;
            }
        }

        /// <summary>
        /// Null or empty text gives an empty XDocument with no root. Otherwise the raw text goes to
        /// the _pre-sanitize file and the sanitized text to the other file, which is then parsed.
        /// Both files are deleted only after a successful parse, so a failing input leaves both on
        /// disk.
        /// </summary>
        public static XDocument SanitizeXmlString(string text)
        {
            try
            {
                if (string.IsNullOrEmpty(text))
                {
                    return new XDocument();
                }

                string tempDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "temp");
                string pathFailed = Path.Combine(tempDirectory, $"{DateTime.Now.Ticks.ToString()}.xml");
                string pathSuccess = Path.Combine(tempDirectory, $"{DateTime.Now.Ticks.ToString()}_pre-sanitize.xml");
                string filenameFailed = pathFailed.UniqueFilename();
                string filenameSuccess = pathSuccess.UniqueFilename();

                if (!System.IO.Directory.Exists(tempDirectory))
                {
                    System.IO.Directory.CreateDirectory(tempDirectory);
                }

                File.WriteAllText(filenameSuccess, text);

                using (var writer = new StreamWriter(filenameFailed))
                {
                    using (TextReader reader = new StringReader(text))
                    {
                        SanitizeXmlString(writer, reader);
                    }
                }

                var xdoc = XDocument.Load(filenameFailed);
                File.Delete(filenameFailed);
                File.Delete(filenameSuccess);
                return xdoc;
            }
            catch (Exception ex)
            {
                // Every failure, from file access to parsing, is wrapped together with the
                // original text.
                throw new SanitizeXmlStringException(text, ex);
            }
        }

        /// <summary>
        /// Copies reader to writer in chunks of up to 2048 characters. An '&amp;' already followed
        /// by "amp;" is copied unchanged, and any other '&amp;' becomes "&amp;amp;", so "a&amp;b"
        /// becomes "a&amp;amp;b" and "&amp;lt;" becomes "&amp;amp;lt;". Characters XML allows are
        /// copied as they are. A high surrogate directly followed by its low surrogate is kept as a
        /// pair, and every other disallowed character is dropped.
        /// </summary>
        public static void SanitizeXmlString(StreamWriter writer, TextReader reader)
        {
            char[] buffer = new char[2048];

            var patterns = new Dictionary<char, string>() { { '&', "&amp;" } };

            StringBuilder builder = new StringBuilder(buffer.Length);

            // Peek returns -1 at the end of input. Each chunk is written before the next read,
            // except an '&' at its end that the next chunk decides.
            int carry = 0;
            while (reader.Peek() >= 0)
            {
                int read = carry + reader.Read(buffer, carry, buffer.Length - carry);
                carry = 0;
                for (int index = 0; index < read; index++)
                {
                    bool match = false;
                    foreach (char key in patterns.Keys)
                    {
                        if (buffer[index] == key)
                        {
                            for (int j = 1; j < patterns[key].Length; j++)
                            {
                                // A pattern that runs past this chunk is decided with the next
                                // one: its start is moved to the front of the buffer.
                                if (index + j >= read && reader.Peek() >= 0)
                                {
                                    // The unfinished pattern, from the '&' to the chunk end, moves
                                    // to the start of the buffer and the next Read fills in after
                                    // it. Setting index = read ends this chunk's loop with match
                                    // set, so nothing is appended twice.
                                    carry = read - index;
                                    Array.Copy(buffer, index, buffer, 0, carry);
                                    index = read;
                                    match = true;
                                    break;
                                }

                                // A mismatch, or input that ends before the pattern is complete,
                                // means the '&' is not already "&amp;", so it is escaped. If every
                                // character matched, match stays false and the '&' is copied as an
                                // ordinary character.
                                if (index + j >= read || buffer[index + j] != patterns[key][j])
                                {
                                    builder.Append(patterns[key]);
                                    match = true;
                                    break;
                                }
                            }
                        }
                    }

                    if (!match)
                    {
                        if (XmlConvert.IsXmlChar(buffer[index]))
                        {
                            builder.Append(buffer[index]);
                        }
                        else
                        {
                            // IsXmlSurrogatePair takes the low char first, so buffer[index] is
                            // tested as the high surrogate.
                            if ((index + 1) < buffer.Length && XmlConvert.IsXmlSurrogatePair(buffer[index + 1], buffer[index]))
                            {
                                builder.Append(buffer[index]);
                                builder.Append(buffer[index + 1]);
                                index++;
                            }
                        }
                    }
                }

                writer.Write(builder.ToString());
                builder.Clear();
            }
        }
    }
}
