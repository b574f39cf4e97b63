/*
 * Reads null or empty input as "0", casts the number to TaxReductionType and lowercases its text.
 * Non-numeric input still throws.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public static class TaxReductionTypeExtension
    {
        public static string GetKeyName(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                value = "0";
            }

            return ((TaxReductionType)int.Parse(value)).ToString().ToLower();
        }

    }
}
