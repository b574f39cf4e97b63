/*
 * Adapts one exported work order, an IExportWorkorderDtoResult, to the IWorkorderModelResult
 * interface. Every property is a read-only pass-through: nothing is copied at construction, so
 * each read goes to the wrapped object and reflects its current values. Besides the identity,
 * status and date fields it forwards thirty nullable integer custom fields and thirty string
 * custom text fields, matched one to one by name and number. An instance can be handed to
 * ExportAsModelResult<T> as its order, whose WorkorderId then comes from Id here.
 */
using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Services.Workorder
{
    public class ExternalWorkorderModelResult : IWorkorderModelResult
    {
        /// <summary>
        /// The source of every property; the constructor stores it without a null check, so if it
        /// is null any property read throws NullReferenceException.
        /// </summary>
        private readonly IExportWorkorderDtoResult _workorderDtoResult;

        /// <summary>
        /// Id is the one non-nullable identity value here, and it is what
        /// ExportAsModelResult&lt;T&gt; exposes as WorkorderId.
        /// </summary>
        public int Id { get { return _workorderDtoResult.Id; } }
        public string ExternalReference { get { return _workorderDtoResult.ExternalReference; } }
        public string ExternalSystem { get { return _workorderDtoResult.ExternalSystem; } }
        public DateTime? Modified { get { return _workorderDtoResult.Modified; } }
        /// <summary>
        /// Status is nullable here, whereas ExternalReferenceModelResult and
        /// ExternalWorkorderUpdatesModelResult expose a non-nullable WorkorderStatus.
        /// </summary>
        public WorkorderStatus? Status { get { return _workorderDtoResult.Status; } }
        public int? Company { get { return _workorderDtoResult.Company; } }
        /// <summary>
        /// Nullable like Modified; a null from the wrapped object passes through unchanged.
        /// </summary>
        public DateTime? ChangedToCompleted { get { return _workorderDtoResult.ChangedToCompleted; } }
        /// <summary>
        /// Custom1 through Custom30 each forward the field with the same number, so Custom7 here
        /// returns Custom7 of the wrapped object; since all thirty share the type int?, a wrong
        /// number in any getter would still build and would return another field.
        /// </summary>
        public int? Custom1 { get { return _workorderDtoResult.Custom1; } }
        public int? Custom2 { get { return _workorderDtoResult.Custom2; } }
        public int? Custom3 { get { return _workorderDtoResult.Custom3; } }
        public int? Custom4 { get { return _workorderDtoResult.Custom4; } }
        public int? Custom5 { get { return _workorderDtoResult.Custom5; } }
        public int? Custom6 { get { return _workorderDtoResult.Custom6; } }
        public int? Custom7 { get { return _workorderDtoResult.Custom7; } }
        public int? Custom8 { get { return _workorderDtoResult.Custom8; } }
        public int? Custom9 { get { return _workorderDtoResult.Custom9; } }
        public int? Custom10 { get { return _workorderDtoResult.Custom10; } }
        public int? Custom11 { get { return _workorderDtoResult.Custom11; } }
        public int? Custom12 { get { return _workorderDtoResult.Custom12; } }
        public int? Custom13 { get { return _workorderDtoResult.Custom13; } }
        public int? Custom14 { get { return _workorderDtoResult.Custom14; } }
        public int? Custom15 { get { return _workorderDtoResult.Custom15; } }
        public int? Custom16 { get { return _workorderDtoResult.Custom16; } }
        public int? Custom17 { get { return _workorderDtoResult.Custom17; } }
        public int? Custom18 { get { return _workorderDtoResult.Custom18; } }
        public int? Custom19 { get { return _workorderDtoResult.Custom19; } }
        public int? Custom20 { get { return _workorderDtoResult.Custom20; } }
        public int? Custom21 { get { return _workorderDtoResult.Custom21; } }
        public int? Custom22 { get { return _workorderDtoResult.Custom22; } }
        public int? Custom23 { get { return _workorderDtoResult.Custom23; } }
        public int? Custom24 { get { return _workorderDtoResult.Custom24; } }
        public int? Custom25 { get { return _workorderDtoResult.Custom25; } }
        public int? Custom26 { get { return _workorderDtoResult.Custom26; } }
        public int? Custom27 { get { return _workorderDtoResult.Custom27; } }
        public int? Custom28 { get { return _workorderDtoResult.Custom28; } }
        public int? Custom29 { get { return _workorderDtoResult.Custom29; } }
        public int? Custom30 { get { return _workorderDtoResult.Custom30; } }
        /// <summary>
        /// CustomText1 through CustomText30 follow the same one-to-one numbering for string fields,
        /// and a null value passes through as null.
        /// </summary>
        public string CustomText1 { get { return _workorderDtoResult.CustomText1; } }
        public string CustomText2 { get { return _workorderDtoResult.CustomText2; } }
        public string CustomText3 { get { return _workorderDtoResult.CustomText3; } }
        public string CustomText4 { get { return _workorderDtoResult.CustomText4; } }
        public string CustomText5 { get { return _workorderDtoResult.CustomText5; } }
        public string CustomText6 { get { return _workorderDtoResult.CustomText6; } }
        public string CustomText7 { get { return _workorderDtoResult.CustomText7; } }
        public string CustomText8 { get { return _workorderDtoResult.CustomText8; } }
        public string CustomText9 { get { return _workorderDtoResult.CustomText9; } }
        public string CustomText10 { get { return _workorderDtoResult.CustomText10; } }
        public string CustomText11 { get { return _workorderDtoResult.CustomText11; } }
        public string CustomText12 { get { return _workorderDtoResult.CustomText12; } }
        public string CustomText13 { get { return _workorderDtoResult.CustomText13; } }
        public string CustomText14 { get { return _workorderDtoResult.CustomText14; } }
        public string CustomText15 { get { return _workorderDtoResult.CustomText15; } }
        public string CustomText16 { get { return _workorderDtoResult.CustomText16; } }
        public string CustomText17 { get { return _workorderDtoResult.CustomText17; } }
        public string CustomText18 { get { return _workorderDtoResult.CustomText18; } }
        public string CustomText19 { get { return _workorderDtoResult.CustomText19; } }
        public string CustomText20 { get { return _workorderDtoResult.CustomText20; } }
        public string CustomText21 { get { return _workorderDtoResult.CustomText21; } }
        public string CustomText22 { get { return _workorderDtoResult.CustomText22; } }
        public string CustomText23 { get { return _workorderDtoResult.CustomText23; } }
        public string CustomText24 { get { return _workorderDtoResult.CustomText24; } }
        public string CustomText25 { get { return _workorderDtoResult.CustomText25; } }
        public string CustomText26 { get { return _workorderDtoResult.CustomText26; } }
        public string CustomText27 { get { return _workorderDtoResult.CustomText27; } }
        public string CustomText28 { get { return _workorderDtoResult.CustomText28; } }
        public string CustomText29 { get { return _workorderDtoResult.CustomText29; } }
        public string CustomText30 { get { return _workorderDtoResult.CustomText30; } }
        /// <summary>
        /// Forwarded like the custom text fields, so it may be null whenever the wrapped object
        /// holds no comment.
        /// </summary>
        public string Comment { get { return _workorderDtoResult.Comment; } }

        /// <summary>
        /// The field is readonly, so the wrapped export result stays the same for the lifetime of
        /// the instance.
        /// </summary>
        public ExternalWorkorderModelResult(IExportWorkorderDtoResult workorderDtoResult)
        {
            _workorderDtoResult = workorderDtoResult;
        }
    }
}
