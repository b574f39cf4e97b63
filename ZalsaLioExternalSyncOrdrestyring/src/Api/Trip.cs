/*
 * OsTrip identifies a trip the remote side already holds by its OsId and case, while MelroroTrip
 * carries a whole local trip in the shape the export sends.
 */
namespace ZalsaLio.ExternalSync.Ordrestyring.Api;

public class OsTrip
{
    public OsTrip()
    {
    }
    /// <summary>
    /// Copies Id into OsId and CaseNumber into CaseId.
    /// </summary>
    public OsTrip(TripsResponse.Trip trip)
    {
        OsId = trip.Id;
        CaseId = trip.CaseNumber;
        ExternalId = trip.ExternalId;
    }

    public int OsId { get; set; }

    public string CaseId { get; set; }

    public string ExternalId { get; set; }
}

public class MelroroTrip
{
    public string Car { get; set; }
    public int StartTime { get; set; }
    public string StartAddress { get; set; }
    public int StopTime { get; set; }
    public string StopAddress { get; set; }
    /// <summary>
    /// The export scales the source distance by 1000 and truncates it, e.g. 12.3456 becomes 12345.
    /// </summary>
    public int Distance { get; set; }
    public string CarRegistrationNumber { get; set; }
    public string ExternalId { get; set; }
    public string Serial { get; set; }
    public Point StartPoint { get; set; }
    public Point StopPoint { get; set; }
    public int? CaseId { get; set; }
}
