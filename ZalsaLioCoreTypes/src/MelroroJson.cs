/*
 * Wraps System.Text.Json with two shared preset options, compact and indented, so callers can
 * serialize and deserialize strings, UTF-8 bytes and streams with one set of conventions. Both
 * presets come from BuildDefaultOptions, which applies SetDefaultOptions: camel-case names,
 * case-insensitive reading, nulls left out on write, trailing commas allowed, enums as strings,
 * and two nested converters that write DateTime values through FormatDateTime. Every overload that
 * takes options falls back to the compact preset when given null, and deserialization uses the
 * compact preset by default because indentation only affects writing.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;

namespace ZalsaLio.Core.Types;

public static class MelroroJson
{

    #region Configuration

    public const string DEFAULT_DATE_TIME_FORMAT_WITH_MILLIS_UTC = "yyyy-MM-dd HH:mm:ss.fffZ";
    public const string DEFAULT_DATE_TIME_FORMAT_WITH_MILLIS = "yyyy-MM-dd HH:mm:ss.fff";
    public const string DEFAULT_DATE_TIME_FORMAT_UTC = "yyyy-MM-dd HH:mm:ssZ";
    public const string DEFAULT_DATE_TIME_FORMAT = "yyyy-MM-dd HH:mm:ss";
    public const string DEFAULT_DATE_FORMAT = "yyyy-MM-dd";

    /// <summary>
    /// Built once at type initialization and shared by every call; the serializer treats options as
    /// read-only after first use, so changing these afterwards throws InvalidOperationException.
    /// </summary>
    private static readonly JsonSerializerOptions _optionsIndented = BuildDefaultOptions(true);
    private static readonly JsonSerializerOptions _optionsCompact = BuildDefaultOptions(false);

    #endregion

    #region Serialization

    /// <summary>
    /// An explicit options instance replaces the presets entirely, so it carries none of the
    /// defaults unless the caller built it with BuildDefaultOptions or SetDefaultOptions.
    /// </summary>
    public static string Serialize<T>(T value, JsonSerializerOptions? options)
    {
        var finalOptions = options ?? _optionsCompact;
        return JsonSerializer.Serialize(value, finalOptions);
    }

    public static string Serialize(object? value, Type type, JsonSerializerOptions? options)
    {
        var finalOptions = options ?? _optionsCompact;
        return JsonSerializer.Serialize(value, type, finalOptions);
    }

    /// <summary>
    /// The flag picks a preset: true gives multi-line output, false gives the compact single-line
    /// form.
    /// </summary>
    public static string Serialize<T>(T value, bool indented = false)
    {
        var options = indented ? _optionsIndented : _optionsCompact;
        return JsonSerializer.Serialize(value, options);
    }

    public static string Serialize(object? value, Type type, bool indented = false)
    {
        var options = indented ? _optionsIndented : _optionsCompact;
        return JsonSerializer.Serialize(value, type, options);
    }

    public static byte[] SerializeToUtf8Bytes<T>(T value, JsonSerializerOptions? options)
    {
        return JsonSerializer.SerializeToUtf8Bytes(value, options ?? _optionsCompact);
    }

    public static byte[] SerializeToUtf8Bytes<T>(T value, bool indented = false)
    {
        var options = indented ? _optionsIndented : _optionsCompact;
        return JsonSerializer.SerializeToUtf8Bytes(value, options);
    }

    /// <summary>
    /// Writes straight into the caller's stream and leaves it open; ConfigureAwait(false) keeps the
    /// continuation off any captured context.
    /// </summary>
    public static async Task SerializeAsync<T>(Stream stream, T value, bool indented = false)
    {
        var options = indented ? _optionsIndented : _optionsCompact;
        await JsonSerializer.SerializeAsync(stream, value, options).ConfigureAwait(false);
    }

    public static async Task SerializeAsync(Stream stream, object? value, Type type, bool indented = false)
    {
        var options = indented ? _optionsIndented : _optionsCompact;
        await JsonSerializer.SerializeAsync(stream, value, type, options).ConfigureAwait(false);
    }

    #endregion

    #region Deserialization

    /// <summary>
    /// Malformed JSON, or a shape that doesn't fit T, surfaces as a JsonException from the
    /// serializer; the JSON literal null yields default.
    /// </summary>
    public static T? Deserialize<T>(string json, JsonSerializerOptions? options = null)
    {
        var finalOptions = options ?? _optionsCompact;
        return JsonSerializer.Deserialize<T>(json, finalOptions);
    }

    public static object? Deserialize(string json, Type type, JsonSerializerOptions? options = null)
    {
        var finalOptions = options ?? _optionsCompact;
        return JsonSerializer.Deserialize(json, type, finalOptions);
    }

    public static T? Deserialize<T>(byte[] utf8Bytes, JsonSerializerOptions? options = null)
    {
        var finalOptions = options ?? _optionsCompact;
        return JsonSerializer.Deserialize<T>(utf8Bytes, finalOptions);
    }

    public static object? Deserialize(byte[] utf8Bytes, Type type, JsonSerializerOptions? options = null)
    {
        var finalOptions = options ?? _optionsCompact;
        return JsonSerializer.Deserialize(utf8Bytes, type, finalOptions);
    }

    public static async Task<T?> DeserializeAsync<T>(Stream stream, JsonSerializerOptions? options = null)
    {
        var finalOptions = options ?? _optionsCompact;
        return await JsonSerializer.DeserializeAsync<T>(stream, finalOptions).ConfigureAwait(false);
    }

    public static async Task<object?> DeserializeAsync(Stream stream, Type type, JsonSerializerOptions? options = null)
    {
        var finalOptions = options ?? _optionsCompact;
        return await JsonSerializer.DeserializeAsync(stream, type, finalOptions).ConfigureAwait(false);
    }

    #endregion

    #region Configuration & DateTimeConverter


    /// <summary>
    /// Creates a fresh instance on each call, so callers can add their own converters or settings
    /// before first use without touching the shared presets.
    /// </summary>
    public static JsonSerializerOptions BuildDefaultOptions(bool indented = false)
    {
        var options = new JsonSerializerOptions();
        SetDefaultOptions(options);
        options.WriteIndented = indented;

        return options;
    }

    /// <summary>
    /// Mutates the given instance in place, so it must run before that instance is first used;
    /// calling it twice on one instance adds second copies of the three converters.
    /// </summary>
    public static void SetDefaultOptions(JsonSerializerOptions options)
    {
        options.PropertyNameCaseInsensitive = true;
        options.PropertyNamingPolicy = JsonNamingPolicy.CamelCase;
        options.DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull;
        options.AllowTrailingCommas = true;
        // Enums are read and written as their names rather than as numbers.
        options.Converters.Add(new JsonStringEnumConverter());
        // The two are registered together: the first handles DateTime and the second handles
        // DateTime?, including JSON null.
        options.Converters.Add(new DateTimeConverter());
        options.Converters.Add(new NullableDateTimeConverter());
    }

    /// <summary>
    /// Chooses the shortest of five layouts. A value at exactly midnight prints as a date only, so
    /// its Kind is not written. Otherwise it prints seconds, with a .fff fraction only when
    /// milliseconds are nonzero, and a literal Z appended only for DateTimeKind.Utc. For example, a
    /// UTC value at 10:15:30.250 ends in 10:15:30.250Z, while a local value at 10:15:30.000 ends in
    /// 10:15:30. Ticks finer than a millisecond are never written.
    /// </summary>
    public static string FormatDateTime(DateTime value) =>
        value == value.Date
            ? value.ToString(DEFAULT_DATE_FORMAT, CultureInfo.InvariantCulture)
            : value.Millisecond == 0 ?
                value.ToString(value.Kind == DateTimeKind.Utc ? DEFAULT_DATE_TIME_FORMAT_UTC : DEFAULT_DATE_TIME_FORMAT, CultureInfo.InvariantCulture) :
                value.ToString(value.Kind == DateTimeKind.Utc ? DEFAULT_DATE_TIME_FORMAT_WITH_MILLIS_UTC : DEFAULT_DATE_TIME_FORMAT_WITH_MILLIS, CultureInfo.InvariantCulture);

    /// <summary>
    /// Writes a DateTime through a formatter and reads it through a parser, and the constructor can
    /// replace either one.
    /// </summary>
    public class DateTimeConverter : JsonConverter<DateTime>
    {
        private readonly Func<DateTime, string> _formatter;
        private readonly Func<string, DateTime> _parser;

        /// <summary>
        /// Null arguments fall back to FormatDateTime and an invariant-culture parse.
        /// </summary>
        public DateTimeConverter(Func<DateTime, string>? formatter = null, Func<string, DateTime>? parser = null)
        {
            _formatter = formatter ?? FormatDateTime;
            // RoundtripKind keeps a trailing Z as UTC, so a UTC value written by
            // FormatDateTime reads back with Kind Utc.
            _parser = parser ?? (value => DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind));
        }

        public override DateTime Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            // Rejects any target type other than non-nullable DateTime.
            if (typeToConvert != typeof(DateTime))
            {
                throw new InvalidCastException("Unexpected type '" + typeToConvert.FullName + "' trying to parse a DateTime");
            }

            // Only a JSON string token is accepted; the default parser throws FormatException for
            // text that DateTime.Parse can't read.
            if (reader.TokenType == JsonTokenType.String)
            {
                return _parser(reader.GetString()!);
            }

            throw new JsonException($"Invalid DateTime value: {reader.TokenType}");
        }

        public override void Write(Utf8JsonWriter writer, DateTime value, JsonSerializerOptions options)
        {
            writer.WriteStringValue(_formatter(value));
        }
    }

    /// <summary>
    /// Uses the same format and parse rules as DateTimeConverter, and also maps JSON null to a null
    /// value and back.
    /// </summary>
    public class NullableDateTimeConverter : JsonConverter<DateTime?>
    {
        private readonly Func<DateTime, string> _formatter;
        private readonly Func<string, DateTime> _parser;

        public NullableDateTimeConverter(Func<DateTime, string>? formatter = null, Func<string, DateTime>? parser = null)
        {
            _formatter = formatter ?? FormatDateTime;
            _parser = parser ?? (value => DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind));
        }

        public override DateTime? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            // Accepts both DateTime and DateTime? as the target type.
            if (typeToConvert != typeof(DateTime) && typeToConvert != typeof(DateTime?))
            {
                throw new InvalidCastException("Unexpected type '" + typeToConvert.FullName + "' trying to parse a DateTime");
            }

            // JSON null becomes a null DateTime? instead of an error.
            if (reader.TokenType == JsonTokenType.Null)
            {
                return null;
            }

            if (reader.TokenType == JsonTokenType.String)
            {
                return _parser(reader.GetString()!);
            }

            throw new JsonException($"Invalid DateTime value: {reader.TokenType}");
        }

        public override void Write(Utf8JsonWriter writer, DateTime? value, JsonSerializerOptions options)
        {
            // A null value writes the JSON null literal rather than a string.
            if (value == null)
            {
                writer.WriteNullValue();
            }
            else
            {
                writer.WriteStringValue(_formatter(value.Value));
            }
        }
    }

    #endregion
}
