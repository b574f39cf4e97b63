/*
 * Shape of one account returned by the accounts endpoint, deserialized by Json.NET. id carries a
 * MapTo attribute naming the str_no column, and addresses and custom fields nest as lists.
 */
using System.Collections.Generic;
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Account {
        [MapTo("str_no", true)]
        public int id { get; set; }

        public string name { get; set; }
        public string phone { get; set; }
        public string fax { get; set; }
        public string notes { get; set; }
        public string orgNo { get; set; }
        public bool active { get; set; }
        public List<Custom> custom { get; set; }
        public List<Address> addresses { get; set; }
    }
}
