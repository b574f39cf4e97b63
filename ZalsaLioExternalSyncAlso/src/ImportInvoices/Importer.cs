/*
 * Runs one import of supplier invoices into the database for one sync config; ImporterFactory
 * applies only to ResourceType.ImportInvoices. Run fetches customers and their charges, queues an
 * alarm email for customers whose workorder is missing, turns each charge into a line model, keeps
 * those Comparer lets through, and saves them one at a time. It then asks the web application to
 * update prices for the saved ids in batches of 100 and stamps time_sync. Any exception is caught
 * and its message stored in the config's str_syncerror instead of being rethrown.
 */
using System.Collections.Generic;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Factories;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Repositories;
using System;
using System.Linq;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.Also.Interfaces;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also;
using System.Data.Entity;
using System.Net;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices
{
    public class ImporterFactory : ISyncFactory
    {
        public bool AppliesTo(ResourceType resourceType)
        {
            return resourceType == ResourceType.ImportInvoices;
        }

        public ISync Create(string dsn, ExternalSyncConfig syncConfig)
        {
            return new Importer(dsn, syncConfig);
        }
    }

    public class Importer : ISync
    {
        private readonly string _dsn;
        private readonly int _syncConfigId;

        private readonly AlsoApi _api;
        private readonly MissingWorkorderAlarm _missingWorkorderAlarm;

        /// <summary>
        /// Parameter1 is the API base URL, 2 and 3 the credentials, and 4 a semicolon-separated
        /// list of alarm recipients.
        /// </summary>
        public Importer(string dsn, ExternalSyncConfig syncConfig)
        {
            _dsn = dsn;
            _syncConfigId = syncConfig.id;
            _api = new AlsoApi(syncConfig.str_parameter1, syncConfig.str_parameter2, syncConfig.str_parameter3);
            _missingWorkorderAlarm = new MissingWorkorderAlarm(syncConfig.str_parameter4.Split(';'));
        }

        public void Run()
        {
            using(var melroroDb = Entities.ConnectToSqlServer(_dsn))
            {
                try
                {
                    var customers = _api.GetLatestInvoices();

                    #region Dependencies
                    var workorderRepository = new WorkorderRepository(melroroDb);
                    var preInvoiceManualLineRepository = new PreInvoiceManualLineRepository(melroroDb);
                    var unitRepository = new UnitRepository(melroroDb);
                    var articleRepository = new ArticleRepository(melroroDb);
                    // When the setting row is absent the value falls back to 0.
                    int defaultArticleType = melroroDb.meta_setting.FirstOrDefault(x => x.str_property == "default_article_type")?.str_value.ToInt() ?? 0;
                    int defaultArticleCategory = melroroDb.meta_setting.FirstOrDefault(x => x.str_property == "default_article_category")?.str_value.ToInt() ?? 0;
                    #endregion

                    #region Repositories
                    var units = unitRepository.ListAll().ToList();
                    var workorders = workorderRepository.ListAll().ToList();
                    #endregion

                    #region Validate customerworkorder exist
                    // Validation errors do not stop the import; lines for unknown workorders are
                    // later dropped by Comparer.
                    var validationErrors = new WorkorderValidator(workorders).Validate(customers);

                    if (validationErrors.Any())
                    {
                        _missingWorkorderAlarm.CreateEmailWithErrors(validationErrors, melroroDb);
                    }
                    #endregion

                    #region Factories
                    var articleFactory = new ArticleFactory(articleRepository, unitRepository, units, defaultArticleType, defaultArticleCategory);
                    var preInvoiceLineManualFactory = new PreInvoiceLineManualFactory(articleRepository, articleFactory, unitRepository, units);
                    #endregion

                    #region Comparer
                    var comparer = new Comparer(preInvoiceManualLineRepository.ListAll().ToList(), workorders);
                    #endregion

                    // This salesman is recorded on each saved line, and its quicklogin hash is
                    // sent with the price update request.
                    var salesman = melroroDb.salesman.FirstOrDefault(x => x.str_username == "system");
                    var lineList = new List<Models.Melroro.PreInvoiceLineManualModel>();

                    var chargeList = new List<Charge>();
                    // Flattens the charges of all customers into one list, keeping their order.
                    customers.ToList().ForEach(customer =>
                    {
                        chargeList.AddRange(customer.Charges);
                    });

                    chargeList.ForEach(charge =>
                    {
                        lineList.Add(preInvoiceLineManualFactory.Create(charge));
                    });

                    var matchedPreinvoiceLineManuals = comparer.Compare(lineList.ToArray());
                    // Returning here skips the time_sync update, so a run with nothing new leaves
                    // the last sync time unchanged.
                    if(!matchedPreinvoiceLineManuals.Any())
                    {
                        return;
                    }
                    var ids = new List<int>();

                    foreach (var matchedPreinvoiceLineManual in matchedPreinvoiceLineManuals)
                    {
                        var preInvoiceManualLine = PreInvoiceManualLineMapper.Map(matchedPreinvoiceLineManual, salesman);
                        preInvoiceManualLineRepository.Add(preInvoiceManualLine);
                        // Add saves at once, so the id is read after that save.
                        ids.Add(preInvoiceManualLine.id);
                    }

                    var url = melroroDb.meta_setting.FirstOrDefault(x => x.str_property == "system_base_full_url")?.str_value;
                    if (string.IsNullOrEmpty(url))
                    {
                        // Lines saved above stay stored when this throws; the message ends up in
                        // str_syncerror and no prices are updated.
                        throw new Exception("system_base_full_url is not set, cont update prices");
                    }
                    if(!url.EndsWith("/"))
                    {
                        url += "/";
                    }
                    // Sends the ids in chunks of 100: with 250 ids, i takes 0, 100 and 200, giving
                    // requests with 100, 100 and 50 ids.
                    for (int i = 0; i < ids.Count(); i+=100)
                    {
                        var items = ids.Skip(i).Take(100).ToArray();
                        using(var client = new WebClient())
                        {
                            client.QueryString.Add("hash", salesman.str_quicklogin_hash);
                            client.QueryString.Add("id", string.Join(",", items));
                            // The response body is ignored; an HTTP error throws into the catch
                            // below, leaving earlier batches already applied.
                            client.DownloadString(url + "manualline_priceupdate.asp");
                        }
                    }

                    var config = melroroDb.ExternalSyncConfigs.FirstOrDefault(x => x.id == _syncConfigId);
                    config.time_sync = DateTime.Now;
                    melroroDb.Entry(config).State = System.Data.Entity.EntityState.Modified;
                    melroroDb.SaveChanges();
                }
                catch (Exception ex)
                {
                    // On failure only str_syncerror is written; time_sync keeps its previous
                    // value.
                    var config = melroroDb.ExternalSyncConfigs.FirstOrDefault(x => x.id == _syncConfigId);
                    config.str_syncerror = ex.Message;
                    melroroDb.Entry(config).State = System.Data.Entity.EntityState.Modified;
                    melroroDb.SaveChanges();
                }
            }
        }
    }
}
