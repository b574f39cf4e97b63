/*
 * Maps a scheme row and restricts creation to factories. Create builds an entry tied to a
 * workorder, and CreateScheme builds a child entry whose int_parent points at the instance it is
 * called on. Both set int_deleted to 0 and stamp the created and modified times. They then hand
 * the new object to an optional callback, which can override any of those defaults.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class scheme
    {
        public int id { get; set; }
        public int? int_resourcetype { get; set; }
        public int? int_resource { get; set; }
        public int? int_parent { get; set; }
        /// <summary>
        /// time_start and time_end are strings, as are str_start and str_end, so any parsing is
        /// left to callers.
        /// </summary>
        public string time_start { get; set; }
        public string time_end { get; set; }
        public string str_comment { get; set; }
        public int? int_schedule_interval { get; set; }
        public int? int_deleted { get; set; }
        public int? int_category { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_serial { get; set; }
        public string str_exchangeid { get; set; }
        public int? int_sessionid { get; set; }
        public string str_start { get; set; }
        public string str_end { get; set; }
        public int? int_tab { get; set; }
        public int? int_notified { get; set; }

        #region Constructors

        /// <summary>
        /// Parameterless constructor used during object materialization to make EntityFramework happy
        /// </summary>
        private scheme() { }

        private scheme(Workorder workorder)
        {
            int_resourcetype = (int)Core.Types.Enums.ResourceType.Workorder;
            int_resource = workorder.Id;
            int_deleted = 0;
            time_created = DateTime.Now;
            time_modified = DateTime.Now;
        }

        /// <summary>
        /// Copies only the source's id into int_parent; resource, times and comment are not carried
        /// over.
        /// </summary>
        private scheme(scheme scheme)
        {
            int_parent = scheme.id;
            int_deleted = 0;
            time_created = DateTime.Now;
            time_modified = DateTime.Now;
        }

        #endregion

        #region Factory
        /// <summary>
        /// Create a new instance of scheme from the specified workorder
        /// </summary>
        /// <param name="workorder"></param>
        /// <param name="properties">set properties that match the primary constructor</param>
        /// <returns>a fresh copy of the object</returns>
        internal static scheme Create(Workorder workorder, Action<scheme> properties = null)
        {
            var item = new scheme(workorder);

            properties?.Invoke(item);

            return item;
        }

        /// <summary>
        /// Call this on a parent that already has its id, because the child records whatever id the
        /// parent holds at that moment, and on a new instance that is 0.
        /// </summary>
        public scheme CreateScheme(Action<scheme> properties = null)
        {
            var item = new scheme(this);

            properties?.Invoke(item);

            return item;
        }

        #endregion
    }

}
