/*
 * Deserialization targets for the users query: UsersResponse holds the users page, Users holds its
 * items, and each User carries account fields with a nested EmployeeType and Company. The JSON
 * property names match the fields requested in OrdrestyringApi.Users, so a field added to one side
 * must be added to the other to be filled. Users yields each User exactly as deserialized, with no
 * further mapping.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Ordrestyring.Api
{
    public class UsersResponse
    {
        [JsonProperty("users")]
        public Users Users { get; set; }
    }

    public class EmployeeType
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }
    }

    public class Company
    {
        [JsonProperty("agreementNumber")]
        public int AgreementNumber { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }
    }

    public class User
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("active")]
        public bool Active { get; set; }

        [JsonProperty("userName")]
        public string UserName { get; set; }

        [JsonProperty("fullName")]
        public string FullName { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("phoneNumber")]
        public string PhoneNumber { get; set; }

        [JsonProperty("mobilePhoneNumber")]
        public string MobilePhoneNumber { get; set; }

        /// <summary>
        /// Nullable int, so a null createdAt deserializes as null; the value is kept as the service
        /// sends it, with no conversion to DateTime.
        /// </summary>
        [JsonProperty("createdAt")]
        public int? CreatedAt { get; set; }

        [JsonProperty("role")]
        public string Role { get; set; }

        [JsonProperty("employeeType")]
        public EmployeeType EmployeeType { get; set; }

        [JsonProperty("company")]
        public Company Company { get; set; }
    }

    public class Users
    {
        [JsonProperty("items")]
        public List<User> Items { get; set; }
    }
}
