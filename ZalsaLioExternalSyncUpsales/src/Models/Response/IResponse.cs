/*
 * Common shape of an API reply: payload, error and paging metadata.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models.Response
{
    public interface IResponse<T>
    {
        T data { get; set; }

        Error error { get; set; }

        Metadata metadata { get; set; }
    }
}
