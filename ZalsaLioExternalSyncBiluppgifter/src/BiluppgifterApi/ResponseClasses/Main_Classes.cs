/*
 * Response DTOs that System.Text.Json fills from the API's JSON; the endpoint_* root classes reach
 * them through wrapper properties such as Basic.Data and Inspection.Data. Properties marked with
 * JsonPropertyName bind to the snake_case keys named there. The others (Vin, Make, Color, Meter,
 * City, Data) rely on name matching, which is case-sensitive unless the serializer options say
 * otherwise.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses
{
    public class Attributes
    {
        [JsonPropertyName("regno")]
        public string LicensePlate { get; set; }

        public string Vin { get; set; }
    }

    public class Basic
    {
        public BasicData Data { get; set; }
    }

    public class BasicData
    {
        public string Make { get; set; }
        public string Model { get; set; }
        /// <summary>
        /// Typed as object so that any JSON shape is accepted; the serializer stores it as a
        /// JsonElement, which the caller must inspect itself.
        /// </summary>
        public object Status { get; set; }
        public string Color { get; set; }
        public string Type { get; set; }

        [JsonPropertyName("type_class")]
        public string TypeClass { get; set; }

        /// <summary>
        /// Non-nullable int: a missing key leaves 0, but a JSON null here makes deserialization
        /// throw.
        /// </summary>
        [JsonPropertyName("vehicle_year")]
        public int VehicleYear { get; set; }

        [JsonPropertyName("model_year")]
        public int ModelYear { get; set; }

        [JsonPropertyName("reused_regno")]
        public bool ReusedLicensePlate { get; set; }
    }

    public class Inspection
    {
        public InspectionData Data { get; set; }
    }

    public class InspectionData
    {
        /// <summary>
        /// Dates are kept as raw strings, so nothing is validated or parsed while deserializing.
        /// </summary>
        [JsonPropertyName("latest_inspection")]
        public string LastInspectionDate { get; set; }

        [JsonPropertyName("inspection_valid_until")]
        public string InspectionValidUntil { get; set; }

        /// <summary>
        /// Nullable, so a JSON null is accepted and stays null instead of causing an exception.
        /// </summary>
        public int? Meter { get; set; }

        /// <summary>
        /// Each array element arrives as a JsonElement because the element type is object.
        /// </summary>
        [JsonPropertyName("next_inspection_range")]
        public object[] NextInspectionDateRange { get; set; }
    }

    public class Address
    {
        [JsonPropertyName("co")]
        public object CareOf { get; set; }

        [JsonPropertyName("name")]
        public string StreetAddress { get; set; }

        /// <summary>
        /// Bound as an int, so by default only a JSON number fits; a quoted postal code makes
        /// deserialization throw unless the options allow reading numbers from strings.
        /// </summary>
        [JsonPropertyName("zip_code")]
        public int PostalCode { get; set; }

        public string City { get; set; }
    }

    public class Meta
    {
        [JsonPropertyName("pagination")]
        public Pagination Pagination { get; set; }
    }

    public class Pagination
    {
        [JsonPropertyName("total")]
        public int Total { get; set; }

        [JsonPropertyName("count")]
        public int Count { get; set; }

        [JsonPropertyName("per_page")]
        public int PerPage { get; set; }

        [JsonPropertyName("current_page")]
        public int CurrentPage { get; set; }

        [JsonPropertyName("total_pages")]
        public int TotalPages { get; set; }

        [JsonPropertyName("links")]
        public Links Links { get; set; }
    }

    public class Links
    {
        [JsonPropertyName("next")]
        public string Next { get; set; }
    }

    public class Name
    {
        [JsonPropertyName("given_name")]
        public string GivenName { get; set; }

        [JsonPropertyName("first_name")]
        public string FirstName { get; set; }

        /// <summary>
        /// Typed as object like CareOf, so it accepts null, a string or any other JSON value as a
        /// JsonElement.
        /// </summary>
        [JsonPropertyName("middle_name")]
        public object MiddleName { get; set; }

        [JsonPropertyName("last_name")]
        public string LastName { get; set; }

        [JsonPropertyName("full_name")]
        public string FullName { get; set; }

        [JsonPropertyName("legal_name")]
        public string LegalName { get; set; }
    }
}
