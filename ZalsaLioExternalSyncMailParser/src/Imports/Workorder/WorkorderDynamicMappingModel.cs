/*
 * Adapts a workorder parsed from a mail to the generic dynamic-mapping import contract. The
 * wrapper holds the parsed MailWorkorderModel, an import configuration and the numeric mail id
 * given at construction. Company and default project are read through the configuration on each
 * access, while the external reference is fixed once from the mail id. DefaultMappings pairs
 * import field keys with selector functions over the model, so values are only pulled from a model
 * when a consumer invokes those selectors. The external system name, the specification key and the
 * update flag are constants that do not depend on the model or the configuration.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;

namespace ZalsaLio.ExternalSync.MailParser.Imports.Workorder
{
    /// <summary>
    /// Implements the mapping interface for MailWorkorderModel, so every selector in
    /// DefaultMappings receives a MailWorkorderModel. No property has a setter, so the wrapper's
    /// state is fixed once the constructor returns.
    /// </summary>
    public class WorkorderDynamicMappingModel : IWorkorderDynamicMappingModel<MailWorkorderModel>
    {
        #region fields
        /// <summary>
        /// Used only to forward CompanyId and DefaultProject. The reference is never reassigned
        /// after construction, but because those properties read through it on each access, any
        /// values that change inside the config object show up here.
        /// </summary>
        private readonly IWorkorderImportConfig _config;
        #endregion
        #region warpper-props
        /// <summary>
        /// The parsed mail data exactly as passed in. The DefaultMappings selectors take their
        /// model as a parameter rather than reading this property, so they can be applied to any
        /// MailWorkorderModel instance.
        /// </summary>
        public MailWorkorderModel Model {get;}  

        /// <summary>
        /// Fixed source-system label for this wrapper. It is separate from the model's own
        /// ExternalSystem value, which the workorder_externalsystem mapping reads.
        /// </summary>
        public string ExternalSystem => "Mailimport";
        /// <summary>
        /// Builds a new array of new mapping objects on every read. A caller that enumerates the
        /// property twice therefore gets distinct instances with identical keys and selectors.
        /// Building the array does not touch the model, because each lambda runs only when the
        /// consumer invokes it.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<MailWorkorderModel>> DefaultMappings { get {
                // The workorder_time_start selector ignores its argument and returns DateTime.Now,
                // the local time at the moment of evaluation, so two evaluations give different
                // timestamps. Every other selector returns the matching property of the model it
                // is given, with no conversion or null handling, so a null property value passes
                // through as null.
                return new[]
                {
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_time_start", x=> DateTime.Now),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_str_project", x=> x.ProjectNumber),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_contactperson", x=> x.ContactPerson),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_contactphone", x=> x.ContactPhone),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_contactemail", x=> x.ContactEmail),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_description", x=> x.Description),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_comment", x=> x.Comment),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_invoicemarkingseparate", x=> x.InvoiceMarkingSeparate),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_workingsite", x=> x.Workingsite),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_city", x=> x.City),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_start", x=> x.Start),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_time", x=> x.Time),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_salesman", x=> x.Salesman),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_manager", x=> x.Manager),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom1", x=> x.Custom1),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom2", x=> x.Custom2),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom3", x=> x.Custom3),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom4", x=> x.Custom4),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom5", x=> x.Custom5),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom6", x=> x.Custom6),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom7", x=> x.Custom7),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom8", x=> x.Custom8),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom9", x=> x.Custom9),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom10", x=> x.Custom10),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom12", x=> x.Custom12),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom13", x=> x.Custom13),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom14", x=> x.Custom14),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom15", x=> x.Custom15),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom16", x=> x.Custom16),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom17", x=> x.Custom17),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom18", x=> x.Custom18),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom19", x=> x.Custom19),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom20", x=> x.Custom20),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom21", x=> x.Custom21),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom22", x=> x.Custom22),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom23", x=> x.Custom23),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom24", x=> x.Custom24),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom25", x=> x.Custom25),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom26", x=> x.Custom26),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom27", x=> x.Custom27),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom28", x=> x.Custom28),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom29", x=> x.Custom29),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_custom30", x=> x.Custom30),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext1", x=> x.CustomText1),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext2", x=> x.CustomText2),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext3", x=> x.CustomText3),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext4", x=> x.CustomText4),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext5", x=> x.CustomText5),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext6", x=> x.CustomText6),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext7", x=> x.CustomText7),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext8", x=> x.CustomText8),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext9", x=> x.CustomText9),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext10", x=> x.CustomText10),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext12", x=> x.CustomText12),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext13", x=> x.CustomText13),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext14", x=> x.CustomText14),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext15", x=> x.CustomText15),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext16", x=> x.CustomText16),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext17", x=> x.CustomText17),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext18", x=> x.CustomText18),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext19", x=> x.CustomText19),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext20", x=> x.CustomText20),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext21", x=> x.CustomText21),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext22", x=> x.CustomText22),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext23", x=> x.CustomText23),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext24", x=> x.CustomText24),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext25", x=> x.CustomText25),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext26", x=> x.CustomText26),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext27", x=> x.CustomText27),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext28", x=> x.CustomText28),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext29", x=> x.CustomText29),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customtext30", x=> x.CustomText30),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_ordertype", x=> x.OrderType),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_debitmethod", x=> x.DebitMethod),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_customernumber", x=> x.CustomerNumber),               
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_status", x=> x.Status),
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_externalsystem", x=> x.ExternalSystem),                    
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_externalreference", x=> x.ExternalReference),                    
                    new DymanicMappingDefaultValue<MailWorkorderModel>("workorder_ordermarking", x=> x.OrderMarking),                    
                };
            } }
        /// <summary>
        /// Names the key of the workorder_externalreference entry in DefaultMappings. That entry's
        /// selector reads the model's ExternalReference, whereas this wrapper's ExternalReference
        /// property is built from the mail id, so the two values can differ.
        /// </summary>
        public string Specification => "workorder_externalreference";
        /// <summary>
        /// Assigned once in the constructor from the mail id, so a mailId of 4711 gives "4711". It
        /// has only a getter, so the value never changes afterwards.
        /// </summary>
        public string ExternalReference { get; }
        /// <summary>
        /// Read from the config on every access, not copied at construction. This makes the config
        /// reference mandatory for any caller that reads this property.
        /// </summary>
        public int CompanyId => _config.CompanyId;
        /// <summary>
        /// Project number from the import configuration. It is separate from the per-mail
        /// ProjectNumber, which the workorder_str_project mapping reads from the model.
        /// </summary>
        public string DefaultProject => _config.ProjectNumber;
        /// <summary>
        /// Constant false reported to the import contract. Nothing in this class varies it by
        /// model, configuration or mail.
        /// </summary>
        public bool AllowUpdate => false; 

        #endregion
        /// <summary>
        /// The arguments are stored without validation. A null config is only dereferenced, and
        /// only then fails, when CompanyId or DefaultProject is read. A null model is handed on
        /// unchanged through the Model property.
        /// </summary>
        public WorkorderDynamicMappingModel(MailWorkorderModel model, IWorkorderImportConfig config, int mailId)
        {
            // Stores the reference that the CompanyId and DefaultProject getters depend on.
            _config = config;
            // Exposes the parsed mail unchanged through the read-only Model property.
            Model = model;
            // Converts the integer mail id to its decimal string once here, so later reads of
            // ExternalReference return this same string.
            ExternalReference = mailId.ToString();
        }
    }
}
