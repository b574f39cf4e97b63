/*
 * Reads and writes salesman rows through Entity Framework, opening a fresh context from the
 * configured connection string in every public method, so no tracked state survives between calls.
 * Bulk import takes adapters, matches each to an existing row through a specification strategy,
 * copies only the fields flagged for override, and saves in batches. Single-record import finds a
 * row by a dynamic query or by an external reference, then runs the shared steps NewSalesman,
 * Apply and Save. The remaining queries drive portal admin syncing, filtering by status, company,
 * email and a group exclusion list read from a meta setting.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__Salesman;
using ZalsaLio.EntityFramework;
using ZalsaLio.Infrastructure.DynamicQuery;
using System.Data.Entity;
using ZalsaLio.Core.Types.Models;

namespace ZalsaLio.Infrastructure.Salesman
{
    /// <summary>
    /// Each public method opens and disposes its own Entities context. The one exception is that
    /// NewSalesman, Apply and Save share the context their caller opened.
    /// </summary>
    public class SalesmanRepository : ISalesmanRepository
    {
        private readonly ISystemOptions _systemOptions;
        /// <summary>
        /// Turns a SalesmanSpecification into a provider whose Criteria expression decides which
        /// existing row an import adapter updates.
        /// </summary>
        private readonly ISalesmanSpecificationStrategy _salesmanSpecificationStrategy;
        /// <summary>
        /// Wraps a DbSet so callers can filter it with the query objects carried by
        /// ISalesmanImportDto, such as SalesmanQuery, SupervisorQuery and OfficeQuery.
        /// </summary>
        private readonly IDynamicQueryableStrategy _dynamicQueryableStrategy;
        
        public SalesmanRepository(ISystemOptions systemOptions, ISalesmanSpecificationStrategy salesmanSpecificationStrategy, IDynamicQueryableStrategy dynamicQueryableStrategy)
        {
            _systemOptions = systemOptions;
            _salesmanSpecificationStrategy = salesmanSpecificationStrategy;
            _dynamicQueryableStrategy = dynamicQueryableStrategy;
        }

        public IEnumerable<string> GetEmployeeNumbers()
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // ToList runs the query before the context is disposed. Returning the bare
                // IQueryable would fail once the using block ends.
                return db.salesman.Select(x => x.str_employeenumber).ToList();
            }
        }

        public int? GetIdByName(string name)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var salesman = db.salesman.FirstOrDefault(x => x.str_name == name);

                // Returns null when no salesman has exactly this name. When several share it, the
                // first row the database returns wins.
                return salesman?.id;
            }
        }

        /// <summary>
        /// Upserts one salesman per adapter. A property is written only when its ShouldOverride
        /// flag is set, so fields left unflagged keep their stored values on existing rows.
        /// </summary>
        public void Import(IEnumerable<ISalesmanAdapter> salesmanAdapters, SalesmanSpecification salesmanSpecification)
        {
            var salesmanSpecificationProvider = _salesmanSpecificationStrategy.Create(salesmanSpecification);

            // A specification with no matching provider stops the import before any database work,
            // and nothing is written.
            if (salesmanSpecificationProvider == null)
            {
                throw new NullReferenceException($"Specification for {salesmanSpecification.ToString()} was not found");
            }

            // Resolves a supervisor name to a salesman id. A null or empty name returns null
            // without querying, and an unknown name also returns null, so an overriding adapter
            // with a blank or unmatched supervisor clears int_supervisor.
            var getIdByName = new Func<Entities, string, int?>((db, name) =>
            {
                return string.IsNullOrEmpty(name)
                    ? (int?)null
                    : db.salesman.Where(x => x.str_name == name).Select(x => (int?)x.id).FirstOrDefault();
            });

            // Looks up a lookup value by property name and value text by joining object_value to
            // object_property on int_property. For example, property "salesman_group" with value
            // "North" returns the int_no of the first object_value named "North" under that
            // property. An empty value returns null without querying.
            var getIdByObjectPropertyName = new Func<Entities, string, string, int?>((db, propertyName, value) =>
            {
                if (string.IsNullOrEmpty(value))
                {
                    return null;
                }
                
                return db.object_value
                    .SelectMany(v => db.object_property, (v, p) => new
                    {
                        v, p
                    })
                    .Where(h => h.v.int_property == h.p.id && h.p.str_name == propertyName && h.v.str_name == value)
                    .Select(h => h.v.int_no)
                    .FirstOrDefault();
            });
            
            var numberOfAdaptersProcessed = 0;
            
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // With automatic change detection off, edits to loaded entities are not picked up
                // on their own. The explicit Entry(...).State assignment further down is therefore
                // what makes each row get written.
                db.Configuration.AutoDetectChangesEnabled = false;
                
                foreach (var adapter in salesmanAdapters)
                {
                    // The provider's criteria run as a database query, so only rows already saved
                    // can match. When nothing matches, a new entity starts with int_status 0.
                    var salesman = db.salesman.FirstOrDefault(salesmanSpecificationProvider.Criteria(adapter)) ??
                                   new ZalsaLio.EntityFramework.Salesman { int_status = 0 };

                    if (adapter.Name.ShouldOverride)
                    {
                        salesman.str_name = adapter.Name.Value;
                    }
                    
                    if (adapter.EmployeeNumber.ShouldOverride)
                    {
                        salesman.str_employeenumber = adapter.EmployeeNumber.Value;
                    }
                    
                    if (adapter.Phone.ShouldOverride)
                    {
                        salesman.str_phone = adapter.Phone.Value;
                    }
                    
                    if (adapter.Email.ShouldOverride)
                    {
                        salesman.str_email = adapter.Email.Value;
                    }
                    
                    if (adapter.Username.ShouldOverride)
                    {
                        salesman.str_username = adapter.Username.Value;
                    }
                    
                    if (adapter.Mobile.ShouldOverride)
                    {
                        salesman.str_mobile = adapter.Mobile.Value;
                    }

                    if (adapter.Supervisor.ShouldOverride)
                    {
                        // The supervisor is stored as a salesman id, so the name from the adapter
                        // is resolved through the current context.
                        salesman.int_supervisor = getIdByName(db, adapter.Supervisor.Value);
                    }
                    
                    if (adapter.Company.ShouldOverride)
                    {
                        salesman.int_company = adapter.Company.Value;
                    }
                    
                    if (adapter.Group.ShouldOverride)
                    {
                        // Group, salary type, category and custom1 arrive as text and are stored
                        // as the int_no found under their matching object_property name.
                        salesman.int_group = getIdByObjectPropertyName(db, "salesman_group", adapter.Group.Value);
                    }
                    
                    if (adapter.SalaryType.ShouldOverride)
                    {
                        salesman.int_salarytype = getIdByObjectPropertyName(db, "salesman_salarytype", adapter.SalaryType.Value);
                    }
                    
                    if (adapter.Category.ShouldOverride)
                    {
                        salesman.int_category = getIdByObjectPropertyName(db, "salesman_category", adapter.Category.Value);
                    }
                    
                    if (adapter.Custom1.ShouldOverride)
                    {
                        salesman.int_custom1 = getIdByObjectPropertyName(db, "salesman_custom1", adapter.Custom1.Value);
                    }

                    // Every imported row is marked not deleted, so importing a previously deleted
                    // salesman brings it back.
                    salesman.int_deleted = 0;
                    
                    // An id above 0 means the row came from the database, so it is updated. A new
                    // entity still has id 0 and is inserted.
                    db.Entry(salesman).State = salesman.id > 0 ? System.Data.Entity.EntityState.Modified : System.Data.Entity.EntityState.Added;

                    numberOfAdaptersProcessed++;
                    
                    // Flushes every 100 adapters to keep each SaveChanges bounded. With 250
                    // adapters, saves happen after the 100th and 200th, and the final SaveChanges
                    // below writes the last 50. With zero adapters, only the final empty save
                    // runs.
                    if (numberOfAdaptersProcessed % 100 == 0)
                    {
                        db.SaveChanges();
                    }
                }

                db.SaveChanges();
            }
        }

        /// <summary>
        /// SingleOrDefault throws when SalesmanQuery matches more than one row, so the query must
        /// single out at most one salesman. No match creates a new one.
        /// </summary>
        public ISalesmanImportDtoResult Import(ISalesmanImportDto salesmanImportDto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var salesman = _dynamicQueryableStrategy.Create(db.salesman).Where(salesmanImportDto.SalesmanQuery).SingleOrDefault() ??
                               NewSalesman(salesmanImportDto);

                // Apply and Save must share this context, because Apply runs lookups through db
                // and Save attaches the entity to it.
                Apply(db, salesman, salesmanImportDto);

                return Save(db, salesman);
            }
        }

        /// <summary>
        /// Matches by external system and reference inside one company, with the employee number
        /// passed along to the matcher. The result's Kind, Salesman and OtherIds decide between
        /// skipping, updating and creating.
        /// </summary>
        public ISalesmanImportDtoResult ImportByExternalReference(ISalesmanImportDto salesmanImportDto, string externalSystem, string externalReference)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // When the DTO carries no company, the lookup uses company 0.
                var companyId = salesmanImportDto.CompanyId.GetValueOrDefault(null) ?? 0;
                var employeeNumber = salesmanImportDto.EmployeeNumber.GetValueOrDefault(null);
                var match = SalesmanExternalMatch.Find(db.salesman, companyId, externalSystem, externalReference, employeeNumber);

                // In the ambiguous case the method returns before Apply or Save, so nothing is
                // written and the result carries no Id.
                if (match.Kind == SalesmanExternalMatchKind.Ambiguous)
                {
                    // Several users share the employee number without an external id, so skip and report it.
                    return new SalesmanImportDtoResult
                    {
                        ImportStatus = SalesmanImportStatus.Failure,
                        Warning = $"{externalSystem} user {externalReference} in company {companyId} was skipped: the users {string.Join(", ", match.OtherIds)} have employee number '{employeeNumber}' and no external id."
                    };
                }

                var salesman = match.Salesman ?? NewSalesman(salesmanImportDto);

                Apply(db, salesman, salesmanImportDto);

                // These are set after Apply, so they replace any ExternalSystem or ExternalId that
                // Apply copied from the DTO. This keeps the row tied to the reference it was
                // matched by.
                salesman.str_external_system = externalSystem;
                salesman.str_external_id = externalReference;

                // Several active users share this external id. One is updated and the others are reported.
                var warning = match.OtherIds.Count == 0
                    ? null
                    : $"{externalSystem} user {externalReference} in company {companyId} has more than one active user: {salesman.id}, {string.Join(", ", match.OtherIds)}. User {salesman.id} was updated.";

                // The warning is passed through Save unchanged, so a successful update can still
                // report duplicates.
                return Save(db, salesman, warning);
            }
        }

        /// <summary>
        /// The new entity is not attached to any context here. Save attaches it as Added because
        /// its id is still 0.
        /// </summary>
        private static ZalsaLio.EntityFramework.Salesman NewSalesman(ISalesmanImportDto salesmanImportDto)
        {
            return new ZalsaLio.EntityFramework.Salesman
            {
                int_status = 0,
                int_company = salesmanImportDto.CompanyId.GetValueOrDefault(null),
                time_created = DateTime.Now,
                int_deleted = 0
            };
        }

        /// <summary>
        /// Copies every DTO field onto the entity. The current entity value is passed as the
        /// fallback to GetValueOrDefault, so it is kept when the DTO field yields that fallback.
        /// </summary>
        private void Apply(Entities db, ZalsaLio.EntityFramework.Salesman salesman, ISalesmanImportDto salesmanImportDto)
        {
            // Both queryables are built over the caller's context, so the supervisor and office
            // lookups run against the same database as the save.
            var dynamicSalesmanQueryable = _dynamicQueryableStrategy.Create(db.salesman);
            var dynamicOfficeQueryable = _dynamicQueryableStrategy.Create(db.office);

            // Only users without a username get one from the import.
            if (string.IsNullOrEmpty(salesman.str_username))
            {
                salesman.str_username = salesmanImportDto.Username.GetValueOrDefault(salesman.str_username);
            }

            salesman.str_name = salesmanImportDto.Name.GetValueOrDefault(salesman.str_name);
            salesman.str_employeenumber = salesmanImportDto.EmployeeNumber.GetValueOrDefault(salesman.str_employeenumber);
            salesman.str_phone = salesmanImportDto.Phone.GetValueOrDefault(salesman.str_phone);
            salesman.str_email = salesmanImportDto.Email.GetValueOrDefault(salesman.str_email);
            salesman.str_badge = salesmanImportDto.Badge.GetValueOrDefault(salesman.str_badge);
            salesman.str_position = salesmanImportDto.Position.GetValueOrDefault(salesman.str_position);
            salesman.str_mobile = salesmanImportDto.Mobile.GetValueOrDefault(salesman.str_mobile);

            // The supervisor is looked up only when the DTO carries a non-empty supervisor value.
            // If SupervisorQuery then finds no salesman, the existing supervisor is kept rather
            // than cleared.
            if (!string.IsNullOrEmpty(salesmanImportDto.Supervisor.GetValueOrDefault(null)))
            {
                salesman.int_supervisor = dynamicSalesmanQueryable
                    .Where(salesmanImportDto.SupervisorQuery)
                    .Select(x => (int?)x.id)
                    .FirstOrDefault() ?? salesman.int_supervisor;
            }

            salesman.int_group = salesmanImportDto.Group.GetValueOrDefault(salesman.int_group);
            salesman.int_salarytype = salesmanImportDto.SalaryType.GetValueOrDefault(salesman.int_salarytype);
            salesman.int_category = salesmanImportDto.Category.GetValueOrDefault(salesman.int_category);
            // The office is chosen in three steps: the first office matching OfficeQuery, then
            // OfficeQueryDefaultValue, then the current office. Unlike the supervisor lookup, this
            // query runs on every call.
            salesman.int_office = dynamicOfficeQueryable.Where(salesmanImportDto.OfficeQuery).Select(x => (int?)x.id).FirstOrDefault() ??
                                  salesmanImportDto.OfficeQueryDefaultValue ??
                                  salesman.int_office;
            salesman.str_address1 = salesmanImportDto.Address.GetValueOrDefault(salesman.str_address1);
            salesman.str_postcode = salesmanImportDto.PostalCode.GetValueOrDefault(salesman.str_postcode);
            salesman.str_city = salesmanImportDto.City.GetValueOrDefault(salesman.str_city);
            salesman.int_status = salesmanImportDto.Status.GetValueOrDefault(salesman.int_status);
            salesman.int_deleted = salesmanImportDto.Deleted.GetValueOrDefault(salesman.int_deleted);
            salesman.str_oauth_identity = salesmanImportDto.OauthIdentity.GetValueOrDefault(salesman.str_oauth_identity);
            salesman.str_quicklogin_hash = salesmanImportDto.QuickLoginHash.GetValueOrDefault(salesman.str_quicklogin_hash);
            salesman.str_external_id = salesmanImportDto.ExternalId.GetValueOrDefault(salesman.str_external_id);
            salesman.str_external_system = salesmanImportDto.ExternalSystem.GetValueOrDefault(salesman.str_external_system);
            salesman.int_custom1 = salesmanImportDto.Custom1.GetValueOrDefault(salesman.int_custom1);
            salesman.int_custom2 = salesmanImportDto.Custom2.GetValueOrDefault(salesman.int_custom2);
            salesman.int_custom3 = salesmanImportDto.Custom3.GetValueOrDefault(salesman.int_custom3);
            salesman.int_custom4 = salesmanImportDto.Custom4.GetValueOrDefault(salesman.int_custom4);
            salesman.int_custom5 = salesmanImportDto.Custom5.GetValueOrDefault(salesman.int_custom5);
            salesman.int_custom6 = salesmanImportDto.Custom6.GetValueOrDefault(salesman.int_custom6);
            salesman.int_custom7 = salesmanImportDto.Custom7.GetValueOrDefault(salesman.int_custom7);
            salesman.int_custom8 = salesmanImportDto.Custom8.GetValueOrDefault(salesman.int_custom8);
            salesman.int_custom9 = salesmanImportDto.Custom9.GetValueOrDefault(salesman.int_custom9);
            salesman.int_custom10 = salesmanImportDto.Custom10.GetValueOrDefault(salesman.int_custom10);
            salesman.int_custom11 = salesmanImportDto.Custom11.GetValueOrDefault(salesman.int_custom11);
            salesman.int_custom12 = salesmanImportDto.Custom12.GetValueOrDefault(salesman.int_custom12);
            salesman.int_custom13 = salesmanImportDto.Custom13.GetValueOrDefault(salesman.int_custom13);
            salesman.int_custom14 = salesmanImportDto.Custom14.GetValueOrDefault(salesman.int_custom14);
            salesman.int_custom15 = salesmanImportDto.Custom15.GetValueOrDefault(salesman.int_custom15);
            salesman.int_custom16 = salesmanImportDto.Custom16.GetValueOrDefault(salesman.int_custom16);
            salesman.int_custom17 = salesmanImportDto.Custom17.GetValueOrDefault(salesman.int_custom17);
            salesman.int_custom18 = salesmanImportDto.Custom18.GetValueOrDefault(salesman.int_custom18);
            salesman.int_custom19 = salesmanImportDto.Custom19.GetValueOrDefault(salesman.int_custom19);
            salesman.int_custom20 = salesmanImportDto.Custom20.GetValueOrDefault(salesman.int_custom20);
            salesman.int_custom21 = salesmanImportDto.Custom21.GetValueOrDefault(salesman.int_custom21);
            salesman.int_custom22 = salesmanImportDto.Custom22.GetValueOrDefault(salesman.int_custom22);
            salesman.int_custom23 = salesmanImportDto.Custom23.GetValueOrDefault(salesman.int_custom23);
            salesman.int_custom24 = salesmanImportDto.Custom24.GetValueOrDefault(salesman.int_custom24);
            salesman.int_custom25 = salesmanImportDto.Custom25.GetValueOrDefault(salesman.int_custom25);
            salesman.int_custom26 = salesmanImportDto.Custom26.GetValueOrDefault(salesman.int_custom26);
            salesman.int_custom27 = salesmanImportDto.Custom27.GetValueOrDefault(salesman.int_custom27);
            salesman.int_custom28 = salesmanImportDto.Custom28.GetValueOrDefault(salesman.int_custom28);
            salesman.int_custom29 = salesmanImportDto.Custom29.GetValueOrDefault(salesman.int_custom29);
            salesman.int_custom30 = salesmanImportDto.Custom30.GetValueOrDefault(salesman.int_custom30);
            salesman.str_customtext1 = salesmanImportDto.CustomText1.GetValueOrDefault(salesman.str_customtext1);
            salesman.str_customtext2 = salesmanImportDto.CustomText2.GetValueOrDefault(salesman.str_customtext2);
            salesman.str_customtext3 = salesmanImportDto.CustomText3.GetValueOrDefault(salesman.str_customtext3);
            salesman.str_customtext4 = salesmanImportDto.CustomText4.GetValueOrDefault(salesman.str_customtext4);
            salesman.str_customtext5 = salesmanImportDto.CustomText5.GetValueOrDefault(salesman.str_customtext5);
            salesman.str_customtext6 = salesmanImportDto.CustomText6.GetValueOrDefault(salesman.str_customtext6);
            salesman.str_customtext7 = salesmanImportDto.CustomText7.GetValueOrDefault(salesman.str_customtext7);
            salesman.str_customtext8 = salesmanImportDto.CustomText8.GetValueOrDefault(salesman.str_customtext8);
            salesman.str_customtext9 = salesmanImportDto.CustomText9.GetValueOrDefault(salesman.str_customtext9);
            salesman.str_customtext10 = salesmanImportDto.CustomText10.GetValueOrDefault(salesman.str_customtext10);
            salesman.str_customtext11 = salesmanImportDto.CustomText11.GetValueOrDefault(salesman.str_customtext11);
            salesman.str_customtext12 = salesmanImportDto.CustomText12.GetValueOrDefault(salesman.str_customtext12);
            salesman.str_customtext13 = salesmanImportDto.CustomText13.GetValueOrDefault(salesman.str_customtext13);
            salesman.str_customtext14 = salesmanImportDto.CustomText14.GetValueOrDefault(salesman.str_customtext14);
            salesman.str_customtext15 = salesmanImportDto.CustomText15.GetValueOrDefault(salesman.str_customtext15);
            salesman.str_customtext16 = salesmanImportDto.CustomText16.GetValueOrDefault(salesman.str_customtext16);
            salesman.str_customtext17 = salesmanImportDto.CustomText17.GetValueOrDefault(salesman.str_customtext17);
            salesman.str_customtext18 = salesmanImportDto.CustomText18.GetValueOrDefault(salesman.str_customtext18);
            salesman.str_customtext19 = salesmanImportDto.CustomText19.GetValueOrDefault(salesman.str_customtext19);
            salesman.str_customtext20 = salesmanImportDto.CustomText20.GetValueOrDefault(salesman.str_customtext20);
            salesman.str_customtext21 = salesmanImportDto.CustomText21.GetValueOrDefault(salesman.str_customtext21);
            salesman.str_customtext22 = salesmanImportDto.CustomText22.GetValueOrDefault(salesman.str_customtext22);
            salesman.str_customtext23 = salesmanImportDto.CustomText23.GetValueOrDefault(salesman.str_customtext23);
            salesman.str_customtext24 = salesmanImportDto.CustomText24.GetValueOrDefault(salesman.str_customtext24);
            salesman.str_customtext25 = salesmanImportDto.CustomText25.GetValueOrDefault(salesman.str_customtext25);
            salesman.str_customtext26 = salesmanImportDto.CustomText26.GetValueOrDefault(salesman.str_customtext26);
            salesman.str_customtext27 = salesmanImportDto.CustomText27.GetValueOrDefault(salesman.str_customtext27);
            salesman.str_customtext28 = salesmanImportDto.CustomText28.GetValueOrDefault(salesman.str_customtext28);
            salesman.str_customtext29 = salesmanImportDto.CustomText29.GetValueOrDefault(salesman.str_customtext29);
            salesman.str_customtext30 = salesmanImportDto.CustomText30.GetValueOrDefault(salesman.str_customtext30);
            // Stamped on every Apply using local time. GetModifiedUsers compares this column with
            // its startTime, so callers need to pass a local-time value.
            salesman.time_modified = DateTime.Now;
        }

        /// <summary>
        /// The status is decided before SaveChanges, while a new row's id is still 0. The id is
        /// read after the save, so a created row reports the key the database assigned.
        /// </summary>
        private static ISalesmanImportDtoResult Save(Entities db, ZalsaLio.EntityFramework.Salesman salesman, string warning = null)
        {
            var status = salesman.id > 0 ? SalesmanImportStatus.Updated : SalesmanImportStatus.Created;

            db.Entry(salesman).State = salesman.id > 0 ? System.Data.Entity.EntityState.Modified : System.Data.Entity.EntityState.Added;
            db.SaveChanges();

            return new SalesmanImportDtoResult
            {
                Id = salesman.id,
                ImportStatus = status,
                Warning = warning
            };
        }

        /// <summary>
        /// Returns null when no salesman has the given id.
        /// </summary>
        public string GetNameById(int id)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.salesman.Where(x => x.id == id).Select(x => x.str_name).FirstOrDefault();
            }
        }

        /// <summary>
        /// Returns the oauth_identity value of every salesman that has one.
        /// </summary>
        public string[] OauthIdentities()
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.salesman.Where(x => x.str_oauth_identity != null && x.str_oauth_identity != "").Select(x => x.str_oauth_identity).ToArray();
            }
        }

        /// <summary>
        /// Reads from the Manager set rather than salesman, keeping only the given company. Id,
        /// name, email and phone are filled in.
        /// </summary>
        public IEnumerable<SalesmanModel> GetManagers(int companyId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.Manager.Where(x => x.CompanyId == companyId).Select(x => new SalesmanModel()
                {
                    Id = x.Id,
                    Name = x.Name,
                    Email = x.Email,
                    Phone = x.Phone
                }).ToList();
            }
        }

        /// <summary>
        /// Finds salesmen eligible for a portal admin account that do not have one yet. They must
        /// have status 0 or 1, no portal admin user id, a company, a non-empty email, and a group
        /// outside the excluded list.
        /// </summary>
        public IEnumerable<SalesmanModel> GetUsersWithoutPortalAdminConnection()
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The exclusion list is loaded into memory first, so Contains below becomes an IN
                // list in the generated SQL. An empty list excludes no group, but int_group must
                // still be non-null.
                var excludeGroups = GetPortalAdminExcludeGroups(db);

                // Because the filter requires a company and status 0 or 1, int_company.Value
                // always has a value here and IsActive is always true.
                return db.salesman
                    .Where(x => (x.int_status == 0 || x.int_status == 1) &&
                                x.str_portaladmin_userid == null &&
                                x.int_company != null &&
                                x.str_email != null && x.str_email != "" &&
                                x.int_group != null && !excludeGroups.Contains(x.int_group.Value))
                    .Select(x => new SalesmanModel()
                    {
                        Id = x.id,
                        Name = x.str_name,
                        Email = x.str_email,
                        Mobile = x.str_mobile,
                        Username = x.str_username,
                        CompanyId = x.int_company.Value,
                        IsActive = x.int_status == 0 || x.int_status == 1
                    })
                    .ToList();
            }
        }

        /// <summary>
        /// Selects linked portal admin users that fail at least one condition of
        /// GetUsersWithoutPortalAdminConnection. Since &amp;&amp; binds tighter than ||, the first
        /// clause means status is neither 0 nor 1. For example, a linked user with status 2, or one
        /// whose group is in the excluded list, is returned.
        /// </summary>
        public IEnumerable<SalesmanModel> GetUsersWithPortalAdminToDisable()
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var excludeGroups = GetPortalAdminExcludeGroups(db);

                // ToList runs the SQL filter before the projection. int.TryParse with an out
                // variable cannot be translated to SQL, so the mapping runs in memory.
                return db.salesman
                    .Where(x => x.str_portaladmin_userid != null)
                    .Where(x => x.int_status != 0 && x.int_status != 1 ||
                                x.int_company == null ||
                                x.str_email == null || x.str_email == "" ||
                                x.int_group == null ||
                                excludeGroups.Contains(x.int_group.Value))
                    .ToList()
                    .Select(x => new SalesmanModel()
                    {
                        Id = x.id,
                        Name = x.str_name,
                        Email = x.str_email,
                        Mobile = x.str_mobile,
                        Username = x.str_username,
                        CompanyId = x.int_company.GetValueOrDefault(),
                        IsActive = x.int_status == 0 || x.int_status == 1,
                        PortalAdminUserDbId = int.TryParse(x.str_oauth_identity, out int parsedDbId) ? (int?)parsedDbId : null,
                        PortalAdminUserId = x.str_portaladmin_userid,
                        PortalAdminSubdivisionId = x.Company != null ? x.Company.int_portaladmin_subdivision : default
                    })
                    .ToList();
            }
        }

        /// <summary>
        /// Reads the comma-separated setting login_portaladmin_exclude_groups. A missing, empty or
        /// whitespace-only setting gives an empty list.
        /// </summary>
        private static List<int> GetPortalAdminExcludeGroups(Entities db)
        {
            var value = db.meta_setting
                .Where(s => s.str_property == "login_portaladmin_exclude_groups")
                .Select(s => s.str_value)
                .FirstOrDefault();

            if (string.IsNullOrWhiteSpace(value))
            {
                return new List<int>();
            }

            // Entries that do not parse are dropped. Since int.TryParse accepts surrounding
            // spaces, "3, 7,x" gives [3, 7].
            return value.Split(',').Select(v => int.TryParse(v, out int parsed) ? (int?)parsed : null).Where(v => v.HasValue).Select(v => v.Value).ToList();
        }

        /// <summary>
        /// Links a salesman to a portal admin user. The numeric user id is stored as text in
        /// str_oauth_identity, which GetUsersWithPortalAdminToDisable and GetModifiedUsers parse
        /// back into PortalAdminUserDbId.
        /// </summary>
        public void SavePortalAdminLogin(int salesmanId, string portalAdminUserId, int portalAdminUserDbId, string language = null)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // First throws when no salesman has this id, so callers must pass an existing id.
                var salesman = db.salesman.First(x => x.id == salesmanId);
                salesman.str_oauth_identity = portalAdminUserDbId.ToString();
                salesman.str_portaladmin_userid = portalAdminUserId;
                // A null language is stored as "sv". The same default is used in
                // UpdateLanguageOnUser.
                salesman.str_iso_language = language ?? "sv";
                // Setting the state to Modified marks every property as changed, so the update
                // writes all columns of the loaded row.
                db.Entry(salesman).State = salesman.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Returns linked portal admin users with a group outside the excluded list whose
        /// time_modified is later than startTime. Rows never stamped by Apply have a null
        /// time_modified and are never returned.
        /// </summary>
        public IEnumerable<SalesmanModel> GetModifiedUsers(DateTime startTime)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var excludeGroups = GetPortalAdminExcludeGroups(db);

                return db.salesman
                    .Include(x => x.Company)
                    .Where(x => x.time_modified > startTime && x.str_portaladmin_userid != null && x.int_group != null && !excludeGroups.Contains(x.int_group.Value))
                    .ToList()
                    .Select(x => new SalesmanModel()
                    {
                        Id = x.id,
                        Name = x.str_name,
                        Email = x.str_email,
                        Mobile = x.str_mobile,
                        CompanyId = x.int_company.GetValueOrDefault(),
                        IsActive = x.int_status == 0 || x.int_status == 1,
                        IsoLanguage = x.str_iso_language,
                        Username = x.str_username,
                        PortalAdminUserDbId = int.TryParse(x.str_oauth_identity, out int parsedDbId) ? (int?)parsedDbId : null,
                        PortalAdminUserId = x.str_portaladmin_userid,
                        PortalAdminSubdivisionId = x.Company != null ? x.Company.int_portaladmin_subdivision : default
                    })
                    .ToList();
            }
        }

        /// <summary>
        /// Like SavePortalAdminLogin, this throws when the id does not exist and stores "sv" when
        /// language is null.
        /// </summary>
        public void UpdateLanguageOnUser(int salesmanId, string language)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var salesman = db.salesman.First(x => x.id == salesmanId);
                salesman.str_iso_language = language ?? "sv";
                db.Entry(salesman).State = salesman.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Only status 0 counts here, unlike the 0-or-1 rule in the portal admin queries, and
        /// int_deleted must be null or 0. Access is checked through view_salesman_access, with Any
        /// becoming an EXISTS subquery. As a result, IsActive is always true in the results.
        /// </summary>
        public List<SalesmanModel> GetSalesmenWithAccessByCompanyId(string accessName, int companyId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.salesman
                    .Where(s => s.int_company == companyId && s.int_status == 0 && (s.int_deleted == null || s.int_deleted == 0) &&
                        db.view_salesman_access.Any(a => a.int_salesman == s.id && a.str_access_name == accessName))
                    .Select(s => new SalesmanModel
                    {
                        Id = s.id,
                        Name = s.str_name ?? "",
                        Email = s.str_email,
                        Phone = s.str_phone,
                        Mobile = s.str_mobile,
                        CompanyId = s.int_company.Value,
                        Username = s.str_username,
                        IsActive = s.int_status == 0
                    }).ToList();
            }
        }

        /// <summary>
        /// Clears str_portaladmin_userid, which removes the row from
        /// GetUsersWithPortalAdminToDisable and GetModifiedUsers, both of which require it to be
        /// non-null. It also makes the row eligible for GetUsersWithoutPortalAdminConnection again
        /// if its other conditions hold.
        /// </summary>
        public void ClearSalesmanPortalAdminUserDbId(int salesmanId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var salesman = db.salesman.FirstOrDefault(x => x.id == salesmanId);
                // An unknown id returns quietly with nothing written, unlike the First-based
                // updates above.
                if (salesman == null) return;
                salesman.str_portaladmin_userid = null;
                db.Entry(salesman).State = EntityState.Modified;
                db.SaveChanges();
            }
        }
    }
}
