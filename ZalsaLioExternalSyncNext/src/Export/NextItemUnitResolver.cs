using ZalsaLio.ExternalSync.Next.ApiClient.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Next.Export
{
    /// <summary>
    /// Resolves Melroro's fixed unit selectors to Next.iO's catalogue rows.
    /// Various Melroro unit selectors resolve through <see cref="NextItemUnitResolver"/>
    /// against Next.iO's measurement-unit catalogue. <c>-1</c> and <c>-2</c> are
    /// fixed built-in aliases (<see cref="BuiltInHourId"/> /
    /// <see cref="BuiltInKilometerId"/>).
    /// </summary>
    public static class NextItemUnitResolver
    {
        public const string Kilometer = "km";
        public const string Piece = "st";

        private static readonly string[] HourCodes = { "h", "tim", "timme", "timmar" };
        public const int BuiltInKilometerId = -2;
        public const int BuiltInHourId = -1;

        /// <summary>
        /// A null id returns null without scanning; an id with no matching unit also returns null.
        /// </summary>
        public static NextItemUnit ById(IEnumerable<NextItemUnit> units, int? id)
        {
            return !id.HasValue ? null : units.FirstOrDefault(u => u.Id == id.Value);
        }

        /// <summary>
        /// Ids already -1 or -2 pass through. Otherwise an hour-coded unit gives -1, and any other
        /// unit, including null, gives -2.
        /// </summary>
        public static int BuiltInMeasureItemUnitId(int measureItemUnitId, NextItemUnit measureUnit)
        {
            if (measureItemUnitId == BuiltInKilometerId || measureItemUnitId == BuiltInHourId)
                return measureItemUnitId;
            return measureUnit != null && Find(new[] { measureUnit }, HourCodes) != null
                ? BuiltInHourId
                : BuiltInKilometerId;
        }

        /// <summary>
        /// Codes are tried in the given order, so an earlier code wins even when a later code
        /// matches an earlier unit.
        /// </summary>
        public static NextItemUnit Find(IEnumerable<NextItemUnit> units, params string[] codes)
        {
            foreach (var code in codes)
            {
                var unit = units.FirstOrDefault(u => Is(u, code));
                if (unit != null) return unit;
            }
            return null;
        }

        /// <summary>
        /// Matches the trimmed ExternalCode or Name, ignoring case. The code argument itself is not
        /// trimmed.
        /// </summary>
        public static bool Is(NextItemUnit unit, string code)
        {
            return string.Equals(unit.ExternalCode?.Trim(), code, StringComparison.OrdinalIgnoreCase)
                || string.Equals(unit.Name?.Trim(), code, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Candidate catalogue codes for a fuel type id.
        /// <c>-10</c> → kWh. <c>-9</c> and <c>-5</c> → kg, Nm3, m3.
        /// All other fuel types → l, liter.
        /// </summary>
        public static string[] FuelConsumptionUnitCodes(int nextFuelTypeId)
        {
            switch (nextFuelTypeId)
            {
                case -10: return new[] { "kWh" };
                case -9:
                case -5: return new[] { "kg", "Nm3", "m3" };
                default: return new[] { "l", "liter" };
            }
        }
    }
}
