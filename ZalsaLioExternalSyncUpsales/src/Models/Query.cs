/*
 * Query holds three properties, a, c and v. The nested A_Values and C_Values structs only hold
 * string constants.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Query {
        public struct A_Values {
            public const string ENTITY = "entity";
            public const string ENTITY_ID = "entityId";
        }

        public struct C_Values {
            public const string EQ = "eq";
        }

        public string a { get; set; }
        public string c { get; set; }
        public object v { get; set; }
    }
}
