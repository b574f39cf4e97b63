/*
 * Maps one fi2order element, the unit of an orders response. Descriptions, classes, values and
 * parent objects sit behind backing fields whose getters create an empty list on first read. Those
 * four therefore never return null, and an absent element yields an empty list. Notes and
 * notifiers are plain auto-properties instead.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class Fi2Order
    {
        /// <summary>
        /// Backing fields for the lazily created lists; each is null until its property getter runs
        /// or a value is assigned.
        /// </summary>
        private List<Fi2OrderDescr> _fi2OrderDescr;
        private List<Fi2OrderClass> _fi2OrderClass;
        private List<Fi2OrderValue> _fi2OrderValue;
        private List<Fi2OrderParentobject> _fi2OrderParentobject;

        [XmlElement(ElementName = "fi2order_note")]
        public List<Fi2OrderNote> Fi2OrderNote { get; set; }
        /// <summary>
        /// Assigning null here is undone on the next read, which stores a fresh empty list.
        /// </summary>
        [XmlElement(ElementName = "fi2order_parentobject")]
        public List<Fi2OrderParentobject> Fi2OrderParentobject { get => _fi2OrderParentobject ?? (_fi2OrderParentobject = new List<Fi2OrderParentobject>()); set => _fi2OrderParentobject = value; }
        [XmlAttribute(AttributeName = "id")]
        public string Id { get; set; }
        [XmlText]
        public string Text { get; set; }
        [XmlElement(ElementName = "fi2order_ids")]
        public Fi2OrderIds Fi2OrderIds { get; set; }
        [XmlElement(ElementName = "fi2order_class")]
        public List<Fi2OrderClass> Fi2OrderClass { get => _fi2OrderClass ?? (_fi2OrderClass = new List<Fi2OrderClass>()); set => _fi2OrderClass = value; }
        [XmlElement(ElementName = "fi2order_value")]
        public List<Fi2OrderValue> Fi2OrderValue { get => _fi2OrderValue ?? (_fi2OrderValue = new List<Fi2OrderValue>()); set => _fi2OrderValue = value; }
        [XmlElement(ElementName = "fi2order_notifier")]
        public List<Fi2OrderNotifier> Fi2OrderNotifier { get; set; }
        [XmlElement(ElementName = "fi2order_contractor")]
        public Fi2OrderContractor Fi2OrderContractor { get; set; }
        [XmlElement(ElementName = "fi2order_buyer")]
        public Fi2OrderBuyer Fi2OrderBuyer { get; set; }
        [XmlElement(ElementName = "fi2order_descr")]
        public List<Fi2OrderDescr> Fi2OrderDescr { get => _fi2OrderDescr ?? (_fi2OrderDescr = new List<Fi2OrderDescr>()); set => _fi2OrderDescr = value; }
        /// <summary>
        /// A DateTime, so the element text must be in XML date-time form or deserialization fails;
        /// when the element is absent the value stays default(DateTime).
        /// </summary>
        [XmlElement(ElementName = "fi2order_registrationdate")]
        public DateTime Fi2OrderRegistrationdate { get; set; }
    }
}
