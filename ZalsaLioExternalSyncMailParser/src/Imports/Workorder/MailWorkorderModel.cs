/*
 * Holds one work order's values as text matched from a mail. The class only carries data: it
 * parses, converts and checks nothing. ImportMailParserWorkorder wraps it, with the config and the
 * mail id, in a WorkorderDynamicMappingModel for the import service.
 */
namespace ZalsaLio.ExternalSync.MailParser.Imports.Workorder
{
    /// <summary>
    /// One work order as parsed from a mail's text; each value is the text matched for its
    /// workorder_* field (see WorkorderDynamicMappingModel).
    /// </summary>
    public class MailWorkorderModel
    {
        /// <summary>
        /// Every property is a string that stays null when the parser sets nothing for it, and
        /// nothing here gives defaults.
        /// </summary>
        public string ProjectNumber { get; set; }
        public string ContactPerson { get; set; }
        public string ContactPhone { get; set; }
        public string ContactEmail { get; set; }
        public string Description { get; set; }
        public string Comment { get; set; }
        public string InvoiceMarkingSeparate { get; set; }
        public string Workingsite { get; set; }
        public string City { get; set; }
        /// <summary>
        /// Start and Time are kept exactly as matched; this class makes no date or time values from
        /// them.
        /// </summary>
        public string Start { get; set; }
        public string Time { get; set; }
        public string Salesman { get; set; }
        public string Manager { get; set; }
        /// <summary>
        /// The numbered Custom properties carry only the text matched for the field of the same
        /// number.
        /// </summary>
        public string Custom1 { get; set; }
        public string Custom2 { get; set; }
        public string Custom3 { get; set; }
        public string Custom4 { get; set; }
        public string Custom5 { get; set; }
        public string Custom6 { get; set; }
        public string Custom7 { get; set; }
        public string Custom8 { get; set; }
        public string Custom9 { get; set; }
        public string Custom10 { get; set; }
        public string Custom12 { get; set; }
        public string Custom13 { get; set; }
        public string Custom14 { get; set; }
        public string Custom15 { get; set; }
        public string Custom16 { get; set; }
        public string Custom17 { get; set; }
        public string Custom18 { get; set; }
        public string Custom19 { get; set; }
        public string Custom20 { get; set; }
        public string Custom21 { get; set; }
        public string Custom22 { get; set; }
        public string Custom23 { get; set; }
        public string Custom24 { get; set; }
        public string Custom25 { get; set; }
        public string Custom26 { get; set; }
        public string Custom27 { get; set; }
        public string Custom28 { get; set; }
        public string Custom29 { get; set; }
        public string Custom30 { get; set; }
        /// <summary>
        /// CustomText properties are numbered in parallel with the Custom ones and likewise hold
        /// raw matched text.
        /// </summary>
        public string CustomText1 { get; set; }
        public string CustomText2 { get; set; }
        public string CustomText3 { get; set; }
        public string CustomText4 { get; set; }
        public string CustomText5 { get; set; }
        public string CustomText6 { get; set; }
        public string CustomText7 { get; set; }
        public string CustomText8 { get; set; }
        public string CustomText9 { get; set; }
        public string CustomText10 { get; set; }
        public string CustomText12 { get; set; }
        public string CustomText13 { get; set; }
        public string CustomText14 { get; set; }
        public string CustomText15 { get; set; }
        public string CustomText16 { get; set; }
        public string CustomText17 { get; set; }
        public string CustomText18 { get; set; }
        public string CustomText19 { get; set; }
        public string CustomText20 { get; set; }
        public string CustomText21 { get; set; }
        public string CustomText22 { get; set; }
        public string CustomText23 { get; set; }
        public string CustomText24 { get; set; }
        public string CustomText25 { get; set; }
        public string CustomText26 { get; set; }
        public string CustomText27 { get; set; }
        public string CustomText28 { get; set; }
        public string CustomText29 { get; set; }
        public string CustomText30 { get; set; }
        /// <summary>
        /// Order type, debit method, customer number and status also arrive as plain text, so the
        /// class enforces no allowed values.
        /// </summary>
        public string OrderType { get; set; }
        public string DebitMethod { get; set; }
        public string CustomerNumber { get; set; }
        public string Status { get; set; }
        /// <summary>
        /// Any external system or reference here comes from the mail text; the mail id reaches the
        /// import separately, through WorkorderDynamicMappingModel.
        /// </summary>
        public string ExternalSystem { get; set; }
        public string ExternalReference { get; set; }
        public string OrderMarking { get; set; }
    }
}
