/*
 * Root object for an fi2errand document, read and written with XmlSerializer. Compared with
 * Fi2Case it adds case classes and an actual end date. It also holds a single notifier rather than
 * a list, a list of categories with int codes, and an int id.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2errand", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class Fi2Errand
    {
        [XmlElement(ElementName = "fi2case_ids")]
        public Fi2CaseIds Fi2CaseIds { get; set; }

        [XmlElement(ElementName = "fi2case_class")]
        public List<Fi2CaseClass> Fi2CaseClass { get; set; }

        [XmlElement(ElementName = "fi2case_value")]
        public List<Fi2CaseValue> Fi2CaseValue { get; set; }

        [XmlElement(ElementName = "fi2case_descr")]
        public List<Fi2CaseDescr> Fi2CaseDescr { get; set; }

        [XmlElement(ElementName = "fi2case_notifier")]
        public Fi2CaseNotifier Fi2CaseNotifier { get; set; }

        /// <summary>
        /// Both dates here are non-nullable DateTime, so a missing element leaves
        /// default(DateTime).
        /// </summary>
        [XmlElement(ElementName = "fi2case_registrationdate")]
        public DateTime Fi2CaseRegistrationdate { get; set; }

        [XmlElement(ElementName = "fi2case_category")]
        public List<Fi2CaseCategory> Fi2CaseCategory { get; set; }

        [XmlElement(ElementName = "fi2case_status")]
        public Fi2CaseStatus Fi2CaseStatus { get; set; }

        [XmlElement(ElementName = "fi2case_actualenddate")]
        public DateTime Fi2CaseActualenddate { get; set; }

        private List<Fi2CaseParentobject> _fi2CaseParentobject;

        [XmlElement(ElementName = "fi2case_parentobject")]
        public List<Fi2CaseParentobject> Fi2CaseParentobject
        {
            // Created on first read, so reading never returns null and callers can Add directly.
            get => _fi2CaseParentobject ?? (_fi2CaseParentobject = new List<Fi2CaseParentobject>());
            set => _fi2CaseParentobject = value;
        }

        /// <summary>
        /// Read as an int, so an empty or non-numeric id attribute makes deserialization fail.
        /// </summary>
        [XmlAttribute(AttributeName = "id")]
        public int Id { get; set; }

        [XmlText]
        public string Text { get; set; }
    }
}
