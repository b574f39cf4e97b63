/*
 * Contract for building a ValbeTra client from a base URI and authentication.
 */
using System;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;

namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra;

public interface IValbeTraClientFactory
{
    IValbeTraClient Create(Uri apiBaseUri, IMelroroAuthentication melroroAuthentication);
}
