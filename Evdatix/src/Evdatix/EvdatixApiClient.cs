/*
 * Sends a route's waypoints and a vehicle description to a remote fee service and returns the
 * first route it reports. The first coordinate's time is converted from UTC to the Central
 * European zone to set the query's date and time. All coordinates are turned into second offsets
 * from that first time. The query is posted as JSON, a failed status becomes an exception, and the
 * body is deserialized into `EvdatixResponse`. The injected `HttpClient` is expected to carry a
 * `BaseAddress`, because the post uses a relative path.
 */
using DrivingLogService.Evdatix.Models;
using Evdatix.Models;
using Evdatix.Exceptions;
using Evdatix.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
 
namespace Evdatix
{
    public class EvdatixApiClient
    {
        private readonly HttpClient _client;
        private readonly string _apiKey;
 
        public EvdatixApiClient(HttpClient client, string apiKey)
        {
            _client = client;
            _apiKey = apiKey;
        }
 
        public async Task<Route> CalculateEvdatix(IEnumerable<Coordinate> coords, VehicleDefinition vehicleDefinition, Action<string> log=null)
        {
            // Removing the header before adding it keeps repeated calls from piling up several key
            // values. This edits the client's default headers, so every request sent through the
            // same `HttpClient` carries the key.
            _client.DefaultRequestHeaders.Remove("Ocp-Apim-Subscription-Key");
            _client.DefaultRequestHeaders.Add("Ocp-Apim-Subscription-Key", _apiKey);
 
            // `First` throws `InvalidOperationException` on an empty sequence. The time must not
            // have `DateTimeKind.Local`, because `ConvertTimeFromUtc` throws `ArgumentException`
            // for that kind and treats `Unspecified` as UTC.
            var origin = coords.First().Time;
            log?.Invoke($"origin timestamp before time zone conversion: {origin}");
 
            // Windows knows the zone by its Windows id, Mono on Linux only by its IANA id (Europe/Berlin);
            // an unknown id throws TimeZoneNotFoundException.
            var europeTimeZone = TimeZoneInfo.FindSystemTimeZoneById(Environment.OSVersion.Platform == PlatformID.Unix ? "Europe/Berlin" : "W. Europe Standard time");
 
            var originTimeZoneConverted = TimeZoneInfo.ConvertTimeFromUtc(origin, europeTimeZone);
            log?.Invoke($"origin timestamp after timezone conversion: {originTimeZoneConverted}");
 
            // Waypoints carry offsets in seconds from the first point, so only this single start
            // date and time fix them in absolute time.
            var evdatixQuery = new EvdatixQuery() { Waypointlist = coords.ToOffsetCoordinate() };
             
            // Built from the converted local time, so a UTC time just before midnight can land on
            // the next day. Padding gives "yyyymmdd", for example month 3 and day 5 give "03" and
            // "05".
            evdatixQuery.Dato_yyyymmdd = $"{originTimeZoneConverted.Year}{AddLeadingZero(originTimeZoneConverted.Month.ToString())}{AddLeadingZero(originTimeZoneConverted.Day.ToString())}";
            evdatixQuery.Tidspunkt_hhmm = $"{AddLeadingZero(originTimeZoneConverted.Hour.ToString())}{AddLeadingZero(originTimeZoneConverted.Minute.ToString())}";
            evdatixQuery.Bilsize = (int)vehicleDefinition.VehicleSize;
            evdatixQuery.Litenbiltype = (int)vehicleDefinition.SmallCarType;
            evdatixQuery.Storbiltype = (int)vehicleDefinition.LargeCarType;
            // `decimal.ToString()` uses the current culture, so the decimal separator sent depends
            // on the thread's culture.
            evdatixQuery.Billengdeunder = vehicleDefinition.CarLengthUnder.ToString();
            evdatixQuery.Retur = 0;
            evdatixQuery.Tidsreferanser = 1;
 
            var json = JsonSerializer.Serialize(evdatixQuery);
            log?.Invoke("evdatix api query: " + json);
 
            var content = new StringContent(json, Encoding.UTF8, "application/json");
 
            // A relative URI resolved against `_client.BaseAddress`. Without a base address,
            // `PostAsync` throws `InvalidOperationException`.
            var response = await _client.PostAsync("/vCustomer/api/bomstasjoner/GetFeesByWaypointList", content);
 
            if (!response.IsSuccessStatusCode)
            {
                // Only an exact "Quota Exceeded" reason phrase maps to
                // `ApiQuotaExceededException`. Every other unsuccessful status becomes an
                // `HttpRequestException`.
                if (response.ReasonPhrase == "Quota Exceeded")
                {
                    throw new ApiQuotaExceededException("Quota exceeded, try again later");
                }
                else
                {
                    throw new HttpRequestException("Unknown error: " + response.ReasonPhrase);
                }
            }
 
            var responseJson = await response.Content.ReadAsStringAsync();
            // Only the first route is returned. A missing `Tur` makes this throw a
            // `NullReferenceException`, and an empty one throws `ArgumentOutOfRangeException`.
            return JsonSerializer.Deserialize<EvdatixResponse>(responseJson).Tur[0];
        }
 
        /// <summary>
        /// Pads to a width of two with '0', so "7" becomes "07". Strings of two or more characters
        /// are returned unchanged.
        /// </summary>
        public static string AddLeadingZero(string input)
        {
            return input.PadLeft(2, '0');
        }
    }
}
