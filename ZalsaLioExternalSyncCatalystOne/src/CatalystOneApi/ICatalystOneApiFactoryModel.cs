/*
 * Settings a repository reads once at construction: the base URL plus separate read and write
 * credentials.
 */
namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi
{
    public interface ICatalystOneApiFactoryModel 
    {
        string BaseUrl { get; }

        ICatalystOneApiAuthentication ImportAuthentication { get; }

        ICatalystOneApiAuthentication ExportAuthentication { get; }

    }
}
