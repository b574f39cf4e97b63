/*
 * One product from the products endpoint; Import.Article fetches these with active=1 and compares
 * them with stored imported_article rows.
 */
using System.Collections.Generic;
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Product {
        #region Properties

        /// <summary>
        /// id maps to the str_no column and name to str_name; no other property here carries a
        /// MapTo attribute.
        /// </summary>
        [MapTo("str_no", true)]
        public int id { get; set; }

        [MapTo("str_name", false)]
        public string name { get; set; }

        public double listPrice { get; set; }
        public int active { get; set; }
        public Category category { get; set; }
        public int sortId { get; set; }
        public int isMultiCurrency { get; set; }
        public List<Custom> custom { get; set; }
        public List<Role> roles { get; set; }
        public List<Currency> currencies { get; set; }

        #endregion
    }
}
