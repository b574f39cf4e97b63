/*
 * Entity for a company. It holds names, contact details, payment and tax identifiers, a logo
 * string, a footer text, and accrual settings. A family of export article-number strings sits with
 * these. The row may also have a parent company id and a collection of Salesman entities.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    public class company
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_trashcustomerno { get; set; }
        public System.Nullable<System.DateTime> time_created { get; set; }
        public System.Nullable<System.DateTime> time_modified { get; set; }
        public string str_companyname { get; set; }
        public string str_address1 { get; set; }
        public string str_address2 { get; set; }
        public string str_phone { get; set; }
        public string str_fax { get; set; }
        public string str_web { get; set; }
        public string str_email { get; set; }
        public string str_plusgiro { get; set; }
        public string str_bankgiro { get; set; }
        public string str_corporateidno { get; set; }
        public string str_vatno { get; set; }
        public string str_logo { get; set; }
        /// <summary>
        /// Each str_export_articleno_* holds one article number as text for a separate export case;
        /// each may be null independently.
        /// </summary>
        public string str_export_articleno_aconto { get; set; }
        public string str_export_articleno_fastpris { get; set; }
        public string str_export_articleno_contractor { get; set; }
        public string str_export_articleno_supplierinvoice { get; set; }
        /// <summary>
        /// Nullable parent id; nothing in this class prevents a company from naming itself or
        /// forming a cycle.
        /// </summary>
        public System.Nullable<int> int_parent { get; set; }
        public string str_export_articleno_consumption { get; set; }
        public string str_block_login_message { get; set; }
        public string str_export_articleno_withoutarticleno { get; set; }
        public string str_workorder_footer { get; set; }
        public string str_export_articleno_servicecar { get; set; }
        public string str_accrualaccounts { get; set; }
        public string str_accrual_verification_series { get; set; }

        /// <summary>
        /// Stored as a string rather than a DateTime, so no date format is enforced here.
        /// </summary>
        public string time_terminationdate { get; set; }
        /// <summary>
        /// Initialised to an empty list, so a newly constructed company never has a null
        /// collection; virtual lets Entity Framework proxies lazy-load it when enabled.
        /// </summary>
        public virtual ICollection<Salesman> Salesmen { get; set; } = new List<Salesman>();
        public Nullable<int> int_vehiclesyncflag { get; set; }
        public Nullable<int> int_portaladmin_subdivision { get; set; }
    }
}
