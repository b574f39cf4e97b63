namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    /// <summary>
    /// One entry of the action list filters (ValuesFilter, RangeFilter).
    /// </summary>
    public interface IFilter
    {
    }
}
