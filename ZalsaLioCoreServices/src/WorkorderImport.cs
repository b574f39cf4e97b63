/*
 * Declares a workorder import that takes a dynamic mapping root model over a caller-supplied class
 * type, along with a company id, a default project and an AllowUpdate flag. It returns a Success
 * flag and a result exposing only an int Id. A second overload also takes pre-invoice line mapping
 * models typed over another class.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.DynamicMapping;

namespace ZalsaLio.Core.Services.WorkorderImport;

public interface IWorkorderImportService
{
    IWorkorderImportResult Import<TWorkorderModel>(IWorkorderDynamicMappingModel<TWorkorderModel> workorder) where TWorkorderModel : class;
    /// <summary>
    /// The two-type model derives from the one-type model, so either overload accepts it. Overload
    /// resolution prefers this one because its parameter type matches exactly.
    /// </summary>
    IWorkorderImportResult Import<TWorkorderModel, TPreInvoiceLineModel>(IWorkorderDynamicMappingModel<TWorkorderModel, TPreInvoiceLineModel> workorder) where TWorkorderModel : class where TPreInvoiceLineModel : class;
}

public interface IWorkorderImportResult
{
    bool Success { get; }
    IWorkorderModelResult Result { get; }
}

/// <summary>
/// Holds only Id and is a different type from the larger IWorkorderModelResult in the Workorder
/// namespace.
/// </summary>
public interface IWorkorderModelResult
{
    int Id { get; }
}

public interface IWorkorderDynamicMappingModel<TModel> : IDynamicMappingRootModel<TModel> where TModel : class
{
    int CompanyId { get; }
    string DefaultProject { get; }
    bool AllowUpdate { get; }
}

public interface IWorkorderDynamicMappingModel<TModel, TPreInvoiceLineModel> : IWorkorderDynamicMappingModel<TModel> where TModel : class where TPreInvoiceLineModel : class
{
    IEnumerable<IPreInvoiceLineDynamicMappingModel<TPreInvoiceLineModel>> PreInvoiceLineModels { get; }
}

public interface IPreInvoiceLineDynamicMappingModel<TModel> : IDynamicMappingModel<TModel> where TModel : class
{
}
