/*
 * Read options; a null FetchFromLastModified returns every user unfiltered.
 */
using System;

namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi
{
    public interface IEmployeeDto
    {
        DateTime? FetchFromLastModified { get; }
       
    }
}
