/*
 * Root of a company response: a type string, OwnerAttributes from "attributes", and a single
 * Vehicle read from "vehicles".
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses
{
    public class endpoint_Company_Data
    {
        [JsonPropertyName("type")]
        public string Type { get; set; }

        [JsonPropertyName("attributes")]
        public OwnerAttributes Attributes { get; set; }

        [JsonPropertyName("vehicles")]
        public Vehicle Vehicle { get; set; }
    }
}
