/*
 * Plain settable holder for the same mapping options as MapToAttribute, pairing DbObjectProperty
 * with ExternalObjectPropery.
 */
namespace ZalsaLio.EntityFramework.Mapping {
    public class PropertyMap {
        public string DbObjectProperty { get; set; }
        public string ExternalObjectPropery { get; set; }
        public bool IsIdentity { get; set; }
        public string RegexPattern { get; set; }
        public string RegexReplaceWith { get; set; }
        public int DecimalScale { get; set; }
        public int MaxLength { get; set; }
    }
}
