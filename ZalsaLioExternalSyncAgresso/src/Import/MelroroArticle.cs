/*
 * Reads article rows from an external view as XML, turns each AgressoQE element into a
 * Models.Article, and reconciles them with the local article table. Comparer.CompareList matches
 * the two sides on article number. Items it reports as added become new article rows, and items it
 * reports as changed update the existing ones. Units are found by name among the object_value rows
 * of the article_unit property and are created on demand. A second comparison adds per-company
 * article_imported_link rows. The sync config then records either time_sync or the error message.
 */
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Common;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    public class MelroroArticle
    {
        const string CATEGORY_IDENTIFIER = "agresso=";
        /// <summary>
        /// Each step calls SaveChanges as soon as it finishes. Work committed before an exception
        /// therefore stays in the database; the catch only discards what is still pending.
        /// </summary>
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            using (Entities db = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    var setting = db.meta_setting.ToList();
                    // Both settings fall back to 0 when the row is missing. They go straight into
                    // int_category and int_type of each newly created article.
                    var articleCategoryId = MetaSetting.GetSetting(setting, "default_article_category", 0);
                    var articleType = MetaSetting.GetSetting(setting, "default_article_type", 0);

                    // The view name comes from str_parameter5 of the sync config.
                    var files = IntegrationHelper.Instance(syncConfig).GetViewDataAsXML(syncConfig.str_parameter5);

                    var agressoArticles =
                        files.Root
                        .Elements("AgressoQE")
                        .ToList().Deserialize<Models.Article>();


                    List<article> melroroArticleList = db.article.ToList();

                    // Each entity is wrapped so the comparison can use str_unit, a unit name that
                    // is resolved from int_unit just below.
                    List<ExtendedArticle> wrapper = melroroArticleList.ConvertAll(new Converter<article, ExtendedArticle>(x => new ExtendedArticle(x)));



                    int categoryPropertyId = db.object_property.FirstOrDefault(x => x.str_name == "article_category")?.id ?? 0;
                    db.object_value.Where(x => x.int_property == categoryPropertyId && x.str_parameter.Contains(CATEGORY_IDENTIFIER)).ToList();

                    int articleUnitPropertyId = db.object_property.FirstOrDefault(x => x.str_name == "article_unit")?.id ?? 0;
                    // This list is shared with CreateUnit, which appends each unit it creates. A
                    // later article with the same Unit_code then finds that unit instead of
                    // creating a second one.
                    List<object_value> articleUnitList = db.object_value.Where(x => x.int_property == articleUnitPropertyId).ToList();

                    // Example: a wrapper with int_unit 3 gets the str_name of the unit value whose
                    // int_no is 3. If no unit has that number, str_unit becomes null.
                    wrapper.ForEach(x => x.str_unit = articleUnitList.FirstOrDefault(y => y.int_no == x.int_unit)?.str_name);

                    // Only str_no against ArticleName is the identity. The other three pairs are
                    // the compared fields, and the unit is compared by name rather than by number.
                    CompareResult<ExtendedArticle, Models.Article> result = Comparer.CompareList(wrapper, agressoArticles, new List<PropertyMap>()
                    {
                        new PropertyMap()
                        {
                            DbObjectProperty = "str_no",
                            ExternalObjectPropery = "ArticleName",
                            IsIdentity = true
                        },
                        new PropertyMap()
                        {
                            DbObjectProperty = "str_name",
                            ExternalObjectPropery = "Art_descr"
                        },
                        new PropertyMap()
                        {
                            DbObjectProperty = "str_unit",
                            ExternalObjectPropery = "Unit_code"
                        },
                        new PropertyMap()
                        {
                            DbObjectProperty = "dec_pricebuy",
                            ExternalObjectPropery = "Unit_price"
                        }
                    });

                    foreach (Models.Article model in result.Added)
                    {
                        // The unit name must match exactly, case included. A missing unit is
                        // created and saved first so that its int_no is known before the article
                        // refers to it.
                        object_value unit = articleUnitList.FirstOrDefault(x => x.str_name.Equals(model.Unit_code)) ?? CreateUnit(db, articleUnitList, articleUnitPropertyId, model.Unit_code);

                        // On insert, dec_pricebuy takes Unit_price and dec_price takes Purch_amt.
                        // int_producttype is fixed at 2 and int_no at 0.
                        var article = new article()
                        {
                            str_no = model.ArticleName,
                            str_name = model.Art_descr,
                            dec_pricebuy = model.Unit_price,
                            dec_price = model.Purch_amt,
                            int_no = 0,
                            int_category = articleCategoryId,
                            int_producttype = 2,
                            time_created = DateTime.Now,
                            time_modified = DateTime.Now,
                            int_unit = unit.int_no,
                            int_deleted = 0,
                            int_type = articleType,
                            int_flags = 0
                        };

                        db.Entry(article).State = System.Data.Entity.EntityState.Added;
                        // Saving per article makes EF fill in the generated id before the article
                        // joins melroroArticleList. The link comparison below keys on that id.
                        db.SaveChanges();
                        melroroArticleList.Add(article);
                    }

                    // A change rewrites only the name, unit, buy price and modification time.
                    // dec_price and str_no stay as they were.
                    foreach (CompareChange<ExtendedArticle, Models.Article> change in result.Changes)
                    {
                        object_value unit = articleUnitList.FirstOrDefault(x => x.str_name.Equals(change.Model.Unit_code)) ?? CreateUnit(db, articleUnitList, articleUnitPropertyId, change.Model.Unit_code);
                        // Takes the entity from melroroArticleList, not the wrapper, so the
                        // tracked article row is the one modified.
                        article article = melroroArticleList.FirstOrDefault(x => x.id == change.DbObject.id);
                        article.str_name = change.Model.Art_descr;
                        article.int_unit = unit.int_no;
                        article.dec_pricebuy = change.Model.Unit_price;
                        article.time_modified = DateTime.Now;
                        db.Entry(article).State = System.Data.Entity.EntityState.Modified;
                        db.SaveChanges();
                    }

                    // Existing links of this company are compared with every article in
                    // melroroArticleList, meaning all loaded rows plus those added above. Both
                    // pairs are identity, so an article gets a new link unless a link exists with
                    // both its number and its id.
                    CompareResult<article_imported_link, article> importedResult = Comparer.CompareList(
                        db.article_imported_link.Where(x => x.int_company == syncConfig.int_company).ToList(),
                        melroroArticleList, new List<PropertyMap>() {
                        new PropertyMap()
                        {
                            DbObjectProperty = "str_imported_articleno",
                            ExternalObjectPropery = "str_no",
                            IsIdentity = true
                        },
                        new PropertyMap()
                        {
                            DbObjectProperty = "int_article",
                            ExternalObjectPropery = "id",
                            IsIdentity = true
                        }
                    });

                    // Only additions are acted on; a link whose article no longer matches is left
                    // in place.
                    foreach (article import in importedResult.Added)
                    {
                        article_imported_link link = new article_imported_link()
                        {
                            int_company = syncConfig.int_company,
                            str_imported_articleno = import.str_no,
                            int_article = import.id
                        };

                        db.Entry(link).State = System.Data.Entity.EntityState.Added;
                        db.SaveChanges();
                    }

                    // When nothing was added, changed or linked, the method returns without
                    // touching time_sync.
                    if (!result.Added.Any() && !result.Changes.Any() && !importedResult.Added.Any())
                    {
                        return;
                    }

                    // The config is loaded again through this context so that the update is
                    // tracked and saved here.
                    var syncConfigCurrent = db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    syncConfigCurrent.time_sync = DateTime.Now;
                    db.SaveChanges();
                }
                catch (Exception ex)
                {
                    // Every entry that is not Unchanged is detached, so the SaveChanges below
                    // writes only the error message and does not retry the step that failed.
                    foreach (var entry in db.ChangeTracker.Entries().Where(e => e.State != System.Data.Entity.EntityState.Unchanged).ToList())
                        entry.State = System.Data.Entity.EntityState.Detached;
                    var syncConfigCurrent = db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    syncConfigCurrent.str_syncerror = ex.Message;
                    db.SaveChanges();
                }
            }
        }

        /// <summary>
        /// The new unit's int_no is one past the highest number in the list; for example, units 1,
        /// 2 and 5 give 6, and an empty list gives 1. The unit is saved at once and appended to the
        /// caller's list, so later lookups in Run can find it.
        /// </summary>
        static object_value CreateUnit(Entities db, ICollection<object_value> articleUnitList, int articleUnitPropertyId, string unitCode)
        {
            object_value unit = new object_value()
            {
                int_property = articleUnitPropertyId,
                int_no = !articleUnitList.Any() ? 1 : articleUnitList.Max(x => x.int_no) + 1,
                str_name = unitCode,
                str_cssclass = string.Empty,
                int_sort = 0,
                str_parameter = "0,1",
                str_access = string.Empty,
                time_created = DateTime.Now,
                time_modified = DateTime.Now,
                str_icon = string.Empty
            };

            db.Entry(unit).State = System.Data.Entity.EntityState.Added;
            db.SaveChanges();
            articleUnitList.Add(unit);

            return unit;
        }
    }
}
