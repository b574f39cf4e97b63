/*
 * Holds one row that SyrerioDbAccessApiClient.GetErrorReport reads from its data view; property
 * names mirror the JSON keys so Newtonsoft binds them without attributes.
 */
using System;

namespace ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess.Models
{
    public class ErrorReport
    {
        /// <summary>
        /// GetErrorReport filters on this column, comparing it with the case id it is given.
        /// </summary>
        public int FE_SQ { get; set; }
        /// <summary>
        /// Value-typed columns such as this one, the int sequence columns and FE_DOLD_FOR_HG cannot
        /// hold null, so a JSON null in any of them makes deserialization throw instead of
        /// returning a row.
        /// </summary>
        public DateTime FE_TIDPUNKT { get; set; }
        /// <summary>
        /// Properties typed object accept any JSON value; Newtonsoft fills them with a primitive or
        /// a JToken, so callers must check the runtime type before converting.
        /// </summary>
        public object FE_INM_AV_ANV { get; set; }
        public object FE_HUVUDNYCKEL { get; set; }
        /// <summary>
        /// String columns stay null when the key is missing or null.
        /// </summary>
        public string FE_IDNR { get; set; }
        public int FE_ARBST_SQ { get; set; }
        public string FE_ANTECKNING { get; set; }
        public object FE_TOTAL_TID { get; set; }
        public object FE_KOSTNAD { get; set; }
        public object FE_SIDH_ATTR { get; set; }
        public int FE_FELT_SQ { get; set; }
        public object FE_ID_DATUM { get; set; }
        public object FE_ID_LOP_NR { get; set; }
        public object FE_ANDRAD_AV { get; set; }
        public object FE_HG_SQ { get; set; }
        public object FE_ATG_DAT { get; set; }
        public object FE_ATG_TID { get; set; }
        public object FE_HGDEB { get; set; }
        public object FE_PRIS_MTRL { get; set; }
        public object FE_AVR_TID { get; set; }
        public int FE_OB_SQ { get; set; }
        public object FE_ATGTIDPUNK { get; set; }
        public object FE_MASS_ARBORD_DATUM { get; set; }
        public object FE_MASS_ARBORD_LOPNR { get; set; }
        public object FE_SISTA { get; set; }
        public object UserPhone { get; set; }
        public object Contact1 { get; set; }
        public object Contact1Phone { get; set; }
        public object Contact2 { get; set; }
        public object Contact2Phone { get; set; }
        public object Heading { get; set; }
        public object FE_CONTACT1_EMAIL { get; set; }
        public object FE_CONTACT2_EMAIL { get; set; }
        public string FE_INT_KOMMENTAR { get; set; }
        public object FE_UTSKRIVNA_RAPPORTER { get; set; }
        public object FE_FA_NR { get; set; }
        public object FE_PERSON_ID { get; set; }
        public object FE_SKAPAD_AV_PERSON_ID { get; set; }
        public object FE_RPT_SQ { get; set; }
        public bool FE_DOLD_FOR_HG { get; set; }
        public object FE_InvoiceDataId { get; set; }
        /// <summary>
        /// Nullable, unlike FE_TIDPUNKT, so a missing or null timestamp deserializes to null here.
        /// </summary>
        public DateTime? FE_LAST_MODIFIED { get; set; }
        public object FE_ANSVARIG_RPT_SQ { get; set; }
        public object FE_PRELIMINAR { get; set; }
        public object FE_PARENT_ID { get; set; }
        public object FE_WARRANTY_ID { get; set; }
        public object FE_VT_CONTRACT_ID { get; set; }
        public object FE_Contact1_ID { get; set; }
        public object FE_Contact1_Type { get; set; }
        public object FE_Contact2_ID { get; set; }
        public object FE_Contact2_Type { get; set; }
        public object PropertyID { get; set; }
    }
}
