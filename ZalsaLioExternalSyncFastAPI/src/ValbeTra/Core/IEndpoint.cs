/*
 * Marker endpoint interfaces; the generic one adds a covariant Commands property.
 */
namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core
{
    public interface IEndpoint<TEntity, out TCommand> : IEndpoint<TEntity>
    {
        TCommand Commands { get; }
    }

    public interface IEndpoint<TEntity>
    {
    }
}
