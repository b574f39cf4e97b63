/*
 * Declares a generic import of one salesman. It takes a dynamic mapping model over a
 * caller-supplied class type and returns an id, a SalesmanImportStatus and a warning string.
 */
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Services.SalesmanImport;

public interface ISalesmanImportService
{
    ISalesmanImportModelResult Import<TSalesmanModel>(ISalesmanDynamicMappingModel<TSalesmanModel> salesman) where TSalesmanModel : class;
}

public interface ISalesmanImportModelResult
{
    int Id { get; }
    SalesmanImportStatus ImportStatus { get; }
    string Warning { get; }
}

public interface ISalesmanDynamicMappingModel<TModel> : IDynamicMappingModel<TModel> where TModel : class
{
}

public interface ISalesmanExternalReferenceLookup
{
    string ExternalReference { get; }
}
