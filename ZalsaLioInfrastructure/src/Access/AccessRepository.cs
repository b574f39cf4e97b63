/*
 * Creates and soft-deletes access_link rows that give a salesman a resource under a named object
 * property, opening a new database context from the configured connection string on each call. A
 * link counts as active when it is not deleted and the current time lies within its optional start
 * and end times. Both methods check for an active link before inserting one, so an active
 * duplicate is not added. SynchronizeAccessGroups makes a salesman's active access-group links
 * match a list of group names.
 */
using System.Linq;
using ZalsaLio.Core.Infrastructure.Access;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Access
{
    public class AccessRepository : IAccessRepository
    {
        private readonly ISystemOptions _systemOptions;

        public AccessRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }
        
        public void AddResourceAccess(IResourceAccessDto dto)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The property name is turned into its id; if no property has that name,
                // FirstOrDefault yields the default id and both the check and the insert use it.
                var propertyId = db.object_property.Where(x => x.str_name == dto.PropertyName).Select(x => x.id).FirstOrDefault();

                // A null start or end time leaves that side open, so a link with neither bound is
                // active at any time.
                if (db.access_link.FirstOrDefault(accessLink => accessLink.int_deleted == 0
                                                                && accessLink.int_salesman == dto.SalesmanId
                                                                && accessLink.int_resource == dto.Resource
                                                                && accessLink.int_property == propertyId
                                                                && (accessLink.time_start == null || accessLink.time_start <= System.DateTime.Now)
                                                                && (accessLink.time_end == null || accessLink.time_end >= System.DateTime.Now)) != null)
                {
                    //Already exists.
                    return;
                }

                // The new link is not deleted and has no start or end time, so it is active at
                // once and without limit; both security levels are 1.
                var dbAccessLink = new access_link
                {
                    int_salesman = dto.SalesmanId,
                    int_property = propertyId,
                    int_resource = dto.Resource,
                    int_deleted = 0,
                    int_security_high = 1,
                    int_security_low = 1,
                    time_created = System.DateTime.Now,
                    time_modified = System.DateTime.Now
                };
                
                db.Entry(dbAccessLink).State = System.Data.Entity.EntityState.Added;
                db.SaveChanges();
            }   
        }

        public void SynchronizeAccessGroups(ISynchronizeAccessGroupsDto dto)
        {
            using (Entities db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Every access-group link uses this one property id.
                var accessGroupProperyId = db.object_property.Where(x => x.str_name == "accessgroup_name").Select(x => x.id).FirstOrDefault();

                // Add the access groups to salesman, if salesman didn't already have access groups:
                foreach (var accessGroupName in dto.AccessGroups)
                {
                    // A name with no matching access group adds nothing here.
                    var accessGroup = db.accessgroup.FirstOrDefault(x => x.str_name == accessGroupName);
                    if (accessGroup != null)
                    {
                        var existingAccessLink = db.access_link.FirstOrDefault(accessLink => accessLink.int_deleted == 0
                            && accessLink.int_salesman == dto.SalesmanId
                            && accessLink.int_resource == accessGroup.id
                            && accessLink.int_property == accessGroupProperyId
                            && (accessLink.time_start == null || accessLink.time_start <= System.DateTime.Now) 
                            && (accessLink.time_end == null || accessLink.time_end >= System.DateTime.Now));

                        if (existingAccessLink == null)
                        {
                            existingAccessLink = new access_link
                            {
                                int_salesman = dto.SalesmanId,
                                int_property = accessGroupProperyId,
                                int_resource = accessGroup.id,
                                int_deleted = 0,
                                int_security_high = 1,
                                int_security_low = 1,
                                time_created = System.DateTime.Now,
                                time_modified = System.DateTime.Now
                            };
                            db.Entry(existingAccessLink).State = System.Data.Entity.EntityState.Added;
                            // Saving inside the loop writes each new link as soon as it is built.
                            db.SaveChanges();
                        }
                    }
                }

                // Remove rows in the access_link table that the salesman doesn't have:
                foreach (var accessLink in db.access_link.Join(db.accessgroup, accessLink => accessLink.int_resource, accessgroup => accessgroup.id,
                    (accessLink, accessgroup) => new {accessLink, accessgroup})
                    .Where(x => x.accessLink.int_deleted == 0
                                && x.accessLink.int_salesman == dto.SalesmanId
                                && x.accessLink.int_property == accessGroupProperyId
                                && !dto.AccessGroups.Contains(x.accessgroup.str_name) 
                                && (x.accessLink.time_start == null || x.accessLink.time_start <= System.DateTime.Now)
                                && (x.accessLink.time_end == null || x.accessLink.time_end >= System.DateTime.Now)).Select(x => x.accessLink).ToList())
                {
                    // Links reach their group through int_resource, and each active group link
                    // whose group name is not in dto.AccessGroups is flagged deleted rather than
                    // removed. Example: active links to A and B with the list B, C add C above and
                    // flag A here, and B is left as it is. An empty list adds nothing and flags
                    // every active group link. ToList runs the query before any row is changed.
                    accessLink.int_deleted = 1;
                    accessLink.time_modified = System.DateTime.Now;
                    db.Entry(accessLink).State = System.Data.Entity.EntityState.Modified;
                }
                // One save writes all the flagged links together.
                db.SaveChanges();

            }
        }
    }

}
