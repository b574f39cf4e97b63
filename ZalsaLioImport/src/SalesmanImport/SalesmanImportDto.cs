/*
 * Exposes one imported salesman record as typed fields and as lookup queries, all read through the
 * single IModelValueMappingProvider given to the constructor. Each field property asks the
 * provider for the value stored under a fixed key. Each query property describes a lookup with
 * MappedDynamicQueryMeta and turns it into equality queries through GetMappedDynamicQuery. Nothing
 * is cached, so every property read goes back to the provider and reflects what it returns at that
 * moment.
 */
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping;
using ZalsaLio.Core.Types.DynamicQuery;
using ZalsaLio.Core.Types.ModelValueMapping;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Import.SalesmanImport
{
    /// <summary>
    /// The import service creates one instance per Import call from the provider it builds for that
    /// salesman, so an instance answers only for that record.
    /// </summary>
    public class SalesmanImportDto : ISalesmanImportDto
    {
        /// <summary>
        /// Builds the lookup for one meta in two parts. First, the provider's GetMappedDynamicQuery
        /// receives the mapped and default property names, and each item it returns becomes the
        /// first argument of an equality DynamicQuery against the record's string value of the
        /// mapped property. Second, each required property becomes an equality query against its
        /// own mapped value. Union joins the two parts, dropping repeats only as far as
        /// DynamicQuery equality decides. Example: with salesman_id mapped to "17" and company "3",
        /// every provider item is paired with "17", and one more query compares salesman_company
        /// with "3".
        /// </summary>
        private IEnumerable<IDynamicQuery> GetMappedDynamicQuery(MappedDynamicQueryMeta meta)
        {
            return _mappingProvider
                .GetMappedDynamicQuery(meta.MappedPropery, meta.DefaultProperty)
                .Select(findByPropertName =>
                    new DynamicQuery(findByPropertName, GetMappedValue<string>(meta.MappedPropery).GetValueOrDefault(string.Empty), DynamicQueryOperator.Equal))
                .ToList().Cast<IDynamicQuery>().Union(
                    meta.RequierdProperties.Select(metaRequierdProperty =>
                        new DynamicQuery(metaRequierdProperty, GetMappedValue<string>(metaRequierdProperty).GetValueOrDefault(string.Empty), DynamicQueryOperator.Equal)
                    )
            );
        }

        /// <summary>
        /// Each read builds a new meta and a new sequence; the supervisor value is the lookup
        /// value, and an equality query on salesman_company is added.
        /// </summary>
        public IEnumerable<IDynamicQuery> SupervisorQuery
        {
            get
            {
                return GetMappedDynamicQuery(MappedDynamicQueryMeta.Create(meta =>
                {
                    meta.SetMappedPropery("salesman_supervisor")
                        .SetDefaultProperty("salesman_supervisor")
                        .AddRequierdPropery("salesman_company");
                }));
            }
        }

        /// <summary>
        /// Both salesman_id as the mapped property and salesman_employeenumber as the default go to
        /// the provider, and salesman_company is added as a required equality query.
        /// </summary>
        public IEnumerable<IDynamicQuery> SalesmanQuery
        {
            get
            {
                return GetMappedDynamicQuery(MappedDynamicQueryMeta.Create(meta =>
                {
                    meta.SetMappedPropery("salesman_id")
                        .SetDefaultProperty("salesman_employeenumber")
                        .AddRequierdPropery("salesman_company");
                }));
            }
        }

        /// <summary>
        /// With no required property, this lookup holds only the queries the provider returns for
        /// salesman_office with office_name as the default.
        /// </summary>
        public IEnumerable<IDynamicQuery> OfficeQuery
        {
            get
            {
                return GetMappedDynamicQuery(MappedDynamicQueryMeta.Create(meta =>
                {
                    meta.SetMappedPropery("salesman_office")
                        .SetDefaultProperty("office_name");
                }));
            }
        }

        /// <summary>
        /// Turns text into a nullable int. "42" and " 42 " give 42, while null, "", "  ", "abc",
        /// "4.2" and "99999999999", which is outside the int range, give null, because TryParse
        /// reports failure instead of throwing.
        /// </summary>
        private static int? ToInt(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return null;
            }

            return int.TryParse(value, out var result) ? result : (int?)null;
        }

        /// <summary>
        /// Reads the default value the provider holds for salesman_office and converts it with
        /// ToInt, so a blank or non-numeric default becomes null.
        /// </summary>
        public int? OfficeQueryDefaultValue => ToInt(_mappingProvider.GetMappedDynamicQueryDefaultValue("salesman_office"));

        /// <summary>
        /// Each field returns what the provider yields for its fixed key, looked up again on every
        /// read; the key string, not the property name, picks the mapping, and the type argument
        /// sets the field's value type.
        /// </summary>
        public IModelValueMappingField<int?> CompanyId => GetMappedValue<int?>("salesman_company");
        public IModelValueMappingField<string> Name => GetMappedValue<string>("salesman_name");
        public IModelValueMappingField<string> EmployeeNumber => GetMappedValue<string>("salesman_employeenumber");
        public IModelValueMappingField<string> Phone => GetMappedValue<string>("salesman_phone");
        public IModelValueMappingField<string> Email => GetMappedValue<string>("salesman_email");
        public IModelValueMappingField<string> Username => GetMappedValue<string>("salesman_username");
        public IModelValueMappingField<string> Mobile => GetMappedValue<string>("salesman_mobile");
        public IModelValueMappingField<int?> Group => GetMappedValue<int?>("salesman_group");
        public IModelValueMappingField<int?> SalaryType => GetMappedValue<int?>("salesman_salarytype");
        public IModelValueMappingField<int?> Category => GetMappedValue<int?>("salesman_category");
        public IModelValueMappingField<int?> Deleted => GetMappedValue<int?>("salesman_deleted");
        public IModelValueMappingField<string> Address => GetMappedValue<string>("salesman_address1");
        public IModelValueMappingField<string> PostalCode => GetMappedValue<string>("salesman_postcode");
        public IModelValueMappingField<string> City => GetMappedValue<string>("salesman_city");
        /// <summary>
        /// Thirty numeric custom fields, keyed salesman_custom1 to salesman_custom30.
        /// </summary>
        public IModelValueMappingField<int?> Custom1 => GetMappedValue<int?>("salesman_custom1");
        public IModelValueMappingField<int?> Custom2 => GetMappedValue<int?>("salesman_custom2");
        public IModelValueMappingField<int?> Custom3 => GetMappedValue<int?>("salesman_custom3");
        public IModelValueMappingField<int?> Custom4 => GetMappedValue<int?>("salesman_custom4");
        public IModelValueMappingField<int?> Custom5 => GetMappedValue<int?>("salesman_custom5");
        public IModelValueMappingField<int?> Custom6 => GetMappedValue<int?>("salesman_custom6");
        public IModelValueMappingField<int?> Custom7 => GetMappedValue<int?>("salesman_custom7");
        public IModelValueMappingField<int?> Custom8 => GetMappedValue<int?>("salesman_custom8");
        public IModelValueMappingField<int?> Custom9 => GetMappedValue<int?>("salesman_custom9");
        public IModelValueMappingField<int?> Custom10 => GetMappedValue<int?>("salesman_custom10");
        public IModelValueMappingField<int?> Custom11 => GetMappedValue<int?>("salesman_custom11");
        public IModelValueMappingField<int?> Custom12 => GetMappedValue<int?>("salesman_custom12");
        public IModelValueMappingField<int?> Custom13 => GetMappedValue<int?>("salesman_custom13");
        public IModelValueMappingField<int?> Custom14 => GetMappedValue<int?>("salesman_custom14");
        public IModelValueMappingField<int?> Custom15 => GetMappedValue<int?>("salesman_custom15");
        public IModelValueMappingField<int?> Custom16 => GetMappedValue<int?>("salesman_custom16");
        public IModelValueMappingField<int?> Custom17 => GetMappedValue<int?>("salesman_custom17");
        public IModelValueMappingField<int?> Custom18 => GetMappedValue<int?>("salesman_custom18");
        public IModelValueMappingField<int?> Custom19 => GetMappedValue<int?>("salesman_custom19");
        public IModelValueMappingField<int?> Custom20 => GetMappedValue<int?>("salesman_custom20");
        public IModelValueMappingField<int?> Custom21 => GetMappedValue<int?>("salesman_custom21");
        public IModelValueMappingField<int?> Custom22 => GetMappedValue<int?>("salesman_custom22");
        public IModelValueMappingField<int?> Custom23 => GetMappedValue<int?>("salesman_custom23");
        public IModelValueMappingField<int?> Custom24 => GetMappedValue<int?>("salesman_custom24");
        public IModelValueMappingField<int?> Custom25 => GetMappedValue<int?>("salesman_custom25");
        public IModelValueMappingField<int?> Custom26 => GetMappedValue<int?>("salesman_custom26");
        public IModelValueMappingField<int?> Custom27 => GetMappedValue<int?>("salesman_custom27");
        public IModelValueMappingField<int?> Custom28 => GetMappedValue<int?>("salesman_custom28");
        public IModelValueMappingField<int?> Custom29 => GetMappedValue<int?>("salesman_custom29");
        public IModelValueMappingField<int?> Custom30 => GetMappedValue<int?>("salesman_custom30");
        /// <summary>
        /// Thirty text custom fields, keyed salesman_customtext1 to salesman_customtext30.
        /// </summary>
        public IModelValueMappingField<string> CustomText1 => GetMappedValue<string>("salesman_customtext1");
        public IModelValueMappingField<string> CustomText2 => GetMappedValue<string>("salesman_customtext2");
        public IModelValueMappingField<string> CustomText3 => GetMappedValue<string>("salesman_customtext3");
        public IModelValueMappingField<string> CustomText4 => GetMappedValue<string>("salesman_customtext4");
        public IModelValueMappingField<string> CustomText5 => GetMappedValue<string>("salesman_customtext5");
        public IModelValueMappingField<string> CustomText6 => GetMappedValue<string>("salesman_customtext6");
        public IModelValueMappingField<string> CustomText7 => GetMappedValue<string>("salesman_customtext7");
        public IModelValueMappingField<string> CustomText8 => GetMappedValue<string>("salesman_customtext8");
        public IModelValueMappingField<string> CustomText9 => GetMappedValue<string>("salesman_customtext9");
        public IModelValueMappingField<string> CustomText10 => GetMappedValue<string>("salesman_customtext10");
        public IModelValueMappingField<string> CustomText11 => GetMappedValue<string>("salesman_customtext11");
        public IModelValueMappingField<string> CustomText12 => GetMappedValue<string>("salesman_customtext12");
        public IModelValueMappingField<string> CustomText13 => GetMappedValue<string>("salesman_customtext13");
        public IModelValueMappingField<string> CustomText14 => GetMappedValue<string>("salesman_customtext14");
        public IModelValueMappingField<string> CustomText15 => GetMappedValue<string>("salesman_customtext15");
        public IModelValueMappingField<string> CustomText16 => GetMappedValue<string>("salesman_customtext16");
        public IModelValueMappingField<string> CustomText17 => GetMappedValue<string>("salesman_customtext17");
        public IModelValueMappingField<string> CustomText18 => GetMappedValue<string>("salesman_customtext18");
        public IModelValueMappingField<string> CustomText19 => GetMappedValue<string>("salesman_customtext19");
        public IModelValueMappingField<string> CustomText20 => GetMappedValue<string>("salesman_customtext20");
        public IModelValueMappingField<string> CustomText21 => GetMappedValue<string>("salesman_customtext21");
        public IModelValueMappingField<string> CustomText22 => GetMappedValue<string>("salesman_customtext22");
        public IModelValueMappingField<string> CustomText23 => GetMappedValue<string>("salesman_customtext23");
        public IModelValueMappingField<string> CustomText24 => GetMappedValue<string>("salesman_customtext24");
        public IModelValueMappingField<string> CustomText25 => GetMappedValue<string>("salesman_customtext25");
        public IModelValueMappingField<string> CustomText26 => GetMappedValue<string>("salesman_customtext26");
        public IModelValueMappingField<string> CustomText27 => GetMappedValue<string>("salesman_customtext27");
        public IModelValueMappingField<string> CustomText28 => GetMappedValue<string>("salesman_customtext28");
        public IModelValueMappingField<string> CustomText29 => GetMappedValue<string>("salesman_customtext29");
        public IModelValueMappingField<string> CustomText30 => GetMappedValue<string>("salesman_customtext30");
        /// <summary>
        /// Office reads salesman_office as int? here, while OfficeQuery reads the same key as a
        /// string for its lookup values.
        /// </summary>
        public IModelValueMappingField<int?> Office => GetMappedValue<int?>("salesman_office");
        public IModelValueMappingField<int?> Status => GetMappedValue<int?>("salesman_status");
        public IModelValueMappingField<string> Badge => GetMappedValue<string>("salesman_badge");
        public IModelValueMappingField<string> Position => GetMappedValue<string>("salesman_position");
        public IModelValueMappingField<string> OauthIdentity => GetMappedValue<string>("salesman_oauthidentity");
        /// <summary>
        /// Uses the same key as SupervisorQuery's mapped property, so both read the same mapped
        /// value.
        /// </summary>
        public IModelValueMappingField<string> Supervisor => GetMappedValue<string>("salesman_supervisor");
        public IModelValueMappingField<string> QuickLoginHash => GetMappedValue<string>("salesman_quickloginhash");
        public IModelValueMappingField<string> ExternalId => GetMappedValue<string>("salesman_external_id");
        public IModelValueMappingField<string> ExternalSystem => GetMappedValue<string>("salesman_external_system");

        /// <summary>
        /// Every per-key value read in this class goes through this helper, which forwards to the
        /// provider unchanged.
        /// </summary>
        private IModelValueMappingField<T> GetMappedValue<T>(string property)
        {
            return _mappingProvider.GetMappedValue<T>(property);
        }

        /// <summary>
        /// Set once by the constructor and never reassigned; it is the class's only state.
        /// </summary>
        private readonly IModelValueMappingProvider _mappingProvider;

        /// <summary>
        /// The provider is stored without a null check, so a null argument fails with a
        /// NullReferenceException only when a property is first read.
        /// </summary>
        public SalesmanImportDto(IModelValueMappingProvider mappingProvider)
        {
            _mappingProvider = mappingProvider;
        }
    }
}
