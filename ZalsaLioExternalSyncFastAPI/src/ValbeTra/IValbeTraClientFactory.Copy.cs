/*
 * Declares a factory that builds a client from a base URI and authentication.
 */
using System;


namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra
{
    public interface IValbeTraClientFactory
    {
        Core.IValbeTraClient Create(Uri apiBaseUri, Core.IMelroroAuthentication melroroAuthentication);
    }
}
