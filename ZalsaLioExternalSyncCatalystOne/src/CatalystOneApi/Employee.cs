/*
 * JSON model shared by the user export and the bulk-import payload. A UsersResponse wraps USERS,
 * which wraps a USER list. Each user carries creation and modification stamps plus standard and
 * custom fields. Most standard fields are ValueField objects holding a string value next to the
 * shared field attributes. The supervisor is instead referenced by an employee id.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

public class User
{
    /// <summary>
    /// CREATED stays a raw string, while LAST_MODIFIED is parsed because the repository's cutoff
    /// filter compares it.
    /// </summary>
    [JsonProperty("@CREATED")] public string CREATED { get; set; }
    /// <summary>
    /// Non-nullable, so a missing key leaves DateTime.MinValue and that user never passes a cutoff
    /// filter.
    /// </summary>
    [JsonProperty("@LAST_MODIFIED")] public DateTime LAST_MODIFIED { get; set; }
    [JsonProperty("STANDARD_FIELDS")] public StandardFields STANDARD_FIELDS { get; set; }
    [JsonProperty("CUSTOM_FIELDS")] public Customfields CUSTOM_FIELDS { get; set; }
}

public class Users
{
    [JsonProperty("USER")] public List<User> USER { get; set; }
    
}

public class UsersResponse
{
    [JsonProperty("USERS")] public Users USERS { get; set; }
}

public class StandardFields
{
    [JsonProperty("LAST_NAME")] public ValueField LAST_NAME { get; set; }

    [JsonProperty("USERNAME")] public ValueField USERNAME { get; set; }

    [JsonProperty("EMAIL")] public ValueField EMAIL { get; set; }

    [JsonProperty("UNIQUE_IMPORT_ID")] public ValueField UNIQUE_IMPORT_ID { get; set; }

    /// <summary>
    /// The hiring date arrives as an unparsed string inside its ValueField.
    /// </summary>
    [JsonProperty("HIRING_DATE")] public ValueField HIRING_DATE { get; set; }

    [JsonProperty("LANGUAGE")] public ValueField LANGUAGE { get; set; }

    [JsonProperty("EMPLOYMENT_STATUS")] public ValueField EMPLOYMENT_STATUS { get; set; }

    [JsonProperty("NAME")] public ValueField NAME { get; set; }

    /// <summary>
    /// Points to another user by EMPLOYEE_ID rather than holding a value.
    /// </summary>
    [JsonProperty("SUPERVISOR")] public Supervisor SUPERVISOR { get; set; }

    [JsonProperty("JOB_LOCATION")] public ValueField JOB_LOCATION { get; set; }

    [JsonProperty("JOB_ROLE")] public ValueField JOB_ROLE { get; set; }

    [JsonProperty("TYPE_OF_PAY")] public ValueField TYPE_OF_PAY { get; set; }
}

 

public class ValueField : BaseField
{
    [JsonProperty("value")] public string value { get; set; }
}

public class Supervisor : BaseField
{
    [JsonProperty("EMPLOYEE_ID")] public string EMPLOYEE_ID { get; set; }
}
