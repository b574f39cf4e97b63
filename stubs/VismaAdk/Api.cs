// Stand-in for the Visma Administration ADK .NET wrappers (AdkNetWrapper / AdkNet4Wrapper), which
// call the native Windows-only ADK library of Visma Administration and are not to be had here.
// Only the members the project calls. Instead of a Visma company database it keeps records in
// memory per opened company path and database id (the ADK_DB number given to AdkCreateData), so
// open/create/set/add/find/update/get work against that store. Its own rules: a field's type is
// the type of the value it holds (unset fields are strings); AdkAdd numbers an empty field 0 as the
// highest number + 1 and stamps field TimestampField; finds search field 0, or TimestampField
// under SortOnDateStamp; lRc 79 means no (more) records. A run hands it records as files in the
// company folder (the path given to AdkOpen2): <db>.json, a JSON array of records, each an object
// of field number -> value (text, number, true/false), e.g. 0.json [{"0":"1001","1":"Bygg AB"}].
// At each open a new or changed file replaces that database's records, stamped with its time.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace AdkNetWrapper
{
    public class Api
    {
        protected Api() { }

        public struct ADKERROR { public int lRc; }
        public enum ADK_ERROR_TEXT_TYPE { elRc = 0, ERR_TEXT_LANG = 1 }
        public enum ADK_FIELD_TYPE { ADK_STR = 1, ADK_NUM = 2, ADK_DATE = 3, ADK_BOOL = 4 }
        // SortOnGivenNumber is the order the callers also give as 14 for supplier invoices by number.
        public enum ADK_SORT_ORDER { SortOnDateStamp = 1, SortOnGivenNumber = 14 }
        public enum ADK_PERIOD_TYPE { }

        const int BadHandle = 1, NoRecord = 2, BadValue = 3, BadRow = 4, EndOfData = 79, TimestampField = -1;

        class Rec
        {
            public int Db, Sort, Pos = -1;
            public Dictionary<int, object> F = new Dictionary<int, object>();
            public Rec Stored;
            public List<Rec> Table;
            public Rec Copy() => new Rec { Db = Db, F = F.ToDictionary(p => p.Key, p => p.Value is List<Rec> l ? l.Select(r => r.Copy()).ToList() : p.Value) };
        }

        static readonly Dictionary<string, Dictionary<int, List<Rec>>> companies = new Dictionary<string, Dictionary<int, List<Rec>>>(StringComparer.OrdinalIgnoreCase);
        static readonly Dictionary<int, object> handles = new Dictionary<int, object>();
        static readonly Dictionary<string, DateTime> loaded = new Dictionary<string, DateTime>();
        static string open;
        static int lastHandle;

        static ADKERROR E(int rc) => new ADKERROR { lRc = rc };
        static int NewHandle(object o) { handles[++lastHandle] = o; return lastHandle; }
        static Rec R(int h) => handles.TryGetValue(h, out var o) ? o as Rec : null;

        public static ADKERROR AdkOpen2(string apiPath, string companyPath, string user, string password)
        {
            open = companyPath ?? "";
            if (!companies.ContainsKey(open)) companies[open] = new Dictionary<int, List<Rec>>();
            if (Directory.Exists(open))
                foreach (var file in Directory.GetFiles(open, "*.json"))
                {
                    var stamp = File.GetLastWriteTime(file);
                    if (!int.TryParse(Path.GetFileNameWithoutExtension(file), out var db) || loaded.TryGetValue(file, out var t) && t == stamp) continue;
                    loaded[file] = stamp;
                    companies[open][db] = JArray.Parse(File.ReadAllText(file)).OfType<JObject>().Select(o => new Rec
                    {
                        Db = db,
                        F = o.Properties().Where(p => p.Value.Type != JTokenType.Null).ToDictionary(p => int.Parse(p.Name), p => p.Value.Type == JTokenType.Integer || p.Value.Type == JTokenType.Float
                            ? p.Value.ToObject<double>() : p.Value.Type == JTokenType.Boolean ? (object)p.Value.ToObject<bool>() : p.Value.Type == JTokenType.Date ? p.Value.ToObject<DateTime>() : p.Value.ToString())
                    }).Select(r => { if (!r.F.ContainsKey(TimestampField)) r.F[TimestampField] = stamp; return r; }).ToList();
                }
            return E(0);
        }

        /// <summary>
        /// Closing here only clears which company is open: the in-memory records and existing
        /// handles remain, and AdkCreateData returns 0 until the next AdkOpen2. The ADK instead
        /// closes the company database.
        /// </summary>
        public static void AdkClose() => open = null;

        public static int AdkCreateData(int db)
        {
            if (open == null) return 0;
            var tables = companies[open];
            if (!tables.TryGetValue(db, out var t)) tables[db] = t = new List<Rec>();
            return NewHandle(new Rec { Db = db, Table = t });
        }

        public static int AdkCreateDataRow(int db, int count) =>
            NewHandle(Enumerable.Range(0, Math.Max(count, 0)).Select(i => new Rec { Db = db }).ToList());

        public static int AdkGetDataRow(int rows, int index) =>
            handles.TryGetValue(rows, out var o) && o is List<Rec> l && index >= 0 && index < l.Count ? NewHandle(l[index]) : 0;

        public static ADKERROR AdkDeleteStruct(int h) => E(handles.Remove(h) ? 0 : BadHandle);

        public static ADKERROR AdkResetStruct(int h)
        {
            var r = R(h);
            if (r == null) return E(BadHandle);
            r.F.Clear();
            return E(0);
        }

        static ADKERROR Set(int h, int field, object value)
        {
            var r = R(h);
            if (r == null) return E(BadHandle);
            r.F[field] = value;
            return E(0);
        }

        public static ADKERROR AdkSetStr(int h, int field, string value) => Set(h, field, value ?? "");
        public static ADKERROR AdkSetDouble(int h, int field, double value) => Set(h, field, value);
        public static ADKERROR AdkSetDate(int h, int field, DateTime value) => Set(h, field, value);
        public static ADKERROR AdkSetBool(int h, int field, bool value) => Set(h, field, value);
        public static ADKERROR AdkSetTimestamp(int h, int field, DateTime value) => Set(h, field, value);

        public static ADKERROR AdkSetData(int h, int field, int rows) =>
            handles.TryGetValue(rows, out var o) && o is List<Rec> l ? Set(h, field, l) : E(BadHandle);

        static ADKERROR Get(int h, int field, out object value)
        {
            value = null;
            var r = R(h);
            if (r == null) return E(BadHandle);
            r.F.TryGetValue(field, out value);
            return E(0);
        }

        public static ADKERROR AdkGetType(int h, int field, ref ADK_FIELD_TYPE type)
        {
            var e = Get(h, field, out var v);
            type = v is double ? ADK_FIELD_TYPE.ADK_NUM : v is DateTime ? ADK_FIELD_TYPE.ADK_DATE : v is bool ? ADK_FIELD_TYPE.ADK_BOOL : ADK_FIELD_TYPE.ADK_STR;
            return e;
        }

        // Fields have no fixed width here.
        public static ADKERROR AdkGetLength(int h, int field, ref int length)
        {
            length = int.MaxValue;
            return R(h) == null ? E(BadHandle) : E(0);
        }

        /// <summary>
        /// Every field gets the name FIELD plus its number, and db is ignored, whereas the ADK
        /// looks up the field's defined name in the given database.
        /// </summary>
        public static ADKERROR AdkGetFieldName(int db, int field, ref string name)
        {
            name = "FIELD" + field;
            return E(0);
        }

        public static ADKERROR AdkGetStr(int h, int field, ref string value)
        {
            var e = Get(h, field, out var v);
            value = v is double d ? d.ToString(CultureInfo.InvariantCulture) : v is List<Rec> ? "" : Convert.ToString(v, CultureInfo.InvariantCulture) ?? "";
            return e;
        }

        static bool ToDouble(object v, out double d)
        {
            d = 0;
            if (v == null || v is double || v is bool) { d = v == null ? 0 : Convert.ToDouble(v); return true; }
            var s = v as string;
            return s != null && (s.Trim() == "" || double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d) || double.TryParse(s, out d));
        }

        public static ADKERROR AdkGetNumeric(int h, int field, ref double value)
        {
            var e = Get(h, field, out var v);
            if (e.lRc != 0) return e;
            return ToDouble(v, out value) ? e : E(BadValue);
        }

        public static ADKERROR AdkGetBool(int h, int field, out bool value)
        {
            var e = Get(h, field, out var v);
            value = v is bool b ? b : ToDouble(v, out var d) && d != 0;
            return e;
        }

        public static ADKERROR AdkGetDate(int h, int field, ref DateTime? value)
        {
            var e = Get(h, field, out var v);
            value = v is DateTime d ? d : v is string s && DateTime.TryParse(s, out d) ? d : (DateTime?)null;
            return e;
        }

        public static ADKERROR AdkGetRowData(int h, int index, ref int row)
        {
            var r = R(h);
            if (r == null) return E(BadHandle);
            var rows = r.F.Values.OfType<List<Rec>>().FirstOrDefault();
            if (rows == null || index < 0 || index >= rows.Count) return E(BadRow);
            row = NewHandle(rows[index]);
            return E(0);
        }

        public static ADKERROR AdkDeleteRow(int h, int index)
        {
            var r = R(h);
            if (r == null) return E(BadHandle);
            var rows = r.F.Values.OfType<List<Rec>>().FirstOrDefault();
            if (rows == null || index < 0 || index >= rows.Count) return E(BadRow);
            rows.RemoveAt(index);
            return E(0);
        }

        public static ADKERROR AdkSetSortOrder(int h, int order)
        {
            var r = R(h);
            if (r == null) return E(BadHandle);
            r.Sort = order;
            return E(0);
        }

        public static ADKERROR AdkGetTimestampFieldId(int h, ref int field)
        {
            field = TimestampField;
            return R(h) == null ? E(BadHandle) : E(0);
        }

        static int Key(Rec r) => r.Sort == (int)ADK_SORT_ORDER.SortOnDateStamp ? TimestampField : 0;

        static int Compare(object a, object b)
        {
            if (a == null || b == null) return a == null ? (b == null ? 0 : -1) : 1;
            if (a is DateTime da && b is DateTime db) return da.CompareTo(db);
            if (!(a is DateTime) && !(b is DateTime) && ToDouble(a, out var x) && ToDouble(b, out var y) && !"".Equals(a) && !"".Equals(b)) return x.CompareTo(y);
            return string.Compare(Convert.ToString(a, CultureInfo.InvariantCulture).Trim(), Convert.ToString(b, CultureInfo.InvariantCulture).Trim(), StringComparison.OrdinalIgnoreCase);
        }

        static List<Rec> Ordered(Rec r)
        {
            var k = Key(r);
            return r.Table.OrderBy(s => s.F.TryGetValue(k, out var v) ? v : null, Comparer<object>.Create(Compare)).ToList();
        }

        // Reads record number pos of the ordered table into the struct.
        static ADKERROR Load(Rec r, List<Rec> ordered, int pos)
        {
            if (pos < 0 || pos >= ordered.Count) return E(EndOfData);
            r.Pos = pos;
            r.Stored = ordered[pos];
            r.F = r.Stored.Copy().F;
            return E(0);
        }

        static ADKERROR Find(int h, bool orNext)
        {
            var r = R(h);
            if (r?.Table == null) return E(BadHandle);
            r.F.TryGetValue(Key(r), out var key);
            var ordered = Ordered(r);
            var k = Key(r);
            return Load(r, ordered, ordered.FindIndex(s => { s.F.TryGetValue(k, out var v); var c = Compare(v, key); return orNext ? c >= 0 : c == 0; }));
        }

        public static ADKERROR AdkFind(int h) => Find(h, false);
        public static ADKERROR AdkFind2(int h, bool orNext) => Find(h, orNext);

        public static ADKERROR AdkFirst(int h)
        {
            var r = R(h);
            return r?.Table == null ? E(BadHandle) : Load(r, Ordered(r), 0);
        }

        public static ADKERROR AdkNext(int h)
        {
            var r = R(h);
            return r?.Table == null ? E(BadHandle) : Load(r, Ordered(r), r.Pos + 1);
        }

        public static ADKERROR AdkAdd(int h)
        {
            var r = R(h);
            if (r?.Table == null) return E(BadHandle);
            if (!r.F.TryGetValue(0, out var no) || "".Equals(no))
                r.F[0] = r.Table.Select(s => s.F.TryGetValue(0, out var v) && ToDouble(v, out var d) ? d : 0).DefaultIfEmpty(0).Max() + 1;
            r.F[TimestampField] = DateTime.Now;
            r.Stored = r.Copy();
            r.Table.Add(r.Stored);
            return E(0);
        }

        public static ADKERROR AdkUpdate(int h)
        {
            var r = R(h);
            if (r?.Table == null) return E(BadHandle);
            if (r.Stored == null) return E(NoRecord);
            r.F[TimestampField] = DateTime.Now;
            r.Stored.F = r.Copy().F;
            return E(0);
        }

        // The stand-in holds no company settings and no add-on variants: every setting is off.
        public static ADKERROR AdkGetCompanySetting(string name, ref bool value)
        {
            value = false;
            return E(0);
        }

        public static ADKERROR AdkGetVariant(ref int variant, ref bool usesReversedCharge, ref string response, string apiPath)
        {
            variant = 0;
            usesReversedCharge = false;
            response = "";
            return E(0);
        }

        /// <summary>
        /// Gives fixed English texts for this stub's own return codes and ignores type, whereas the
        /// ADK returns its own message for the error code in the form that type selects.
        /// </summary>
        public static string AdkGetErrorText(ref ADKERROR error, int type)
        {
            switch (error.lRc)
            {
                case 0: return "";
                case BadHandle: return "Invalid data handle or no company open";
                case NoRecord: return "No record has been read into the data structure";
                case BadValue: return "Field value is not a number";
                case BadRow: return "Row index out of range";
                case EndOfData: return "No (more) records";
                default: return "ADK error " + error.lRc;
            }
        }
    }
}

namespace AdkNet4Wrapper
{
    /// <summary>The .NET 4 build of the same wrapper: the same calls on the same open company.</summary>
    public class Api : AdkNetWrapper.Api { protected Api() { } }
}
