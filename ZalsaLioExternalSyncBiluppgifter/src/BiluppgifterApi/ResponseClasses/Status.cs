/*
 * Wraps the status fields in a single Data property that has no explicit JSON name.
 */
namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class Status
{
    public StatusData? Data { get; set; }
}
