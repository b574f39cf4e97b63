/*
 * JSON shapes for a user's custom fields. A FIELD list holds named entries, and each entry carries
 * either a single VALUE object or a VALUES list. Every value object wraps one lowercase "value"
 * string.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

public class Customfields{
	[JsonProperty("FIELD")]
	public List<CustomField> FIELD { get; set; }
}

public class CustomField:BaseField{
	[JsonProperty("@FIELD_ID")]
	public int FIELD_ID { get; set; }
	[JsonProperty("NAME")]
	public string NAME { get; set; }
	[JsonProperty("VALUE")]
	public CustomFieldValue VALUE { get; set; }
	/// <summary>
	/// Nothing here ties which of VALUE and VALUES is filled, so readers must check both.
	/// </summary>
	[JsonProperty("VALUES")]
	public CustomFieldValues VALUES { get; set; }
	
}

public class CustomFieldValue{
	[JsonProperty("value")]
	public string value { get; set; }
}

public class CustomFieldValues{
	[JsonProperty("VALUE")]
	public List<CustomFieldValue> VALUE { get; set; }
}
