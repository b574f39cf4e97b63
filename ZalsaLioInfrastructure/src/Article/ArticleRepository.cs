/*
 * Imports articles and their lookup values (units, categories, suppliers) into the SQL Server
 * database through an Entity Framework context that each public method opens and disposes itself.
 * The three article imports share one flow: resolve category, type and unit, find the article or
 * build a new one, copy the DTO fields, save, then record an import link when no supplier number
 * is given. Units, categories and suppliers are object_value rows grouped under an object_property
 * found by name, and a new row gets the next int_no after the current maximum. Supplier and
 * category rows are matched on a 'supplieridentification=<n>' pair inside their '&'-separated
 * parameter string.
 */
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Infrastructure.Article;

public class ArticleRepository : IArticleRepository
{
    /// <summary>
    /// Supplies the DatabaseConnectionString that every public method uses to open its own
    /// short-lived context; no context is kept between calls.
    /// </summary>
    private readonly ISystemOptions _systemOptions;

    public ArticleRepository(ISystemOptions systemOptions)
    {
        _systemOptions = systemOptions;
    }

    /// <summary>
    /// Upserts an article keyed by article number plus supplier number and returns false only when
    /// the DTO marks a not-yet-stored article as deleted, otherwise true. Category, type and unit
    /// are resolved first, and the unit lookup may insert and save a new unit row before any later
    /// check runs.
    /// </summary>
    public bool Import(IArticleImportDto dto)
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);

        var articleCategory = GetArticleCategory(db, dto.ArticleCategory);
        var articleType = GetArticleType(db);
        var articleUnit = GetArticleUnit(db, dto.UnitName);

        // With no match, a new article is built with int_no 0, product type 2, flags 0, the
        // resolved category and the default type; its id stays 0 until saved, which the later
        // checks use to tell insert from update.
        var toUpdateArticle = db.article.FirstOrDefault(x => x.str_no == dto.ArticleNo && x.int_supplier == dto.SupplierNo) ??
                                  new article { str_no = dto.ArticleNo
                                                    , int_no = 0
                                                    , int_category = articleCategory
                                                    , int_producttype = 2
                                                    , time_created = DateTime.Now
                                                    , int_type = articleType
                                                    , int_flags = 0 };

        // A deletion for an article that is not stored yet is dropped instead of being inserted as
        // a deleted row.
        if (dto.Deleted == 1 && toUpdateArticle.id == 0)
            return false;
        
        // Every field below is written from the DTO on both insert and update, so a null value in
        // the DTO replaces whatever was stored.
        toUpdateArticle.str_name = dto.Name;
        toUpdateArticle.dec_pricebuy = dto.PriceBuy;
        toUpdateArticle.dec_price = dto.Price;
        toUpdateArticle.int_unit = articleUnit;
        toUpdateArticle.time_modified = DateTime.Now;
        toUpdateArticle.dec_vatpercent = dto.VatPercent;
        toUpdateArticle.str_salesaccount = dto.SalesAccount;
        toUpdateArticle.str_constructionaccount = dto.ConstructionAccount;
        toUpdateArticle.str_euaccount = dto.EuAccount;
        toUpdateArticle.str_euvataccount = dto.EuVatAccount;
        toUpdateArticle.str_exportaccount = dto.ExportAccount;
        toUpdateArticle.str_purchaseaccount = dto.PurchaseAccount;
        toUpdateArticle.str_stockaccount = dto.StockAccount;
        toUpdateArticle.int_housework = dto.HouseWork;
        toUpdateArticle.int_houseworktype = dto.HouseWorkType;
        // The category is overwritten only when the DTO supplies one; e.g. an existing article in
        // category 4 with a null DTO category stays in 4, while a new article already holds the
        // default from GetArticleCategory.
        toUpdateArticle.int_category = dto.ArticleCategory.HasValue
            ? articleCategory
            : toUpdateArticle.int_category;
        toUpdateArticle.str_badge = dto.Badge;
        toUpdateArticle.int_supplier = dto.SupplierNo;
        // A null Deleted flag is stored as 0.
        toUpdateArticle.int_deleted = dto.Deleted.GetValueOrDefault();

        // id 0 marks the object built above, so it is added; a loaded article is marked modified
        // so all assigned fields are written.
        db.Entry(toUpdateArticle).State = toUpdateArticle.id == 0 ? System.Data.Entity.EntityState.Added:System.Data.Entity.EntityState.Modified;

        db.SaveChanges();

        // The link is written only for imports without a supplier number (null or 0), and only
        // after SaveChanges so it refers to the article's saved id.
        if(dto.SupplierNo.GetValueOrDefault() == 0)
            SetArticleLink(db, dto, toUpdateArticle);

        return true;
    }

    /// <summary>
    /// Same upsert as Import with two differences: the DTO category is used as given, with no
    /// fallback to the default category setting, so a new article can get a null category; and the
    /// badge is cut to 50 characters.
    /// </summary>
    public bool ImportArticleWithParameterIdentification(IArticleImportDto dto)
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
        var articleType = GetArticleType(db);
        var articleUnit = GetArticleUnit(db, dto.UnitName);

        var toUpdateArticle = db.article.FirstOrDefault(x => x.str_no == dto.ArticleNo && x.int_supplier == dto.SupplierNo) ??
                                  new article { str_no = dto.ArticleNo
                                                    , int_no = 0
                                                    , int_category = dto.ArticleCategory
                                                    , int_producttype = 2
                                                    , time_created = DateTime.Now
                                                    , int_type = articleType
                                                    , int_flags = 0 };

        if (dto.Deleted == 1 && toUpdateArticle.id == 0)
            return false;

        toUpdateArticle.str_name = dto.Name;
        toUpdateArticle.dec_pricebuy = dto.PriceBuy;
        toUpdateArticle.dec_price = dto.Price;
        toUpdateArticle.int_unit = articleUnit;
        toUpdateArticle.time_modified = DateTime.Now;
        toUpdateArticle.dec_vatpercent = dto.VatPercent;
        toUpdateArticle.str_salesaccount = dto.SalesAccount;
        toUpdateArticle.str_constructionaccount = dto.ConstructionAccount;
        toUpdateArticle.str_euaccount = dto.EuAccount;
        toUpdateArticle.str_euvataccount = dto.EuVatAccount;
        toUpdateArticle.str_exportaccount = dto.ExportAccount;
        toUpdateArticle.str_purchaseaccount = dto.PurchaseAccount;
        toUpdateArticle.str_stockaccount = dto.StockAccount;
        toUpdateArticle.int_housework = dto.HouseWork;
        toUpdateArticle.int_houseworktype = dto.HouseWorkType;
        // Keeps the stored category when the DTO has none; for a new article both sides equal the
        // DTO value.
        toUpdateArticle.int_category = dto.ArticleCategory ?? toUpdateArticle.int_category;
        toUpdateArticle.str_badge = Truncate(dto.Badge, 50);
        toUpdateArticle.int_supplier = dto.SupplierNo;
        toUpdateArticle.int_deleted = dto.Deleted.GetValueOrDefault();

        db.Entry(toUpdateArticle).State = toUpdateArticle.id == 0 ? System.Data.Entity.EntityState.Added:System.Data.Entity.EntityState.Modified;
        db.SaveChanges();
        if(dto.SupplierNo.GetValueOrDefault() == 0)
            SetArticleLink(db, dto, toUpdateArticle);
        return true;
    }

    /// <summary>
    /// Returns null or empty input unchanged, otherwise at most the first maxLength characters;
    /// e.g. a 60-character value with maxLength 50 comes back as its first 50 characters.
    /// </summary>
    private static string Truncate(string value, int maxLength)
    {
        if (string.IsNullOrEmpty(value))
            return value;
        return value.Length > maxLength ? value.Substring(0, maxLength) : value;
    }

    /// <summary>
    /// Creates a supplier row for the given supplier identification if none exists; returns true
    /// only when a row was added, and false for a null number or an already stored supplier.
    /// </summary>
    public bool ImportArticleSupplierBySupplierIdentification(int? dtoSupplierNo, string supplierName)
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
        var retVal = false;
        if (dtoSupplierNo == null)
            return retVal;
        // A missing 'article_supplier' property yields id 0, so the queries below then look at
        // values with property 0.
        var articleSupplierPropertyId = (db.object_property.FirstOrDefault(x => x.str_name == "article_supplier"))
            ?.id ?? 0;
        // Loaded only to compute the next int_no for a possible new row.
        var articleSupplierparams = db.object_value.Where(x => x.int_property == articleSupplierPropertyId).ToList();
        var parameterKey = "supplieridentification";
        var paramValue = dtoSupplierNo;
        var completeParameter = $"{parameterKey}={dtoSupplierNo}";
        // The database filter is a substring match, so 'supplieridentification=7' also hits
        // 'supplieridentification=71'; the in-memory check then splits the parameter on '&' and
        // '=' and needs the exact key and value, so only a pair whose value is '7' matches.
        var articleSupplier = db.object_value.Where(x => x.int_property == articleSupplierPropertyId && x.str_parameter.Contains(completeParameter)).ToList().FirstOrDefault(param =>
            param.str_parameter.Split('&').Any(p =>
            {
                var parts = p.Split('=');
                return parts.Length == 2 && parts[0] == parameterKey && parts[1] == paramValue.ToString();
            })) ?? new object_value{ int_no = articleSupplierparams.Any() ? articleSupplierparams.Max(x => x.int_no) + 1 : 1
                                    ,int_property = articleSupplierPropertyId
                                    ,str_name = supplierName
                                    ,str_cssclass = string.Empty
                                    ,int_sort = 0
                                    ,str_parameter = completeParameter
                                    ,str_access = string.Empty
                                    ,time_created = DateTime.Now
                                    ,str_icon = string.Empty
                                    ,str_xmldata = string.Empty};

        // An existing row is left untouched, name included.
        if (articleSupplier.id == 0)
        {
            db.Entry(articleSupplier).State = System.Data.Entity.EntityState.Added;
            db.SaveChanges();
            retVal = true;
        }
        
        return retVal;
    }
    /// <summary>
    /// Lists supplier rows whose parameter holds a supplieridentification pair with a non-empty
    /// value. The rows are read into a list before the context is disposed; the later filter and
    /// projection run over that list when the caller enumerates the result.
    /// </summary>
    public IEnumerable<IMelroroArticleSupplierDtoResult> ListArticleSuppliersWithSupplierIdentification()
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
        var articleSupplierPropertyId = (db.object_property.FirstOrDefault(x => x.str_name == "article_supplier"))
            ?.id ?? 0;
        var parameterKey = "supplieridentification";
        return db.object_value.Where(x => x.int_property == articleSupplierPropertyId && x.str_parameter.Contains(parameterKey)).ToList()
                             .Where(param =>
                                        param.str_parameter.Split('&').Any(p =>
                                            {
                                                var parts = p.Split('=');
                                                // A pair with two '=' signs splits into three parts
                                                // and is skipped, as is 'supplieridentification='
                                                // with nothing after it.
                                                return parts.Length == 2 && parts[0] == parameterKey && parts[1] != string.Empty;
                                            }))
                                  .Select(x => new MelroroArticleSupplierDtoKlarPrisResult(x));
    }

    /// <summary>
    /// Same filtering as the supplier list, applied to 'article_category' rows and wrapped as
    /// ArticleCategoryDtoResult.
    /// </summary>
    public IEnumerable<IMelroroArticleCategoryDtoResult> ListArticleCategoriesWithSupplierIdentification()
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
        var articleCategoryPropertyId = (db.object_property.FirstOrDefault(x => x.str_name == "article_category"))
            ?.id ?? 0;
        var parameterKey = "supplieridentification";
        return db.object_value.Where(x => x.int_property == articleCategoryPropertyId && x.str_parameter.Contains(parameterKey)).ToList()
                             .Where(param =>
                                        param.str_parameter.Split('&').Any(p =>
                                            {
                                                var parts = p.Split('=');
                                                return parts.Length == 2 && parts[0] == parameterKey && parts[1] != string.Empty;
                                            }))
                                  .Select(x => new ArticleCategoryDtoResult(x));
    }

    /// <summary>
    /// Creates a category row for a supplier identification under the default category setting as
    /// parent; returns true only when a row was added.
    /// </summary>
    public bool ImportArticleCategoryBySupplierIdentification(int? supplierIdentication, string categoryName)
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
        var retVal = false;
        if (supplierIdentication == null)
            return false;

        // determine default article category
        var articleCategoryPropertyId = db.object_property.FirstOrDefault(x => x.str_name == "article_category")?.id ?? 0;
        var articleCategoryOptions = db.object_value.Where(x => x.int_property == articleCategoryPropertyId).ToList();

        var parentCategory =
            db.meta_setting.GetValue("default_article_category", 0);

        // A configured default parent that is not among the existing category int_no values stops
        // the import with false, even when the requested category already exists.
        if (parentCategory != 0 && articleCategoryOptions.All(x => x.int_no != parentCategory))
        {
            return false;
        }
        var parameterKey = "supplieridentification";
        var paramValue = supplierIdentication;
        var completeParameter = $"{parameterKey}={supplierIdentication}";
        // Same two-stage match as for suppliers: substring filter in the database, exact key and
        // value after splitting. A new row gets int_parent set to the default category, or null
        // when that setting is 0.
        var articleCategory = db.object_value.Where(x => x.int_property == articleCategoryPropertyId && x.str_parameter.Contains(completeParameter)).ToList().FirstOrDefault(param =>
                                  param.str_parameter.Split('&').Any(p =>
                                  {
                                      var parts = p.Split('=');
                                      return parts.Length == 2 && parts[0].Equals(parameterKey) && parts[1] == paramValue.ToString();
                                  })) ?? new object_value 
                                    { 
                                        int_no = articleCategoryOptions.Any() ? articleCategoryOptions.Max(x => x.int_no) + 1 : 1
                                        ,int_property = articleCategoryPropertyId
                                        ,str_name = categoryName
                                        ,str_cssclass = string.Empty
                                        ,int_sort = 0
                                        ,str_parameter = completeParameter
                                        ,str_access = string.Empty
                                        ,time_created = DateTime.Now
                                        ,str_icon = string.Empty
                                        ,str_xmldata = string.Empty
                                        ,int_parent = parentCategory == 0 ? null : parentCategory
                                    };

        if (articleCategory.id == 0)
        {
            db.Entry(articleCategory).State = System.Data.Entity.EntityState.Added;
            db.SaveChanges();
            retVal = true;
        }
        
        return retVal;
    }
    
    /// <summary>
    /// Upsert keyed by article number alone, so an article stored under any supplier is matched and
    /// its supplier field is overwritten with the DTO's. Unlike Import it never changes the
    /// category of an existing article and stores the badge untruncated.
    /// </summary>
    public bool ImportByArticleNo(IArticleImportDto dto)
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);

        var articleCategory = GetArticleCategory(db, dto.ArticleCategory);
        var articleType = GetArticleType(db);
        var articleUnit = GetArticleUnit(db, dto.UnitName);

        // If several articles share the number, the first row the query returns is updated.
        var toUpdateArticle = db.article.FirstOrDefault(x => x.str_no == dto.ArticleNo) ??
                                  new article { str_no = dto.ArticleNo
                                                    , int_no = 0
                                                    , int_category = articleCategory
                                                    , int_producttype = 2
                                                    , time_created = DateTime.Now
                                                    , int_type = articleType
                                                    , int_flags = 0 };

        if (dto.Deleted == 1 && toUpdateArticle.id == 0)
            return false;
        
        toUpdateArticle.str_name = dto.Name;
        toUpdateArticle.dec_pricebuy = dto.PriceBuy;
        toUpdateArticle.dec_price = dto.Price;
        toUpdateArticle.int_unit = articleUnit;
        toUpdateArticle.time_modified = DateTime.Now;
        toUpdateArticle.dec_vatpercent = dto.VatPercent;
        toUpdateArticle.str_salesaccount = dto.SalesAccount;
        toUpdateArticle.str_constructionaccount = dto.ConstructionAccount;
        toUpdateArticle.str_euaccount = dto.EuAccount;
        toUpdateArticle.str_euvataccount = dto.EuVatAccount;
        toUpdateArticle.str_exportaccount = dto.ExportAccount;
        toUpdateArticle.str_purchaseaccount = dto.PurchaseAccount;
        toUpdateArticle.str_stockaccount = dto.StockAccount;
        toUpdateArticle.int_housework = dto.HouseWork;
        toUpdateArticle.int_houseworktype = dto.HouseWorkType;
        toUpdateArticle.str_badge = dto.Badge;
        toUpdateArticle.int_supplier = dto.SupplierNo;
        toUpdateArticle.int_deleted = dto.Deleted.GetValueOrDefault();

        db.Entry(toUpdateArticle).State = toUpdateArticle.id == 0 ? System.Data.Entity.EntityState.Added:System.Data.Entity.EntityState.Modified;

        db.SaveChanges();
        
        if(dto.SupplierNo.GetValueOrDefault() == 0)
            SetArticleLink(db, dto, toUpdateArticle);
            
        return true;
    }

    /// <summary>
    /// Finds a supplier row by exact name or adds one with an empty parameter string, then returns
    /// its int_no and stored name; a result is returned in both cases.
    /// </summary>
    public IMelroroArticleSupplierDtoResult FindOrAddSupplier(IFindOrAddMelroroArticleSupplierDto findOrAddMelroroArticleSupplierDto)
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
        // Selecting the id yields 0 when no 'article_supplier' property exists.
        var articleSupplierPropertyId = db.object_property
                                          .Where(x => x.str_name == "article_supplier")
                                          .Select(x => x.id)
                                          .FirstOrDefault();
        var articleSupplierparams = db.object_value.Where(x => x.int_property == articleSupplierPropertyId).ToList();
        // The name comparison runs in memory on the loaded list, so it is an ordinal,
        // case-sensitive match; 'Steel' and 'steel' would end up as two rows.
        var articleSupplier =
            articleSupplierparams
                .FirstOrDefault(x => x.str_name == findOrAddMelroroArticleSupplierDto.SupplierName) ?? new object_value
            {
                int_no = articleSupplierparams.Any() ? articleSupplierparams.Max(x => x.int_no) + 1 : 1
                ,int_property = articleSupplierPropertyId
                ,str_name = findOrAddMelroroArticleSupplierDto.SupplierName
                ,str_cssclass = string.Empty
                ,int_sort = 0
                ,str_parameter = string.Empty
                ,str_access = string.Empty
                ,time_created = DateTime.Now
                ,str_icon = string.Empty
                ,str_xmldata = string.Empty
            };
        if (articleSupplier.id == 0)
        {
            db.Entry(articleSupplier).State = System.Data.Entity.EntityState.Added;
            db.SaveChanges();
        }
        // For an existing row the name comes from the database, not from the DTO.
        return new MelroroArticleSupplierDtoResult
            { SupplierNo = articleSupplier.int_no, Name = articleSupplier.str_name };
    }

    /// <summary>
    /// Keeps an import link per company and article that records the article number: adds it,
    /// updates the stored number when it differs, or does nothing when it already matches. Each
    /// branch that changes data saves at once.
    /// </summary>
    private static void SetArticleLink(Entities db, IArticleImportDto dto, article article)
    {
        // Only links with a non-null imported number count, so a link row whose number is null is
        // not reused and a new one is added beside it.
        var link = db.article_imported_link
                     .FirstOrDefault(x => x.int_company == dto.CompanyId &&
                                          x.str_imported_articleno != null &&
                                          x.int_article == article.id);

        if (link is null)
        {
            link = new article_imported_link { int_company = dto.CompanyId
                                                    ,str_imported_articleno = article.str_no
                                                    ,int_article = article.id};
            db.Entry(link).State = System.Data.Entity.EntityState.Added;
            db.SaveChanges();
        }
        else
        {
            // No write when the stored number already equals the article number.
            if (link.str_imported_articleno == article.str_no)
                return;
            link.str_imported_articleno = article.str_no;
            db.Entry(link).State = System.Data.Entity.EntityState.Modified;
            db.SaveChanges();
        }
    }

    /// <summary>
    /// Returns the int_no of the unit whose name matches unitName, or creates a unit with the next
    /// int_no and returns that. The new unit is saved at once, so it stays even if the calling
    /// import returns false afterwards.
    /// </summary>
    private static int? GetArticleUnit(Entities db, string unitName)
    {
        var articleUnitPropertyId = (db.object_property.FirstOrDefault(x => x.str_name == "article_unit"))?.id ?? 0;
        var articleUnitFound = db.object_value.Where(x => x.int_property == articleUnitPropertyId && x.str_name.Equals(unitName, StringComparison.OrdinalIgnoreCase)).Select(x => x.int_no).FirstOrDefault();

        // A null result means no unit matched, or the matching row has no int_no.
        if (articleUnitFound != null)
            return articleUnitFound;
        
        var articleUnitparams = db.object_value.Where(x => x.int_property == articleUnitPropertyId).ToList();
        // e.g. existing units numbered 1, 2 and 5 give the new unit int_no 6; with no units it
        // gets 1. Its parameter is fixed to 'precision=0,1'.
        var articleUnit = new object_value
        {
            int_property = articleUnitPropertyId
           ,int_no = articleUnitparams.Any() ? articleUnitparams.Max(x => x.int_no) + 1 : 1
           ,str_name = unitName
           ,str_cssclass = string.Empty
           ,int_sort = 0
           ,str_parameter = "precision=0,1"
           ,str_access = string.Empty
           ,time_created = DateTime.Now
           ,time_modified = DateTime.Now
           ,str_icon = string.Empty
        };
        db.Entry(articleUnit).State = System.Data.Entity.EntityState.Added;
        db.SaveChanges();
        return articleUnit.int_no;
    }

    /// <summary>
    /// Reads the 'default_article_type' setting, with 0 passed as the default value.
    /// </summary>
    private static int GetArticleType(Entities db)
    {
        return db.meta_setting.GetValue("default_article_type", 0);
    }

    /// <summary>
    /// A category from the DTO wins; otherwise the 'default_article_category' setting is read, with
    /// 0 passed as its default value.
    /// </summary>
    private static int GetArticleCategory(Entities db, int? dtoArticleCategory)
    {
        return dtoArticleCategory ?? db.meta_setting.GetValue("default_article_category", 0);
    }
}
