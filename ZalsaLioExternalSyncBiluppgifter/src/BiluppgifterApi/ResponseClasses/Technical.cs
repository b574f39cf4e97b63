/*
 * Wraps the technical fields in a single Data property that has no explicit JSON name.
 */
namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class Technical
{
    #region Data

    public TechnicalData? Data { get; set; }

    #endregion
}
