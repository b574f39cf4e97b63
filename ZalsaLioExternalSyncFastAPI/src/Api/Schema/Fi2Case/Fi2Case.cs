/*
 * Root object for an fi2case document, read and written with XmlSerializer, gathering ids, values,
 * descriptions, notifiers, category, status, parent links and documents. C# resolves a type name
 * to a class in the enclosing namespace before an imported one. So Fi2CaseIds, Fi2CaseDescr,
 * Fi2CaseCategory, Fi2CaseStatus and Fi2CaseNotifier here mean this namespace's classes, not the
 * same-named ones in Fi2Errand.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "fi2case", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class Fi2Case
    {
        [XmlElement(ElementName = "fi2case_ids")]
        public Fi2CaseIds Fi2CaseIds { get; set; }

        [XmlElement(ElementName = "fi2case_value")]
        public List<Fi2CaseValue> Fi2CaseValue { get; set; }

        [XmlElement(ElementName = "fi2case_descr")]
        public List<Fi2CaseDescr> Fi2CaseDescr { get; set; }

        [XmlElement(ElementName = "fi2case_notifier")]
        public List<Fi2CaseNotifier> Fi2CaseNotifier { get; set; }

        /// <summary>
        /// A non-nullable DateTime: when the element is missing it stays at default(DateTime)
        /// rather than null.
        /// </summary>
        [XmlElement(ElementName = "fi2case_registrationdate")]
        public DateTime Fi2CaseRegistrationdate { get; set; }

        [XmlElement(ElementName = "fi2case_registrar")]
        public string Fi2CaseRegistrar { get; set; }

        [XmlElement(ElementName = "fi2case_category")]
        public Fi2CaseCategory Fi2CaseCategory { get; set; }

        [XmlElement(ElementName = "fi2case_status")]
        public Fi2CaseStatus Fi2CaseStatus { get; set; }

        private List<Fi2CaseParentobject> _fi2CaseParentobject;

        [XmlElement(ElementName = "fi2case_parentobject")]
        public List<Fi2CaseParentobject> Fi2CaseParentobject
        {
            // The list is created on first read, so reading never gives null and callers can Add
            // or iterate straight away; assigning null makes the next read create a fresh empty
            // list.
            get => _fi2CaseParentobject ?? (_fi2CaseParentobject = new List<Fi2CaseParentobject>());
            set => _fi2CaseParentobject = value;
        }

        [XmlAttribute(AttributeName = "id")]
        public string Id { get; set; }

        [XmlText]
        public string Text { get; set; }

        [XmlElement(ElementName = "fi2case_documents")]
        public Fi2CaseDocuments Fi2CaseDocuments { get; set; }
    }
}
