/*
 * Flat row type for a workorder read from Melroro, with a nested project. GetNewWorkorders fills
 * Id, Start, Time, order marking, contact fields, working site, description, project number, city,
 * postcode, Status, CustomText1 and Project from the workorderview columns with matching names.
 */
using System;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class WorkorderDtoResult
    {
        /// <summary>
        /// Taken from workorder.id in the Melroro view.
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// Nullable because time_start is read as DateTime? and may be missing.
        /// </summary>
        public DateTime? Start { get; set; }
        /// <summary>
        /// Holds str_time as stored, as text without parsing.
        /// </summary>
        public string Time { get; set; }
        public string OrderMarking { get; set; }
        public string ContactPerson { get; set; }
        public string ContactPhone { get; set; }
        public string ContactEmail { get; set; }
        public string Workingsite { get; set; }
        public string Description { get; set; }
        public string ProjectNumber { get; set; }
        public string City { get; set; }
        public string Postcode { get; set; }
        /// <summary>
        /// Built from the left-joined project row, project.id plus the project's own custom text,
        /// read through aliased columns so they do not clash with the workorder's id and
        /// str_customtext1.
        /// </summary>
        public ProjectDtoResult? Project { get; set; }
        /// <summary>
        /// The raw int_status value from Melroro, not mapped to the core WorkorderStatus enum here.
        /// </summary>
        public int? Status { get; set; }
        /// <summary>
        /// Numbered integer slots Custom1 to Custom30, all nullable.
        /// </summary>
        public int? Custom1 { get; set; }
        public int? Custom2 { get; set; }
        public int? Custom3 { get; set; }
        public int? Custom4 { get; set; }
        public int? Custom5 { get; set; }
        public int? Custom6 { get; set; }
        public int? Custom7 { get; set; }
        public int? Custom8 { get; set; }
        public int? Custom9 { get; set; }
        public int? Custom10 { get; set; }
        public int? Custom11 { get; set; }
        public int? Custom12 { get; set; }
        public int? Custom13 { get; set; }
        public int? Custom14 { get; set; }
        public int? Custom15 { get; set; }
        public int? Custom16 { get; set; }
        public int? Custom17 { get; set; }
        public int? Custom18 { get; set; }
        public int? Custom19 { get; set; }
        public int? Custom20 { get; set; }
        public int? Custom21 { get; set; }
        public int? Custom22 { get; set; }
        public int? Custom23 { get; set; }
        public int? Custom24 { get; set; }
        public int? Custom25 { get; set; }
        public int? Custom26 { get; set; }
        public int? Custom27 { get; set; }
        public int? Custom28 { get; set; }
        public int? Custom29 { get; set; }
        public int? Custom30 { get; set; }
        /// <summary>
        /// Filled from the workorder's own str_customtext1; the project's field of the same name
        /// goes to Project.CustomText1 instead.
        /// </summary>
        public string? CustomText1 { get; set; }
        public string? CustomText2 { get; set; }
        public string? CustomText3 { get; set; }
        public string? CustomText4 { get; set; }
        public string? CustomText5 { get; set; }
        public string? CustomText6 { get; set; }
        public string? CustomText7 { get; set; }
        public string? CustomText8 { get; set; }
        public string? CustomText9 { get; set; }
        public string? CustomText10 { get; set; }
        public string? CustomText11 { get; set; }
        public string? CustomText12 { get; set; }
        public string? CustomText13 { get; set; }
        public string? CustomText14 { get; set; }
        public string? CustomText15 { get; set; }
        public string? CustomText16 { get; set; }
        public string? CustomText17 { get; set; }
        public string? CustomText18 { get; set; }
        public string? CustomText19 { get; set; }
        public string? CustomText20 { get; set; }
        public string? CustomText21 { get; set; }
        public string? CustomText22 { get; set; }
        public string? CustomText23 { get; set; }
        public string? CustomText24 { get; set; }
        public string? CustomText25 { get; set; }
        public string? CustomText26 { get; set; }
        public string? CustomText27 { get; set; }
        public string? CustomText28 { get; set; }
        public string? CustomText29 { get; set; }
        public string? CustomText30 { get; set; }
    }
}
