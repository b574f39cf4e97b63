/*
 * Supplies comment notification data. One query returns the ids of comments not yet notified for a
 * date, two others turn a list of ids into notification records for managers or for resources, and
 * a final call marks an id as notified. Repository results are wrapped in
 * CommentToNotifyModelResult and materialized with ToList, so each repository query is enumerated
 * before the method returns rather than when the caller enumerates later.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Infrastructure.Comment;
using ZalsaLio.Core.Services.Comment;

namespace ZalsaLio.Services.Comment
{
    public class CommentService : ICommentService
    {
        private readonly ICommentRepository _commentRepository;

        public CommentService(ICommentRepository commentRepository)
        {
            _commentRepository = commentRepository;
        }

        public IEnumerable<ICommentToNotifyRepositoryModelResult> GetCommentToNotifyManager(List<int> commentsNotNotified)
        {
            return _commentRepository.GetCommentsToNotifyManager(commentsNotNotified)
                .Select(x => new CommentToNotifyModelResult(x)).ToList();
        }

        public IEnumerable<ICommentToNotifyRepositoryModelResult> GetCommentToNotifyResource(List<int> commentsNotNotified)
        {
            return _commentRepository.GetCommentsToNotifyResource(commentsNotNotified)
                .Select(x => new CommentToNotifyModelResult(x)).ToList();
        }

        public IEnumerable<int> GetCommentsNotNotified(DateTime date)
        {
            // Select(x => x) followed by ToList gives the caller a new list of the ids rather than
            // the repository's own sequence.
            return _commentRepository.GetCommentsNotNotified(date)
                .Select(x => x).ToList();
        }

        public void UpdateNotifiedComments(int idNotified)
        {
            _commentRepository.UpdateNotifiedComments(idNotified);
        }
    }

    /// <summary>
    /// A snapshot of one comment to notify about: the constructor copies the DTO's values once, so
    /// later changes to the DTO's properties are not reflected here.
    /// </summary>
    public class CommentToNotifyModelResult : ICommentToNotifyRepositoryModelResult
    {
        public int Id { get; set; }
        public string Comment { get; set; }
        public int WorkorderId { get; set; }
        public string WorkorderName { get; set; }
        public string WorkingSite { get; set; }
        public int SalesmanId { get; set; }
        /// <summary>
        /// Get-only, so it can be assigned only in the constructor.
        /// </summary>
        public string SalesmanEmail { get; }
        public int CommentById { get; set; }
        public string CommentBy { get; set; }
        public DateTime? CommentDate { get; set; }
        public int Category { get; set; }

        public CommentToNotifyModelResult(ICommentToNotifyRepositoryDTOResult model)
        {
            Id = model.Id;
            Comment = model.Comment;
            WorkorderId = model.WorkorderId;
            WorkingSite = model.WorkingSite;
            SalesmanId = model.SalesmanId;
            SalesmanEmail = model.SalesmanEmail;
            CommentById = model.CommentById;
            CommentBy = model.CommentBy;
            // A null CommentDate stays null and any other value is copied as is.
            CommentDate = model.CommentDate != null ? model.CommentDate : null;
            Category = model.Category;
        }

    }
}
