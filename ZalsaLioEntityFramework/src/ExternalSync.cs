/*
 * Maps a row of the external_sync table, which holds queued records for external synchronisation.
 * Rows built in code come only from Create, given a projectview. Create fills in the company, the
 * local creation time, the Project object type, the project id as WriteBackId, and the project's
 * XML as str_data. An optional callback then adjusts the record before it is returned.
 */
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.Object.ToXml;
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace ZalsaLio.EntityFramework
{
    [Table("external_sync")]
    public class ExternalSync
    {
        /// <summary>
        /// Leaves every property at its default, so nullable fields are null and id is 0.
        /// </summary>
        public ExternalSync()
        { }

        public int id { get; set; }
        public int? int_company { get; set; }
        public string str_data { get; set; }

        public int? int_objecttype { get; set; }
        public int? int_task { get; set; }
        public DateTime? time_created { get; set; }
        public string str_updateid { get; set; }
        public int? int_salesman { get; set; }

        [Column("int_writebackid ")]
        public string WriteBackId { get; set; }
        public int? int_noretry { get; set; }
        public int? int_external_sync_config { get; set; }
        public int? int_attempts { get; set; }
        public string str_error { get; set; }
        public DateTime? time_executed { get; set; }
        public DateTime? time_completed { get; set; }
        public string str_debugdata { get; set; }
        public int? int_readback { get; set; }
        public Guid? guid_id { get; set; }

        /// <summary>
        /// time_created uses local time from DateTime.Now, not UTC.
        /// </summary>
        private ExternalSync(int? company, ExternalSyncObjectType externalSyncObjectType)
        {
            this.int_company = company;
            this.time_created = DateTime.Now;
            this.int_objecttype = (int)externalSyncObjectType;
        }

        private ExternalSync(projectview project) : this(project.int_company, ExternalSyncObjectType.Project)
        {
            this.WriteBackId = project.id.ToString();
            // Each child element of the XML root becomes one line of str_data. The literal nil
            // attribute with its namespace declaration is cut out of each line. If the root is
            // null, str_data becomes an empty string.
            this.str_data = String.Join(Environment.NewLine, project.ToXml().Root?.Elements().Select(x => x.ToString().Replace(@"xsi:nil=""true"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""", String.Empty)) ?? Array.Empty<string>());
        }

        /// <summary>
        /// The callback runs after the constructor, so it can override any default set there,
        /// including time_created or WriteBackId.
        /// </summary>
        internal static ExternalSync Create(projectview project, Action<ExternalSync> properties = null)
        {
            var externalSync = new ExternalSync(project);
            properties?.Invoke(externalSync);

            return externalSync;
        }
    }
}
