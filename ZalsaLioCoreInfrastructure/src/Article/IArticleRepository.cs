/*
 * Declares article import and supplier and category operations. Each import takes an
 * IArticleImportDto or plain values and reports its result as a bool. Supplier and category
 * imports are keyed by a nullable supplier identification number. The two list methods return
 * supplier and category rows that each carry a number, a name and a Parameter string.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Article
{
    public interface IArticleRepository
    {
        bool Import(IArticleImportDto dto);
        
        bool ImportByArticleNo(IArticleImportDto dto);
        
        /// <summary>
        /// The only input here is a supplier name, and the returned row has the same shape as the
        /// listed suppliers.
        /// </summary>
        IMelroroArticleSupplierDtoResult FindOrAddSupplier(IFindOrAddMelroroArticleSupplierDto findOrAddMelroroArticleSupplierDto);
        bool ImportArticleWithParameterIdentification(IArticleImportDto dto);
        bool ImportArticleCategoryBySupplierIdentification(int? supplierIdentification, string categoryName);
        bool ImportArticleSupplierBySupplierIdentification(int? dtoSupplierNo, string supplierName);
        IEnumerable<IMelroroArticleSupplierDtoResult> ListArticleSuppliersWithSupplierIdentification();
        IEnumerable<IMelroroArticleCategoryDtoResult> ListArticleCategoriesWithSupplierIdentification();
    }

    public interface IMelroroArticleSupplierDtoResult
    {
        int? SupplierNo { get; }
        string Name { get; }
        string Parameter { get; }
    }

    public interface IMelroroArticleCategoryDtoResult
    {
        int? CategoryNo { get; }
        string Name { get; }
        string Parameter { get; }
    }

    public interface IFindOrAddMelroroArticleSupplierDto
    {
        string SupplierName { get; }
    }
}
