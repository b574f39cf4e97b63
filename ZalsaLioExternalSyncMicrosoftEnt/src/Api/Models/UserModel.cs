/*
 * A Graph user as read from the users delta query, including its removal marker.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models;

public class UserModel
{
    /// <summary>
    /// Set only on entries for users removed since the previous delta; such entries carry little
    /// besides Id.
    /// </summary>
    [JsonPropertyName("@removed")] public _RemovedModel Removed { get; set; }

    public string Id { get; set; }
    public string DisplayName { get; set; }
    /// <summary>
    /// Binds to jobTitle through the case-insensitive options in EntraApi.
    /// </summary>
    public string Jobtitle { get; set; }
    public string Mail { get; set; }
    public string MobilePhone { get; set; }
    public string OfficeLocation { get; set; }
    public string UserPrincipalName { get; set; }
    public string City { get; set; }
    /// <summary>
    /// Nullable because a delta entry may leave the field out.
    /// </summary>
    public bool? AccountEnabled { get; set; }
    public string CompanyName { get; set; }
    public string Country { get; set; }
    public string Department { get; set; }
    public string EmployeeId { get; set; }
    public string EmployeeType { get; set; }
    public string FaxNumber { get; set; }
    public string PostalCode { get; set; }
    public string State { get; set; }
    public string StreetAddress { get; set; }
    public string UserType { get; set; }
}
