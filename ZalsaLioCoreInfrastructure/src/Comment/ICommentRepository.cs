/*
 * Declares the comment notification queries. GetCommentsNotNotified returns comment ids for a
 * date, and such ids, passed as a List, select the full rows for the manager or resource queries.
 * Those rows carry the work order, working site, salesman email and author. UpdateNotifiedComments
 * takes a single id per call.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Comment
{
    public interface ICommentRepository
    {
        IEnumerable<ICommentToNotifyRepositoryDTOResult> GetCommentsToNotifyManager(List<int> commentsNotNotified);
        
        IEnumerable<ICommentToNotifyRepositoryDTOResult> GetCommentsToNotifyResource(List<int> commentsNotNotified);
        
        IEnumerable<int> GetCommentsNotNotified(DateTime date);
        
        void UpdateNotifiedComments(int idsNotified);
    }

    public interface ICommentToNotifyRepositoryDTOResult
    {
        int Id { get; }

        string Comment { get; }

        int WorkorderId { get; }

        string WorkingSite { get; }

        int SalesmanId { get; }

        string SalesmanEmail { get; }

        int CommentById { get; }

        string CommentBy { get; }

        DateTime? CommentDate { get; }

        int Category { get; }
    }
}
