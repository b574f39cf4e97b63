/*
 * One order from the orders endpoint. It holds nested user, client, contact, project and stage
 * references, custom fields and order rows, and values in both the order currency and the master
 * currency.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Order {
        /// <summary>
        /// MapTo ties the Upsales id to the ExternalReference column.
        /// </summary>
        [MapTo("ExternalReference", true)]
        public int id { get; set; }
        public string description { get; set; }
        /// <summary>
        /// closeDate is nullable while regDate and modDate are not, and date stays an unparsed
        /// string.
        /// </summary>
        public DateTime? closeDate { get; set; }
        public string date { get; set; }
        public string notes { get; set; }
        public User user { get; set; }
        public Client client { get; set; }
        public Contact contact { get; set; }
        public Project project { get; set; }
        public DateTime regDate { get; set; }
        public Stage stage { get; set; }
        public int probability { get; set; }
        public DateTime modDate { get; set; }
        public object clientConnection { get; set; }
        public double currencyRate { get; set; }
        public string currency { get; set; }
        public int locked { get; set; }
        public List<Custom> custom { get; set; }
        public List<OrderRow> orderRow { get; set; }
        public double value { get; set; }
        public double weightedValue { get; set; }
        public double valueInMasterCurrency { get; set; }
        public double weightedValueInMasterCurrency { get; set; }
        public object agreement { get; set; }
        public bool userRemovable { get; set; }
        public bool userEditable { get; set; }
    }
}
