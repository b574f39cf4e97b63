/*
 * Checks four helpers: an encryption round trip through the INI key, integer text read as ticks,
 * JSON that hides secret-named properties, and parsing of name=value query lines.
 */
using System;
using System.Linq;
using Xunit;
using ZalsaLio.Core.Types.DecryptedString;
using ZalsaLio.Core.Types.Encryption;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;

namespace ZalsaLio.Core.Types.Tests
{
    public class CoreTypesTests
    {
        [Fact]
        public void IniFileStringDecryptsWhatTheIniKeyEncrypted()
        {
            const string value = "Data Source=localhost,1433;Password=Pw~z9";
            // The ciphertext must differ from the input, and IniFileString must recover the input
            // exactly.
            var written = new IniFileEncryption().Encrypt(value);

            Assert.NotEqual(value, written);
            Assert.Equal(value, new IniFileString(written).DecryptedValue);
        }

        [Fact]
        public void ToNullableDateTimeReadsIntegerTextAsTicksOnlyAbove1970()
        {
            var date = new DateTime(2024, 5, 1, 12, 30, 0);

            Assert.Equal(date, date.Ticks.ToString().ToNullableDateTime());
            // This ten-digit number is far below the tick count of 1970, so it gives null instead
            // of a date.
            Assert.Null("1714566600".ToNullableDateTime());
        }

        [Fact]
        public void ToMelroroJsonSafeRedactsSensitiveNames()
        {
            var json = new { User = "anna", ApiKey = "k-123", Password = "p-456" }.ToMelroroJsonSafe();

            Assert.Contains("anna", json);
            Assert.DoesNotContain("k-123", json);
            Assert.DoesNotContain("p-456", json);
            Assert.Contains(MelroroExtensions.SerializableRedacted, json);
        }

        [Fact]
        public void ReadQueriesFromStringKeepsLinesWithOneEqualsSign()
        {
            // Lines with no '=' or with two are dropped. The value after the sign is split on
            // commas and trimmed into "2" and "5".
            var input = string.Join(Environment.NewLine, "workorder_status = 2, 5", "no sign", "a=b=c", "company=7");

            var queries = DynamicQuery.DynamicQuery.ReadQueriesFromString(input).ToList();

            Assert.Equal(new[] { "workorder_status", "company" }, queries.Select(q => q.PropertyName));
            Assert.Equal(new[] { "2", "5" }, queries[0].GetValue<string[]>());
        }
    }
}
