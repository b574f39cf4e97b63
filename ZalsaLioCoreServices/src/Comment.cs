/*
 * Declares the comment service and its notify model. The signatures fit a sequence:
 * GetCommentsNotNotified yields ids for a date, the two notify lookups take such ids as a
 * List<int>, and UpdateNotifiedComments takes one id at a time. In the model, CommentDate is the
 * only nullable value type.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Services.Comment;

public interface ICommentService
{
    IEnumerable<ICommentToNotifyRepositoryModelResult> GetCommentToNotifyManager(List<int> commentsNotNotified);
    IEnumerable<ICommentToNotifyRepositoryModelResult> GetCommentToNotifyResource(List<int> commentsNotNotified);
    IEnumerable<int> GetCommentsNotNotified(DateTime date);
    void UpdateNotifiedComments(int idNotified);
}

public interface ICommentToNotifyRepositoryModelResult
{
    int Id { get; }
    string Comment { get; }
    int WorkorderId { get; }
    string WorkorderName { get; }
    string WorkingSite { get; }
    int SalesmanId { get; }
    string SalesmanEmail { get; }
    int CommentById { get; }
    string CommentBy { get; }
    DateTime? CommentDate { get; }
    int Category { get; }
}
