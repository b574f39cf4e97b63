/*
 * Pulls accounts from the Upsales API page by page and upserts them into imported_customer for the
 * sync config's company. Run fixes the order of the steps. On a resync status it first deletes
 * that company's rows and clears time_sync. It then fetches the accounts (InitData) and writes
 * them (ImportCustomers). It stamps time_sync only when at least one account was processed. All
 * steps share the lazily opened Entities context, which Run closes in its finally block, and
 * failures are recorded in str_syncerror on the config row.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.EntityFramework;
using System.Collections.Specialized;
using System.Linq;
using Serilog;
using System.Data;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.EntityFramework.Common;
using ZalsaLio.ExternalSync.Upsales.Models;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ValbeTra.IntegrationHelper;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Upsales.Enums;
using ZalsaLio.Core.Types.Enums;
using System.Data.Entity;

namespace ZalsaLio.ExternalSync.Upsales.Import
{
    public class Customer
    {

        #region Properties

       
            
        internal ConfigClass Config { get; }
        private List<meta_setting> MetaSettingList { get; set; }
        /// <summary>
        /// Creates the context from Config.DSN and opens its connection on first access; every
        /// later access reuses that same context until CloseConnection.
        /// </summary>
        private Entities db
        {
            get
            {
                if (_db == null)
                {
                    _db = Entities.ConnectToSqlServer(Config.DSN);
                    _db.Database.Connection.Open();
                }
                return _db;
            }
        }

        private readonly ExternalSyncConfig syncConfig;
        private DateTime dtmFetchFrom;
        private Entities _db;
        /// <summary>
        /// Set by ImportCustomers as soon as one account is handled; Run advances time_sync only
        /// when it is true.
        /// </summary>
        private bool anyUpdates;

        private IntegrationHelper UpsalesAPI;
        private List<Account> AccountList;

        #endregion

        #region Constructor

        public Customer(string dsn, ExternalSyncConfig syncConfig)
        {
            this.syncConfig = syncConfig;
            this.Config = new ConfigClass(dsn, syncConfig);

        }

        #endregion

        public void Run()
        {
            try
            {
                if (syncConfig.int_status == (int)ExternalSyncStatus.Resync)
                {
                    // Wipes this company's imported customers and the stored time_sync, so the
                    // fetch below runs without a modDate filter and pulls every account.
                    db.imported_customer.RemoveRange(db.imported_customer.Where(x => x.int_company == syncConfig.int_company));
                    db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).time_sync = null;
                    db.SaveChanges();
                    
                    // The in-memory config is cleared too, because dtmFetchFrom on the next line
                    // is read from it and not from the database row.
                    syncConfig.time_sync = null;
                }
                
                dtmFetchFrom = syncConfig.time_sync ?? DateTime.MinValue;
                
                InitAPIInstance();
                InitData();
                ImportCustomers();
                
                if (anyUpdates)
                {
                    // set new last time for succesfull run. Only set it if we had updates.
                    db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).time_sync = DateTime.Now;
                    db.SaveChanges();
                }
            }
            catch (Exception ex)
            {
                // Detaches all pending changes so the SaveChanges below writes only the error
                // message and not a partly imported batch of customers.
                foreach (var entry in db.ChangeTracker.Entries().Where(x => x.State != System.Data.Entity.EntityState.Unchanged).ToList())
                    entry.State = System.Data.Entity.EntityState.Detached;
                db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).str_syncerror = ex.Message;
                db.SaveChanges();
                Log.Error(ex, ex.Message);
            }
            finally
            {
                CloseConnection();
            }

        }

        private void InitAPIInstance()
        {
            this.UpsalesAPI = IntegrationHelper.Instance(Config.API_ENDPOINT, Config.API_KEY);
        }

        private void InitData()
        {
            AccountList = new List<Account>();

            // Paging uses the offset returned limit by limit; when a previous sync time exists,
            // each request also filters on modDate.
            int offset = 0;
            while (true)
            {
                var param = new NameValueCollection();
                param.Add("offset", offset.ToString());
                if (dtmFetchFrom != DateTime.MinValue)
                {
                    // Only fetch modified after
                    param.Add("modDate", "gte:" + dtmFetchFrom.ToShortDateString());
                }
                //Fetch
                var response = UpsalesAPI.GetJson<Models.Response.Account.AccountList>("accounts/", param);

                //Add models
                AccountList.AddRange(response.data);

                // Example with limit 100 and total 250: offset 100 gives 250 < 200, false, so it
                // continues; offset 200 gives 250 < 300 and stops. With total exactly 200, the
                // request at offset 200 returns an empty page, which also stops the loop.
                if (response.data.Count == 0 ||
                    response.metadata.total < (response.metadata.limit + response.metadata.offset))
                {
                    break;
                }

                offset += response.metadata.limit;
            }

            // Settings are only needed for the pricelist in ImportCustomers, which returns early
            // when there are no accounts.
            if (AccountList.Any())
            {
                MetaSettingList = db.meta_setting.ToList();
            }

        }

        private void ImportCustomers()
        {

            if (!AccountList.Any())
            {
                return;
            }

            // Existing rows are loaded once and matched on str_no against the account id as a
            // string.
            var lstCustomers = db.imported_customer.Where(x => x.int_company == syncConfig.int_company).ToList();
            var num = 0;

            foreach (var account in AccountList)
            {
               
                // Set for every account, so any non-empty API result moves time_sync forward.
                anyUpdates = true;
                
                //Update or new
                var customer = lstCustomers.FirstOrDefault(x => x.str_no == account.id.ToString()) ?? Mapping.MapToDbObject(new ImportedCustomer(), account);

                // The org number custom field wins; orgNo is used only when that field is missing
                // or empty, and both are cut to 15 characters.
                customer.str_corporateno = GetCustomValue(account.custom, AccountCustomFieldType.Orgnumber, string.Empty).Truncate(15);
                if (string.IsNullOrEmpty(customer.str_corporateno))customer.str_corporateno = account.orgNo?.Truncate(15);
                customer.str_assigner = account.name.Truncate(50);
                customer.str_invoice_phone = account.phone.Truncate(50);
                customer.str_invoice_fax = account.fax.Truncate(50);
                customer.str_customer_notes = account.notes;
                customer.time_modified = DateTime.Now;
                customer.int_company = syncConfig.int_company;
                customer.int_inactive = 0;
                customer.str_pricelist = MetaSetting.GetSetting(MetaSettingList, "customer_default_pricelist", string.Empty);
                customer.str_invoice_email = GetCustomValue(account.custom, AccountCustomFieldType.InvoiceEmail, string.Empty).Truncate(80);

                // Priority is the "invoice" address, then "mail", then the first address of any
                // type. With no addresses, the invoice address fields keep their earlier values,
                // and missing parts become empty strings rather than null.
                if (account.addresses.Any())
                {
                    var address = account.addresses.FirstOrDefault(x => x.type.ToLower() == "invoice") ??
                                  account.addresses.FirstOrDefault(x => x.type.ToLower() == "mail") ??
                                  account.addresses.FirstOrDefault();

                    customer.str_invoice_address1 = address?.address?.Truncate(50) ?? string.Empty;
                    customer.str_invoice_city = address?.city?.Truncate(50) ?? string.Empty;
                    customer.str_invoice_postcode = address?.zipcode?.Truncate(20) ?? string.Empty;
                }

                // The same str_no test as the lookup decides between Modified and Added; only new
                // rows get time_created.
                if (lstCustomers.Any(x => x.str_no == account.id.ToString()))
                {
                    db.Entry(customer).State = System.Data.Entity.EntityState.Modified;
                }
                else
                {
                    customer.time_created = DateTime.Now;
                    db.Entry(customer).State = System.Data.Entity.EntityState.Added;
                }

                num++;

                // num passes 100 on the 101st account, so changes are written in batches of 101,
                // and the SaveChanges after the loop writes the rest.
                if (num > 100)
                {
                    db.SaveChanges();
                    num = 0;
                }

            }

            db.SaveChanges();
        }

        /// <summary>
        /// Finds the first custom entry whose fieldId equals the enum's integer value; strDefault
        /// is returned when none matches or its value is null.
        /// </summary>
        private string GetCustomValue(List<Custom> modelList, AccountCustomFieldType field, string strDefault)
        {
            var fieldId = (int)field;
            return modelList.FirstOrDefault(x => x.fieldId == fieldId)?.value ?? strDefault;
        }


        #region Private

        /// <summary>
        /// Only closes the connection; the context itself is not disposed.
        /// </summary>
        private void CloseConnection()
        {
            // Close all open connections
            if (db.Database.Connection.State == ConnectionState.Open)
            {
                db.Database.Connection.Close();
            }

        }

        #endregion

        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            var customer = new Customer(dsn, syncConfig);
            customer.Run();
        }

        #region Classes

        /// <summary>
        /// The API endpoint comes from str_parameter1 and the key from str_parameter2 of the sync
        /// config.
        /// </summary>
        internal class ConfigClass
        {

            public string DSN { get; private set; }
            public string API_ENDPOINT { get; private set; }
            public string API_KEY { get; private set; }

            public ConfigClass(string dsn, ExternalSyncConfig syncConfig)
            {
                this.DSN = dsn;
                this.API_ENDPOINT = syncConfig.str_parameter1;
                this.API_KEY = syncConfig.str_parameter2;
            }

        }

        #endregion

    }
}
