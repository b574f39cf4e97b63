/*
 * Turns comments that have not yet been notified into queued notification emails. Run fetches the
 * pending comment IDs, passing the config's creation date. It loads manager rows, resource rows or
 * both, as the config selects. It then filters them by category and drops rows where the salesman
 * wrote the comment. Identical rows collapse into one email, built from templated paragraphs with
 * %%key%% placeholders. The email is imported through the email log service. Finally every fetched
 * ID is marked notified.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Logging;
using Melroro.Tools.Email;
using Melroro.Tools.Email.Models;
using ZalsaLio.Core.Infrastructure.MetaSetting;
using ZalsaLio.Core.Services.Comment;
using ZalsaLio.Core.Services.EmailLog;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__EmailLog;

namespace ZalsaLio.ExternalSync.NotificationOnComment
{
    /// <summary>
    /// Sync job built by NotificationOnCommentFactory, with a config that wraps the stored sync
    /// settings.
    /// </summary>
    public class NotificationOnComment : BaseExternalSync
    {
        private readonly NotificationOnCommentConfig _config;
        private readonly ILogger<NotificationOnComment> _logger;
        private readonly ICommentService _commentService;
        private readonly IEmailLogService _emailLogService;
        private readonly IMetaSettingRepository _metaSettingsRepository;

        public NotificationOnComment(NotificationOnCommentConfig config, ICommentService commentService, IEmailLogService emailLogService, ILogger<NotificationOnComment> logger, IMetaSettingRepository metaSettingRepository)
        {
            _config = config;
            _logger = logger;
            _commentService = commentService;
            _emailLogService = emailLogService;
            _metaSettingsRepository = metaSettingRepository;
        }

        public override IExternalSyncResult Run()
        {
            List<ICommentToNotifyRepositoryModelResult> comments =
                new List<ICommentToNotifyRepositoryModelResult>();
            // Materialized once, so both notify queries and the marking loop at the end work on
            // the same fixed set of IDs.
            List<int> commentsToNotifyResults = _commentService.GetCommentsNotNotified(_config.SyncCreated).ToList();

            // A missing setting gives a null sender, which is passed into the email log as it is.
            string? senderEmail = _metaSettingsRepository.GetProperty("system_email")?.Value;
            switch (_config.NotificationTo)
            {
                // With All, a comment can come back from both queries; identical rows are merged
                // by the grouping below.
                case NotificationTo.All:
                    comments.AddRange(_commentService.GetCommentToNotifyManager(commentsToNotifyResults).ToList());
                    comments.AddRange(_commentService.GetCommentToNotifyResource(commentsToNotifyResults).ToList());
                    break;
                case NotificationTo.Manager:
                    comments.AddRange(_commentService.GetCommentToNotifyManager(commentsToNotifyResults).ToList());
                    break;
                case NotificationTo.Resource:
                    comments.AddRange(_commentService.GetCommentToNotifyResource(commentsToNotifyResults).ToList());
                    break;
                default:
                    break;
            }

            // Null means no category filter; the config maps a blank value or 0 to null.
            if (_config.CommentCategory.HasValue)
                comments = comments.Where(x => x.Category == _config.CommentCategory.Value).ToList();

            // Drops rows where the receiving salesman is also the author of the comment.
            comments = comments.Where(r => r.SalesmanId != r.CommentById).ToList();

            // The anonymous key compares all seven fields by value. Rows that differ only in other
            // properties, such as category, merge into one email. The same comment for two
            // different salesman emails stays as two groups.
            List<(int Id, string SalesmanEmail, int WorkorderId, string WorkingSite, string Comment, string CommentBy, DateTime? CommentDate)> groups =
                comments.GroupBy(x => new
                    {
                        x.Id,
                        x.SalesmanEmail,
                        x.WorkingSite,
                        x.WorkorderId,
                        x.Comment,
                        x.CommentDate,
                        x.CommentBy,
                    })
                    .Select(y =>
                        (y.Key.Id,
                        y.Key.SalesmanEmail, 
                        y.Key.WorkorderId, 
                        y.Key.WorkingSite, 
                        y.Key.Comment, 
                        y.Key.CommentBy,
                        y.Key.CommentDate
                    )).ToList();


            // Equivalent to groups being non-empty, since grouping keeps at least one group per
            // row.
            if (comments.Count > 0)
            {
                foreach (var group in groups)
                {
                    EmailBuilder emailBuilder = new EmailBuilder(Melroro.Tools.Email.Enums.Layouts.EmailClean);
                    // Keys match the %%name%% placeholders written in the config paragraphs. A
                    // missing comment date becomes an empty string, and other dates use the
                    // default DateTime ToString format.
                    var values = new Dictionary<string, string>
                    {
                        { "workorder_id", group.WorkorderId.ToString() },
                        { "workorder_workingsite", group.WorkingSite },
                        { "str_comment", group.Comment  },
                        { "comment_salesman_name", group.CommentBy },
                        { "time", group.CommentDate.HasValue ? group.CommentDate.Value.ToString() : "" }
                    };
                    // Each non-blank configured line becomes one paragraph, in configured order.
                    foreach (var bodyParagraphTemplate in _config.BodyParagraphs)
                    {
                        string bodyParagraph = ReplacePlaceholders(bodyParagraphTemplate, values);
                        emailBuilder.AddParagraph(bodyParagraph);
                    }
                    EmailContent emailContent = emailBuilder.Build();

                    ImportEmailLog emailLog = new ImportEmailLog
                    {
                        From = senderEmail,
                        Subject = _config.Subject,
                        Html = emailContent.Html,
                        CleanText = emailContent.CleanText
                    };
                    // Groups without a salesman email are skipped and produce no log entry, but
                    // their comment IDs are still marked notified below.
                    if (
                        !string.IsNullOrEmpty(group.SalesmanEmail) &&
                        !emailLog.Receivers.Contains(group.SalesmanEmail)
                    ) {
                        emailLog.AddReceivers(new String[] { group.SalesmanEmail });
                        _emailLogService.Import(emailLog);
                    }
                    
                }
            }

            // Marks every fetched ID, including those removed by the category or author filters.
            // They will not be fetched again, even though no email was sent for them.
            foreach (var commentsToNotifyId in commentsToNotifyResults)
            {
                _commentService.UpdateNotifiedComments(commentsToNotifyId);
            }
            // Reported as completed with changes even when no comment was pending.
            return CompletedWithChanges();
        }

        private static string ReplacePlaceholders(string input, Dictionary<string, string> values)
        {
            // The lazy .*? matches the shortest text between two %% markers. With workorder_id=42,
            // "WO %%workorder_id%% %%x%%" becomes "WO 42 %%x%%".
            return Regex.Replace(input, "%%(.*?)%%", match =>
            {
                string key = match.Groups[1].Value;
                return values.TryGetValue(key, out var value) ? value : match.Value; // Om nyckeln inte finns, behåll originalet
            });
        }
    }
}
