/*
 * Metadata of one file record from the files endpoint, with the owning entity name and entityId
 * plus nested client, user and order references.
 */
using System;

namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class File {
        public int id { get; set; }
        /// <summary>
        /// private and public are C# keywords, so the @ prefix escapes them; both are integers
        /// here, not booleans.
        /// </summary>
        public int @private { get; set; }
        public string extension { get; set; }
        public string type { get; set; }
        public string entity { get; set; }
        public string mimetype { get; set; }
        public string filename { get; set; }
        public int size { get; set; }
        public int @public { get; set; }
        public string encryptedCustomerId { get; set; }
        public int entityId { get; set; }
        public DateTime uploadDate { get; set; }
        public object activity { get; set; }
        public object appointment { get; set; }
        public object contact { get; set; }
        public Client client { get; set; }
        public User user { get; set; }
        public Order order { get; set; }
        public DateTime indexDate { get; set; }
        public bool userRemovable { get; set; }
        public bool userEditable { get; set; }
    }
}
