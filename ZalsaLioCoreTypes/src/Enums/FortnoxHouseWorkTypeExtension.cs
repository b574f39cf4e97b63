/*
 * Parses a numeric string, casts it to the house-work type and returns its ToString text. Null or
 * non-numeric input throws.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public static class FortnoxHouseWorkTypeExtension
    {
        public static string GetKeyName(string value)
        {
            return ((FortnoxHouseWorkType)int.Parse(value)).ToString();
        }

    }
}
