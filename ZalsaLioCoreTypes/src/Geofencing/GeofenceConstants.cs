namespace ZalsaLio.Core.Types.Geofencing;

/// <summary>
/// Lowercase text forms; a case-sensitive comparison only matches these exact spellings.
/// </summary>
public static class TimeReportLineUnit
{
	public const string Marker = "marker";
	public const string TimeHours = "timehours";
	public const string TimeMinutes = "timeminutes";
	public const string DistanceKm = "distancekm";
}

/// <summary>
/// Both sentinels are -1, so no real key or tracking id may ever be -1.
/// </summary>
public static class TimeReportSplit
{
	// Used for time spent not tied to a specific source tracking record
	// or to a keyId. For example time spent driving between jobs.
	public const int OverheadKeyId = -1;
	// Used when a time report line is not tied to a specific tracking record.
	public const int NoSourceTrackingId = -1;
}
