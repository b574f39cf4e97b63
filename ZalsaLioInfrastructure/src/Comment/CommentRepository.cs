/*
 * Builds the data for e-mail notices about workorder comments and records which comments have been
 * sent. A caller first gets candidate ids from GetCommentsNotNotified, then passes them to
 * GetCommentsToNotifyManager or GetCommentsToNotifyResource to get one row per recipient, and then
 * calls UpdateNotifiedComments for each id it handled. Each method opens and disposes its own
 * context from the configured connection string, so the only state kept between calls is the
 * options object. CommentToNotifyDTOResult is the row type both recipient queries return.
 */
using ZalsaLio.Core.Infrastructure.Comment;
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Comment
{
    public class CommentRepository : ICommentRepository
    {
        private readonly ISystemOptions _systemOptions;

        public CommentRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        /// <summary>
        /// Returns ids of comments that are not deleted, have type 8 and int_system other than 1,
        /// and were created strictly after date. A null e-mail flag counts as not yet notified,
        /// like any value other than 1.
        /// </summary>
        public IEnumerable<int> GetCommentsNotNotified(DateTime date)
        {
            // Each call gets a fresh context, so nothing is cached or tracked between calls.
            using (Entities context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
	            // The enum value is copied into a local so the query compares int_type against a
	            // plain int.
	            int commentType = (int)CommentType.Workorder;
	            // This only defines the query; nothing runs against the database until ToList.
	            var commentsQuery = context.comment
					.Where(comment => comment.bit_deleted == false && comment.int_type == commentType
	                                                                      && comment.int_system != 1
	                                                                      && (comment.int_notified_email == null || comment.int_notified_email != 1)
	                                                                      && comment.time_date > date)
					.Select(comment => comment.id);

				// The ids are materialized here because the context is disposed when the method
				// returns.
				return commentsQuery.ToList();
            };
        }

        /// <summary>
        /// The given comments, each paired with the manager of the workorder it was written on.
        /// </summary>
        public IEnumerable<ICommentToNotifyRepositoryDTOResult> GetCommentsToNotifyManager(List<int> commentsNotNotified)
        {
            using (Entities context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Both joins are inner joins, so a comment is dropped if int_reference matches no
                // workorder or the workorder's ManagerId matches no salesman.
                return (from comment in context.comment
                        join workorder in context.Workorder on comment.int_reference equals (int?)workorder.Id
                        join manager in context.salesman on workorder.ManagerId equals (int?)manager.id
                        join author in context.salesman on comment.int_salesman equals (int?)author.id into authors
                        from author in authors.DefaultIfEmpty()
                        where commentsNotNotified.Contains(comment.id)
                        select new CommentToNotifyDTOResult
                        {
                            // SalesmanId and SalesmanEmail hold the recipient (the manager), not
                            // the author. A null int_salesman becomes CommentById 0.
                            Id = comment.id, Comment = comment.str_comment, WorkorderId = workorder.Id, WorkingSite = workorder.WorkingSite,
                            SalesmanId = manager.id, SalesmanEmail = manager.str_email, CommentById = comment.int_salesman ?? 0,
                            CommentBy = author.str_name, CommentDate = comment.time_date, Category = comment.int_category
                        }).ToList();
            }
        }

        /// <summary>
        /// The given comments, each paired with every salesman resource (type 0) booked under the
        /// workorder's open scheme (type 7).
        /// </summary>
        public IEnumerable<ICommentToNotifyRepositoryDTOResult> GetCommentsToNotifyResource(List<int> commentsNotNotified)
        {
            using (Entities context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // A comment yields one row per salesman scheme under a qualifying workorder
                // scheme, so one comment can produce several rows, or none if nothing is booked.
                return (from comment in context.comment
                        join workorder in context.Workorder on comment.int_reference equals (int?)workorder.Id
                        join workorderScheme in context.scheme on (int?)workorder.Id equals workorderScheme.int_resource
                        join resourceScheme in context.scheme on (int?)workorderScheme.id equals resourceScheme.int_parent
                        join resource in context.salesman on resourceScheme.int_resource equals (int?)resource.id
                        join author in context.salesman on comment.int_salesman equals (int?)author.id into authors
                        from author in authors.DefaultIfEmpty()
                        where commentsNotNotified.Contains(comment.id)
                              && workorderScheme.int_resourcetype == (int)ResourceType.Workorder && workorderScheme.time_start == null && workorderScheme.time_end == null && workorderScheme.int_deleted != 1
                              && resourceScheme.int_resourcetype == (int)ResourceType.Salesman && resourceScheme.int_deleted != 1
                        select new CommentToNotifyDTOResult
                        {
                            // Here the recipient is the booked salesman resource. The author
                            // fields are filled as in the manager query.
                            Id = comment.id, Comment = comment.str_comment, WorkorderId = workorder.Id, WorkingSite = workorder.WorkingSite,
                            SalesmanId = resource.id, SalesmanEmail = resource.str_email, CommentById = comment.int_salesman ?? 0,
                            CommentBy = author.str_name, CommentDate = comment.time_date, Category = comment.int_category
                        }).ToList();
            }
        }

        /// <summary>
        /// Setting the flag to 1 removes this comment from GetCommentsNotNotified results. Each
        /// call marks one comment and saves it in its own context.
        /// </summary>
        public void UpdateNotifiedComments(int idNotified)
        {
            using (Entities context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
				// The row is loaded into the context, so SaveChanges writes only this changed
				// flag.
				context.comment.FirstOrDefault(x => x.id == idNotified).int_notified_email = 1;

                // The flag is saved per comment, so comments marked before an exception stay
                // marked.
                context.SaveChanges();
            };
        }
    }
    
    /// <summary>
    /// One notification row for one recipient. SalesmanId and SalesmanEmail always describe the
    /// recipient, while CommentById and CommentBy describe the author.
    /// </summary>
    public class CommentToNotifyDTOResult: Core.Infrastructure.Comment.ICommentToNotifyRepositoryDTOResult
    {
		public int Id { get; set; }
	    public string Comment { get; set; }
		public int WorkorderId { get; set; }
	    public string WorkingSite { get; set; }
	    public int SalesmanId { get; set; }
	    public string SalesmanEmail { get; set; }
	    /// <summary>
	    /// This is 0 when the comment has no author id.
	    /// </summary>
	    public int CommentById { get; set; }
	    /// <summary>
	    /// This is null when no salesman matched the author id.
	    /// </summary>
	    public string CommentBy { get; set; }
	    /// <summary>
	    /// This is nullable because it is copied directly from the comment's time_date column.
	    /// </summary>
	    public DateTime? CommentDate { get; set; }
		/// <summary>
		/// This is copied unchanged from the comment's int_category.
		/// </summary>
		public int Category { get; set; }
	}
}
