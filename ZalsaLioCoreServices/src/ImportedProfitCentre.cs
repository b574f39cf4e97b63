/*
 * Declares profit-centre import. Import and DeleteAll work on a model with a nullable company and
 * on a company id. GetGuidId takes a required company id with a number string and returns Guid?,
 * so callers must handle null.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedProfitCentre;

public interface IImportedProfitCenterModel
{
    int? Company { get; }
    string Code { get; }
    string Name { get; }
    bool? Inactive { get; }
    Guid? Guid { get; }
    int? NoDelete { get; }
}

public interface IImportedProfitCenterService
{
    void Import(IImportedProfitCenterModel model);
    void DeleteAll(int companyId);
    Guid? GetGuidId(IProfitCentreGuidIdModel model);
}

public interface IProfitCentreGuidIdModel
{
    int CompanyId { get; }
    string ProfitCentreNumber { get; }
}
