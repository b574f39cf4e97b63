/*
 * Gives typed views over the generic ExternalSyncConfig: Parameter1 is the subject and Parameter3
 * picks the recipients. Parameter4 is the category filter, Parameter7 holds the body text and
 * Created supplies the date. Each property is recomputed from the stored config on every read. A
 * bad Parameter4 therefore throws only when CommentCategory is read during Run, not at
 * construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System.ComponentModel;

namespace ZalsaLio.ExternalSync.NotificationOnComment
{
    public class NotificationOnCommentConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public NotificationOnCommentConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }
        public string Subject { get => _syncConfig.Parameter1; }
        /// <summary>
        /// "1" selects Manager and "2" selects Resource; any other value, including null, falls
        /// back to All.
        /// </summary>
        public NotificationTo NotificationTo { get => SetNotificationTo(_syncConfig.Parameter3); }

        public IEnumerable<string>? BodyParagraphs
        {
            // Splitting on '\r' leaves the '\n' of CRLF at the start of the next piece, and Trim
            // removes it. Empty lines are then dropped, so "Hi\r\n\r\nBye" gives "Hi" and "Bye". A
            // null Parameter7 yields null.
            get => _syncConfig.Parameter7?.Split('\r').ToList().Select(x => x.Trim()).Where(x => x.Length > 0);
        }        
        public DateTime SyncCreated
        {
            // With no creation date, DateTime.MinValue is passed to the pending-comment query.
            get => _syncConfig.Created ?? DateTime.MinValue;
        }

        public int? CommentCategory
        {
            get => ParseCommentCategory();
        }

        private static NotificationTo SetNotificationTo(string? parameter)
        {
            switch (parameter)
            {
                case "1":
                    return NotificationTo.Manager;
                case "2":
                    return NotificationTo.Resource;
                default:
                    return NotificationTo.All;
            }
        }

        /// <summary>
        /// Blank gives null. Non-integers or values outside 0 to 2 throw. 0 also gives null,
        /// meaning no filter, so only 1 or 2 is returned as a value.
        /// </summary>
        private int? ParseCommentCategory()
        {
            if (string.IsNullOrWhiteSpace(_syncConfig.Parameter4)) return null;

            if (!int.TryParse(_syncConfig.Parameter4, out var value) || value < 0 || value > 2)
            {
                throw new ArgumentException($"Invalid Comment Category (Parameter4): {_syncConfig.Parameter4}, must be an integer: (0 all - 1 Internal - 2 External)");
            }

            return value == 0 ? null : value;
        }
    }

    public enum NotificationTo
    {
        All,
        Manager,
        Resource
    }
}
