/*
 * Holds a flat snapshot of a work order: id, external reference and system, status, modification
 * time, company, thirty numeric and thirty text custom slots, a completion time and a comment.
 */
using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Infrastructure.Workorder
{
    public class ExportWorkorderDtoResult : IExportWorkorderDtoResult
    {
        /// <summary>
        /// Id is the only non-nullable member, so it reads 0 rather than null when unset.
        /// </summary>
        public int Id { get; set; }

        public string? ExternalReference { get; set; }

        /// <summary>
        /// The nullable status lets an unset status differ from every WorkorderStatus value, unlike
        /// the non-nullable Status on ExternalReferenceDtoResult.
        /// </summary>
        public WorkorderStatus? Status { get; set; }

        public string? ExternalSystem { get; set; }

        /// <summary>
        /// Modified carries whatever DateTime Kind the filling code gives it; nothing here converts
        /// time zones.
        /// </summary>
        public DateTime? Modified { get; set; }

        /// <summary>
        /// Company is a nullable integer, not a name.
        /// </summary>
        public int? Company { get; set; }

        /// <summary>
        /// Custom1 to Custom30 are nullable integer slots. Nothing here gives a slot a meaning, so
        /// the code that fills this object and the code that reads it must agree on one.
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
        /// CustomText1 to CustomText30 are the matching nullable text slots. Null means unset,
        /// which is not the same as an empty string.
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

        /// <summary>
        /// ChangedToCompleted stays null unless it is filled, like every property here except Id.
        /// </summary>
        public DateTime? ChangedToCompleted { get; set; }

        public string? Comment { get; set; }
    }
}
