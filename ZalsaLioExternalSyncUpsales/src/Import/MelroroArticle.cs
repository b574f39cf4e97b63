/*
 * Imports active products from the remote API into the local article table, then records links
 * between article numbers and local article ids for the configured company. Category and type
 * defaults come from meta settings. Every product page is fetched before anything is compared.
 * Products not yet stored become new articles and changed ones are renamed. The link step then
 * reads the article list, including the new articles. The sync time is stamped only when something
 * was written. Any exception detaches unsaved entries and stores the message on the sync config.
 */
using Newtonsoft.Json;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Common;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ValbeTra.IntegrationHelper;
using Serilog;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.Entity;
using System.Linq;

namespace ZalsaLio.ExternalSync.Upsales.Import
{
    public class MelroroArticle
    {
        /// <summary>
        /// A category value matches when its str_parameter, split on '&amp;', has a segment equal
        /// to this prefix plus the product's category id. For example, "foo&amp;upsales=7" matches
        /// a product in category 7.
        /// </summary>
        private const string CATEGORY_IDENTIFIER = "upsales=";

        public static void Run(string dsn, ExternalSyncConfig syncConfig) 
        {
            using (Entities _db = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    var MetaSettings = _db.meta_setting.ToList();

                    // Both defaults are read with 0 as the last argument. DefaultCategory is used
                    // for any new article whose product category matches no value.
                    int DefaultCategory = MetaSetting.GetSetting(MetaSettings, "default_article_category", 0);
                    int DefaultType = MetaSetting.GetSetting(MetaSettings, "default_article_type", 0);

                    var queryParams = new NameValueCollection
                        {
                            { "active", "1" },
                       };


                    // The API answers a page at a time: each request starts after the products fetched so far,
                    // until the total is reached.
                    var Products = new List<ZalsaLio.ExternalSync.Upsales.Models.Product>();
                    while (true)
                    {
                        // If each page returned 100 products and the total were 250, the offsets
                        // would be 0, 100 and 200. The empty-page check stops the loop if the
                        // reported total is never reached.
                        queryParams["offset"] = Products.Count.ToString();
                        var response = IntegrationHelper.Instance(syncConfig).GetJson<ZalsaLio.ExternalSync.Upsales.Models.Response.Product.ProductList>("products/", queryParams);
                        Products.AddRange(response.data);
                        if (response.data.Count == 0 || Products.Count >= response.metadata.total)
                        {
                            break;
                        }
                    }


                    // The full article list is the local side of the product comparison and the
                    // source for the link comparison. New articles are appended at the insert step
                    // so they get links in the same run.
                    var Articles = _db.article.ToList();
                    // If no property has this name, the id falls back to 0, and the filter below
                    // then looks for values with int_property 0.
                    int categoryPropertyId = _db.object_property.FirstOrDefault(x => x.str_name == "article_category")?.id ?? 0;
                    var categoryValues = _db.object_value.Where(x => x.int_property == categoryPropertyId && x.str_parameter.Contains(CATEGORY_IDENTIFIER)).ToList();

                    // Products are matched to articles by str_no against the product id, and a
                    // name difference is what makes an article changed.
                    var compareResult = Comparer.CompareList(Articles, Products, new List<PropertyMap>()
                    {
                         new PropertyMap() {
                            DbObjectProperty = "str_no",
                            ExternalObjectPropery = "id",
                            IsIdentity = true
                        },
                         new PropertyMap() {
                            DbObjectProperty = "str_name",
                            ExternalObjectPropery = "name"
                        }
                    });


                    foreach (var model in compareResult.Added)
                    {
                        // Get category based on upsales category
                        int category = categoryValues.FirstOrDefault(x => x.str_parameter.Split('&').Any(s => s == $"{CATEGORY_IDENTIFIER}{model.category.id}"))?.id ?? DefaultCategory;


                        // Price, type and product type are set only here. The update step below
                        // changes only the name.
                        var dbObject = new article()
                        {
                            str_no = model.id.ToString(),
                            str_name = model.name,
                            dec_price = (decimal)model.listPrice,
                            int_no = 0,
                            int_category = category,
                            int_producttype = 2,
                            time_created = DateTime.Now,
                            time_modified = DateTime.Now,
                            int_deleted = 0,
                            int_type = DefaultType,
                            int_flags = 0
                        };

                        _db.Entry(dbObject).State = EntityState.Added;
                        // Each insert is saved at once, so the article carries its saved id when
                        // the link step reads it.
                        _db.SaveChanges();
                        Articles.Add(dbObject);
                    }

                    // Update changes
                    foreach (var model in compareResult.Changes)
                    {
                        model.DbObject.str_name = model.Model.name;
                        model.DbObject.time_modified = DateTime.Now;
                        _db.Entry(model.DbObject).State = EntityState.Modified;
                        _db.SaveChanges();
                    }

                    // Every article in the table is compared, not only imported ones. Any article
                    // without a link for this company that matches both str_no and id gets a new
                    // link.
                    var linkCompareResult = Comparer.CompareList(_db.article_imported_link.Where(x => x.int_company == syncConfig.int_company).ToList(), Articles,
                        new List<PropertyMap>()
                        {
                        new PropertyMap() {
                            DbObjectProperty = "str_imported_articleno",
                            ExternalObjectPropery = "str_no",
                            IsIdentity = true
                        },
                        new PropertyMap() {
                            DbObjectProperty = "int_article",
                            ExternalObjectPropery = "id",
                            IsIdentity = true
                        }
                        });

                    foreach (var model in linkCompareResult.Added)
                    {
                        var dbObject = new article_imported_link()
                        {
                            int_company = syncConfig.int_company,
                            str_imported_articleno = model.str_no,
                            int_article = model.id
                        };

                        _db.Entry(dbObject).State = EntityState.Added;
                        _db.SaveChanges();
                    }

                    // If the run added and changed nothing, time_sync keeps its earlier value.
                    if (compareResult.Added.Any() || compareResult.Changes.Any() || linkCompareResult.Added.Any())
                    {
                        _db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).time_sync = DateTime.Now;
                        _db.SaveChanges();
                    }
                }
                catch (Exception ex)
                {
                    // Unsaved entries are detached so the save below writes only the error
                    // message. Rows saved before the failure remain.
                    foreach (var entry in _db.ChangeTracker.Entries().Where(e => e.State != EntityState.Unchanged).ToList())
                    {
                        entry.State = EntityState.Detached;
                    }
                    _db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).str_syncerror = ex.Message;
                    _db.SaveChanges();
                }
            }
        }
    }
}
