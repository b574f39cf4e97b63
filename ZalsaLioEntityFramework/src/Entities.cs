/*
 * Defines the application's Entity Framework context: it configures how entity classes map onto
 * tables and columns, runs one raw SQL lookup for article data, and makes validation failures on
 * save readable. The model configuration in OnModelCreating runs once, when the context first
 * builds its model. It does three things: it turns off plural table names, declares keys that the
 * naming conventions cannot find, and fixes decimal precision. Instances come either from the
 * public constructor or from ConnectToSqlServer, which passes an explicit connection string to the
 * base context.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data.Entity;
using System.Data.Entity.Infrastructure;
using System.Data.Entity.ModelConfiguration.Conventions;
using System.Data.Entity.Utilities;
using System.Data.Entity.Validation;
using System.Linq;
using ZalsaLio.EntityFramework.Queries;

namespace ZalsaLio.EntityFramework
{
    public class Entities : BaseEntities
    {
        public Entities()
        { }

        /// <summary>
        /// Private, so callers outside the class can supply a connection string only through
        /// ConnectToSqlServer.
        /// </summary>
        Entities(string connectionString) : base(connectionString)
        { }

        public static Entities ConnectToSqlServer(string connectionString)
        {
            return new Entities(connectionString);
        }

        /// <summary>
        /// The article with this number, its unit name (the object_value of the property named
        /// unitProperty) and the company's imported article linked to it; null when no article has
        /// this number.
        /// </summary>
        public PreInvoiceLineManualArticleDtoResult GetPreInvoiceLineManualArticle(int companyId, string articleNo, string unitProperty)
        {
            // The column aliases must match the DTO's property names, because SqlQuery fills
            // results by name. The LEFT JOINs keep the article row even when it has no unit name
            // or no import link, and those fields then come back null. An article with several
            // links for the company, or several articles sharing a number, gives several rows; TOP
            // 1 with ORDER BY a.id keeps the row with the lowest article id. A null articleNo is
            // sent as DBNull, and under SQL's default null comparison it matches nothing, so the
            // method returns null.
            return Database.SqlQuery<PreInvoiceLineManualArticleDtoResult>(
                @"SELECT TOP 1 a.int_unit AS Unit, ov.str_name AS UnitName, a.dec_pricebuy AS PriceBuy, a.dec_price AS Price,
                    a.str_no AS ArticleNo, a.str_name AS Name, a.int_supplier AS Supplier, a.int_producttype AS ProductType,
                    ia.str_no AS ImportedArticleNo, ia.str_name AS ImportedName
                FROM article a
                LEFT JOIN object_property op ON op.str_name = @unitProperty
                LEFT JOIN object_value ov ON ov.int_property = op.id AND ov.int_no = a.int_unit
                LEFT JOIN article_imported_link ail ON ail.int_article = a.id AND ail.int_company = @companyId
                LEFT JOIN imported_article ia ON ia.int_company = ail.int_company AND ia.str_no = ail.str_imported_articleno
                WHERE a.str_no = @articleNo
                ORDER BY a.id",
                new SqlParameter("@companyId", companyId),
                new SqlParameter("@articleNo", (object)articleNo ?? DBNull.Value),
                new SqlParameter("@unitProperty", (object)unitProperty ?? DBNull.Value)).FirstOrDefault();
        }

        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            // Without this, Entity Framework would look for table "postcodes" for class postcode;
            // with it, each table name is the class name as written.
            modelBuilder.Conventions.Remove<PluralizingTableNameConvention>();
            // This type has no id column, so Entity Framework needs an explicit key; here the
            // listed columns together identify a row.
            modelBuilder.Entity<invoiceview>()
                .HasKey(x => new
                {
                    x.dec_debt,
                    x.dec_sum,
                    x.int_bookkeepingstatus,
                    x.int_company,
                    x.int_documentno,
                    x.int_project0,
                    x.int_project1,
                    x.int_project2,
                    x.str_bookkeepingstatus,
                    x.str_customername,
                    x.str_due_date,
                    x.str_invoicetype,
                    x.str_project,
                    x.time_invoicedate,
                    x.time_invoicemonth,
                    x.time_paid
                });
            // Explicit because the key convention only recognises "Id" or "<class>Id", and int_id
            // matches neither; sms below is the same case.
            modelBuilder.Entity<postcode>()
                .HasKey(x => new
                {
                    x.int_id,
                });
            modelBuilder.Entity<sms>()
                .HasKey(x => new
                {
                    x.int_sms_id
                });
            // These two types are keyed on a pair of columns, since neither column alone
            // identifies a row.
            modelBuilder.Entity<supplierinvoiceviewall>()
                .HasKey(x => new { x.int_supplierinvoice, x.int_supplierinvoice_line });
            modelBuilder.Entity<view_salesman_access>()
                .HasKey(x => new { x.int_salesman, x.str_access_name });
            
            // Without these, Entity Framework's default decimal mapping keeps only two fractional
            // digits. Precision 8 with scale 5 allows values up to ±999.99999, which covers ±90
            // latitude and ±180 longitude; 59.123456 is stored as 59.12346.
            modelBuilder.Entity<gps>().Property(p => p.dec_latitude).HasPrecision(8, 5);
            modelBuilder.Entity<gps>().Property(p => p.dec_longitude).HasPrecision(8, 5);
            modelBuilder.Entity<gps>().Property(p => p.dec_heading).HasPrecision(8, 5);
            modelBuilder.Entity<gps>().Property(p => p.dec_speed).HasPrecision(8, 5);
            modelBuilder.Entity<gps>().Property(p => p.dec_temperature).HasPrecision(8, 5);
            modelBuilder.Entity<tracking>().Property(p => p.dec_latitude).HasPrecision(8, 5);
            modelBuilder.Entity<tracking>().Property(p => p.dec_longitude).HasPrecision(8, 5);
            modelBuilder.Entity<tracking>().Property(p => p.dec_heading).HasPrecision(8, 5);
            modelBuilder.Entity<tracking>().Property(p => p.dec_speed).HasPrecision(8, 5);
            
            // Scale 8 keeps eight fractional digits, so 18.12345678 is stored in full; the
            // imported coordinates get the same precision as the ones in use.
            modelBuilder.Entity<gps_fee_waypoint>().Property(p => p.dec_latitude).HasPrecision(11, 8);
            modelBuilder.Entity<gps_fee_waypoint>().Property(p => p.dec_longitude).HasPrecision(11, 8);
            modelBuilder.Entity<gps_fee_waypoint>().Property(p => p.dec_imported_longitude).HasPrecision(11, 8);
            modelBuilder.Entity<gps_fee_waypoint>().Property(p => p.dec_imported_latitude).HasPrecision(11, 8);
            modelBuilder.Entity<TimeReportSplittingLink>().Property(p => p.PercentageShare).HasPrecision(14, 2);

            // dec_total keeps no fractional digits, while dec_invoice_total keeps two.
            modelBuilder.Entity<imported_invoice>().Property(p => p.dec_total).HasPrecision(14, 0);
            modelBuilder.Entity<imported_invoice>().Property(p => p.dec_invoice_total).HasPrecision(14, 2);
            
            modelBuilder.Entity<article>().Property(p => p.dec_vatpercent).HasPrecision(14, 2);
            modelBuilder.Entity<ImportedArticle>().Property(p => p.dec_vatpercent).HasPrecision(14, 2);

            // int_company is the foreign key and the relation is optional, so a Salesman can exist
            // without a Company; Company.Salesmen is the inverse collection.
            modelBuilder.Entity<Salesman>().HasOptional(s => s.Company).WithMany(c => c.Salesmen).HasForeignKey(s => s.int_company);

            // Called last, so the base configuration runs after the mappings above.
            base.OnModelCreating(modelBuilder);
        }
        /// <summary>
        /// Only validation failures are caught; any other exception from saving passes through
        /// unchanged.
        /// </summary>
        public override int SaveChanges()
        {
            try
            {
                return base.SaveChanges();
            }
            catch (DbEntityValidationException ex)
            {
                // Flattens every property error of every invalid entity into text such as "Entity
                // property: str_name, Error: The field is required".
                var errors = ex.EntityValidationErrors.SelectMany(x => x.ValidationErrors).Select(x => "Entity property: " + x.PropertyName + ", Error: " + x.ErrorMessage);
                var fullErrorMessage = string.Join("; ", errors);
                var exceptionMessage = ex.Message + "The validation errors are: " + fullErrorMessage;
                // The new exception carries the same EntityValidationErrors, so callers that
                // inspect the structured errors still get them, now with a readable message.
                throw new DbEntityValidationException(exceptionMessage, ex.EntityValidationErrors);
            }
        }
    }
}
