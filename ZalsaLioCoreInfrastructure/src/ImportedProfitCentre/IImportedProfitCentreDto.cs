/*
 * One profit centre code and name for a company, with an optional Inactive flag and guid.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedProfitCentre
{
    public interface IImportedProfitCentreDto
    {
        int? Company { get; }
        string Code { get; }
        string Name { get; }
        bool? Inactive { get; }
        Guid? Guid { get; }
        int? NoDelete { get; }
    }
}
