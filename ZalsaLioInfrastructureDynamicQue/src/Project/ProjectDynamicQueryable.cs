/*
 * Turns dynamic filter descriptions into LINQ predicates over project rows by mapping each public
 * property key to one column of the project entity. GetDynamicQuery switches on the query's
 * PropertyName, picks a typed selector lambda for that column and lets the query build the
 * predicate from it through CreateExpression. The declared selector type (string, int?, DateTime?
 * or decimal?) is the value type that call receives. CreateImmutable returns a new wrapper around
 * a given queryable and leaves this instance unchanged, and an unmapped key ends in a
 * NotImplementedException.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using ZalsaLio.Core.Types.DynamicQuery;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.DynamicQuery.Project
{
    /// <summary>
    /// The element type is fixed to project, and the keys in GetDynamicQuery are the only property
    /// names a caller can use in an IDynamicQuery against a project query.
    /// </summary>
    public class ProjectDynamicQueryable : BaseDynamicQueryable<ZalsaLio.EntityFramework.project>
    {
        /// <summary>
        /// The queryable goes straight to the base constructor. This class declares no fields, so
        /// instances differ only in the queryable they wrap.
        /// </summary>
        public ProjectDynamicQueryable(IQueryable<ZalsaLio.EntityFramework.project> queryable) : base(queryable)
        {
        }

        /// <summary>
        /// Builds a separate ProjectDynamicQueryable for the given queryable; nothing on the
        /// current instance is touched.
        /// </summary>
        protected override BaseDynamicQueryable<ZalsaLio.EntityFramework.project> CreateImmutable(IQueryable<ZalsaLio.EntityFramework.project> queryable)
        {
            return new ProjectDynamicQueryable(queryable);
        }

        /// <summary>
        /// Only builds the predicate and does not apply it. The result is an expression tree rather
        /// than a compiled delegate, so it can be composed into an IQueryable Where and passed on
        /// to the query provider.
        /// </summary>
        protected override Expression<Func<ZalsaLio.EntityFramework.project, bool>> GetDynamicQuery(IDynamicQuery query)
        {
            // Switching on a string uses ordinal, case-sensitive equality. For example,
            // "project_custom7" selects x => x.int_custom7, while "Project_Custom7" or a null
            // PropertyName matches no case and reaches the throw after the switch.
            switch (query.PropertyName)
            {
                // The numeric custom keys 1 to 30 map one-to-one onto int_custom1 to int_custom30,
                // read as int?. Each cast fixes the lambda's delegate type and with it the
                // property type CreateExpression works with. When a key is added, its numeric
                // suffix must match the column's.
                case "project_custom1":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom1));
                case "project_custom2":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom2));
                case "project_custom3":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom3));
                case "project_custom4":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom4));
                case "project_custom5":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom5));
                case "project_custom6":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom6));
                case "project_custom7":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom7));
                case "project_custom8":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom8));
                case "project_custom9":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom9));
                case "project_custom10":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom10));
                case "project_custom11":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom11));
                case "project_custom12":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom12));
                case "project_custom13":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom13));
                case "project_custom14":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom14));
                case "project_custom15":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom15));
                case "project_custom16":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom16));
                case "project_custom17":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom17));
                case "project_custom18":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom18));
                case "project_custom19":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom19));
                case "project_custom20":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom20));
                case "project_custom21":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom21));
                case "project_custom22":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom22));
                case "project_custom23":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom23));
                case "project_custom24":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom24));
                case "project_custom25":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom25));
                case "project_custom26":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom26));
                case "project_custom27":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom27));
                case "project_custom28":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom28));
                case "project_custom29":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom29));
                // This is the last numeric custom key, so a key such as project_custom31 matches
                // nothing and throws.
                case "project_custom30":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_custom30));
                // The text custom keys use the same numbering but select the string columns
                // str_customtext1 to str_customtext30. Labels are matched whole, never by prefix,
                // so project_custom1 and project_customtext1 stay separate cases and give
                // differently typed predicates.
                case "project_customtext1":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext1));
                case "project_customtext2":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext2));
                case "project_customtext3":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext3));
                case "project_customtext4":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext4));
                case "project_customtext5":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext5));
                case "project_customtext6":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext6));
                case "project_customtext7":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext7));
                case "project_customtext8":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext8));
                case "project_customtext9":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext9));
                case "project_customtext10":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext10));
                case "project_customtext11":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext11));
                case "project_customtext12":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext12));
                case "project_customtext13":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext13));
                case "project_customtext14":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext14));
                case "project_customtext15":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext15));
                case "project_customtext16":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext16));
                case "project_customtext17":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext17));
                case "project_customtext18":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext18));
                case "project_customtext19":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext19));
                case "project_customtext20":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext20));
                case "project_customtext21":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext21));
                case "project_customtext22":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext22));
                case "project_customtext23":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext23));
                case "project_customtext24":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext24));
                case "project_customtext25":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext25));
                case "project_customtext26":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext26));
                case "project_customtext27":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext27));
                case "project_customtext28":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext28));
                case "project_customtext29":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext29));
                // The text set stops at 30, the same upper bound as the numeric set.
                case "project_customtext30":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_customtext30));
                // This key keeps the str_ part of its column name, unlike most keys here, so
                // callers must send project_str_project exactly.
                case "project_str_project":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_project));
                // project_status selects the integer int_status. The project_status1, 2, 4, 5 and
                // 6 keys further down select DateTime? columns, so the same stem gives predicates
                // of different types.
                case "project_status":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_status));
                case "project_debitmethod":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_debitmethod));
                // project_project0 to project_project2 select three int? columns numbered from 0,
                // whereas the custom fields start at 1.
                case "project_project0":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_project0));
                case "project_project1":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_project1));
                case "project_project2":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_project2));
                // project_start reads time_start as a nullable DateTime, so the predicate
                // CreateExpression builds works against that type.
                case "project_start":
                    return query.CreateExpression((Expression<Func<project, DateTime?>>)((x) => x.time_start));
                case "project_end":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.time_end));
                // project_workingsite and project_assigner select plain string columns named after
                // the key with str_ in place of project_.
                case "project_workingsite":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_workingsite));
                case "project_assigner":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_assigner));
                // The office and company keys select int? columns, so filters on them compare
                // numbers, not names.
                case "project_office":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_office));
                case "project_company":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_company));
                // project_modified selects time_modified as DateTime?, the same type as
                // project_created at the end of the switch.
                case "project_modified":
                    return query.CreateExpression((Expression<Func<project, DateTime?>>)((x) => x.time_modified));
                // project_manager is another int? column, so it compares numbers like office and
                // company do.
                case "project_manager":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_manager));
                case "project_city":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_city));
                case "project_pricelist":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_pricelist));
                // The four invoice keys keep their underscore-separated parts in the column name.
                // For example, project_invoice_postcode selects str_invoice_postcode. All four are
                // strings.
                case "project_invoice_address1":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_invoice_address1));
                case "project_invoice_address2":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_invoice_address2));
                case "project_invoice_postcode":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_invoice_postcode));
                case "project_invoice_city":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_invoice_city));
                // project_status1 onward select time_ columns typed DateTime?, not the int? used
                // by project_status above.
                case "project_status1":
                    return query.CreateExpression((Expression<Func<project, DateTime?>>)((x) => x.time_status1));
                case "project_status2":
                    return query.CreateExpression((Expression<Func<project, DateTime?>>)((x) => x.time_status2));
                case "project_status4":
                    return query.CreateExpression((Expression<Func<project, DateTime?>>)((x) => x.time_status4));
                case "project_status5":
                    return query.CreateExpression((Expression<Func<project, DateTime?>>)((x) => x.time_status5));
                case "project_status6":
                    return query.CreateExpression((Expression<Func<project, DateTime?>>)((x) => x.time_status6));
                // The buyer name, phone and email keys, together with notes and invoicemarking,
                // are all string selectors.
                case "project_buyername":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_buyername));
                case "project_buyerphone":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_buyerphone));
                case "project_notes":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_notes));
                case "project_buyeremail":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_buyeremail));
                case "project_invoicemarking":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_invoicemarking));
                // The only int? selector in this stretch of string keys.
                case "project_reopenedbysupplierinvoice":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_reopenedbysupplierinvoice));
                case "project_invoice_email":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_invoice_email));
                case "project_corporateno":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_corporateno));
                // Latitude and longitude are the only decimal? selectors in the switch. For
                // example, project_latitude reads dec_latitude, so CreateExpression receives a
                // decimal? property.
                case "project_latitude":
                    return query.CreateExpression((Expression<Func<project, decimal?>>)((x) => x.dec_latitude));
                case "project_longitude":
                    return query.CreateExpression((Expression<Func<project, decimal?>>)((x) => x.dec_longitude));
                case "project_comment":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_comment));
                // project_price selects an int? column, so price filters work with whole numbers.
                case "project_price":
                    return query.CreateExpression((Expression<Func<project, int?>>)((x) => x.int_price));
                // project_no selects a string column, so CreateExpression receives a string
                // property even when the stored values look numeric.
                case "project_no":
                    return query.CreateExpression((Expression<Func<project, string>>)((x) => x.str_no));
                // This is the last mapped key; anything unmatched by this point falls out of the
                // switch.
                case "project_created":
                    return query.CreateExpression((Expression<Func<project, DateTime?>>)((x) => x.time_created));
            }
            // Reached for every unmapped or null key. A filter on an unsupported field therefore
            // surfaces as an exception from GetDynamicQuery instead of being dropped from the
            // predicate.
            throw new NotImplementedException("PropertyName");
        }
    }
}
