namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    /// <summary>
    /// Reads EDIFACT text as segments ending in an unescaped "'". The header is every segment before
    /// the first LIN; each LIN starts an order line that runs to the next LIN or UNS.
    /// </summary>
    public class EdiFactReader
    {
        private readonly List<EdiFactPart> _parts;

        private EdiFactReader(IEnumerable<EdiFactPart> parts) => _parts = parts.ToList();

        public static bool TryCreateReader(string input, out EdiFactReader reader)
        {
            reader = null;
            if (string.IsNullOrWhiteSpace(input) || !input.Contains("UNH+"))
                return false;

            reader = new EdiFactReader(System.Text.RegularExpressions.Regex.Split(input, @"(?<!\?)'")
                .Select(x => x.Trim()).Where(x => x.Length > 0).Select(EdiFactPart.Parse));
            return true;
        }

        public EdiFactReader ReadOrderHeader() => new EdiFactReader(_parts.TakeWhile(x => !Is(x, "LIN")));

        public IEnumerable<EdiFactReader> ReadOrderLines()
        {
            List<EdiFactPart> line = null;
            foreach (var part in _parts.SkipWhile(x => !Is(x, "LIN")).TakeWhile(x => !Is(x, "UNS") && !Is(x, "UNT")))
            {
                if (Is(part, "LIN"))
                {
                    if (line != null) yield return new EdiFactReader(line);
                    line = new List<EdiFactPart>();
                }
                line.Add(part);
            }
            if (line != null) yield return new EdiFactReader(line);
        }

        public EdiFactPart Find(string identifier) => FindAll(identifier).FirstOrDefault();

        public EdiFactPart FindTakeFirst(string identifier) => Find(identifier);

        public IEnumerable<EdiFactPart> FindAll(string identifier) => _parts.Where(x => Is(x, identifier));

        /// <summary>
        /// The part whose second element names the qualifier, e.g. "PIA+5+123:SA" for "SA".
        /// </summary>
        public EdiFactPart FindBySegment(string identifier, string qualifier)
            => FindAll(identifier).FirstOrDefault(x => x.Segment(1)?.Value(0) == qualifier);

        private static bool Is(EdiFactPart part, string identifier)
            => part.Identifier == identifier || part.Identifier?.StartsWith(identifier + "+") == true;
    }
}
