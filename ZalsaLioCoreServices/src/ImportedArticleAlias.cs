/*
 * Declares alias import: customer and article numbers plus an alias under a required company id.
 * Import returns a bool and DeleteAll takes a company id.
 */
namespace ZalsaLio.Core.Services.ImportedArticleAlias;

public interface IImportedArticleAliasModel
{
    int CompanyId { get; }
    string CustomerNumber { get; }
    string ArticleNumber { get; }
    string Alias { get; }
    int? NoDelete { get; }
}

public interface IImportedArticleAliasService
{
    bool Import(IImportedArticleAliasModel model);
    void DeleteAll(int companyId);
}
