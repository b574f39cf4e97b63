/*
 * Turns one ExternalSyncConfig row into a queued email. The factory matches the EmailSender
 * resource type and builds an EmailSender, whose Run reads subject, sender, recipients, body text
 * and attachment URLs from the config's string parameters. Run builds the message, downloads each
 * attachment, and writes an email_log with its attachments and receivers through one database
 * context. The log is inserted as a draft and flipped to non-draft only after all child rows are
 * saved, and the config row's sync time or error is recorded at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.EmailSender.Interfaces;

namespace ZalsaLio.ExternalSync.EmailSender.SyncProviders;

public class EmailSenderFactory : ISyncFactory
{
    public bool AppliesTo(ResourceType type)
    {
        return type == ResourceType.EmailSender;
    }

    public ISyncProvider Create(string dsn, ExternalSyncConfig syncConfig)
    {
        return new EmailSender(
            dsn,
            syncConfig
        );
    }
}

public class EmailSender : ISyncProvider
{
    private readonly string _dsn;
    private readonly ExternalSyncConfig _syncConfig;

    private string? Subject => _syncConfig.str_parameter1;
    private string? From => _syncConfig.str_parameter2;
    
    /// <summary>
    /// Splits the semicolon-separated list, trims each entry and drops empty ones, so "a; ;b"
    /// yields a and b; null when the parameter is null. Evaluated anew on every access.
    /// </summary>
    private IEnumerable<string>? To =>
        _syncConfig.str_parameter3?
            .Split(';')
            .ToList()
            .Select(x => x.Trim())
            .Where(x => x.Length > 0);

    private IEnumerable<string>? Cc =>
        _syncConfig.str_parameter4?
            .Split(';')
            .ToList()
            .Select(x => x.Trim())
            .Where(x => x.Length > 0);
    
    /// <summary>
    /// Body and attachment lists are split on carriage returns; Trim then removes the newline left
    /// from CRLF line ends, and blank lines are dropped.
    /// </summary>
    private IEnumerable<string>? BodyParagraphs =>
        _syncConfig.str_parameter7?
            .Split('\r')
            .ToList()
            .Select(x => x.Trim())
            .Where(x => x.Length > 0);

    private IEnumerable<string>? AttachmentUrls =>
        _syncConfig.str_parameter8?
            .Split('\r')
            .ToList()
            .Select(x => x.Trim())
            .Where(x => x.Length > 0);

    public EmailSender(
        string dsn,
        ExternalSyncConfig syncConfig
    )
    {
        _dsn = dsn;
        _syncConfig = syncConfig;
    }
    
    public void Run()
    {
        var fileDownloader = new FileDownloader();
        
        // The context is shared by the whole run, including the catch block that records the
        // error.
        using var db = EntityFramework.Entities.ConnectToSqlServer(_dsn);

        try
        {
            var emailBuilder = new Melroro.Tools.Email.EmailBuilder();

            foreach (var paragraph in BodyParagraphs!)
            {
                emailBuilder.AddParagraph(paragraph);
            }
            
            // Attachment URLs are optional; each is downloaded synchronously before anything is
            // written to the database.
            foreach (var attachmentUrl in AttachmentUrls ?? Enumerable.Empty<string>())
            {
                var downloadResult = fileDownloader.Download(attachmentUrl);
     
                emailBuilder.AddAttachment(new Melroro.Tools.Email.Models.Attachment
                {
                    FileName = downloadResult.FileName,
                    Data = downloadResult.Data,
                    ContentType = downloadResult.ContentType,
                });
            }
            
            var email = emailBuilder.Build();

            var log = new ZalsaLio.EntityFramework.email_log
            {
                str_from = From,
                str_subject = Subject,
                str_html = email.Html,
                str_text = email.CleanText,
                time_created = DateTime.Now,
                time_modified = DateTime.Now,
                int_draft_state = true
            };
            
            // Saved straight away so log.id is filled in for the attachment and receiver rows
            // below.
            db.Entry(log).State = System.Data.Entity.EntityState.Added;
            
            db.SaveChanges();

            // Each SaveChanges commits on its own, so a failure midway leaves earlier rows saved
            // and the log still marked as draft.
            foreach (var attachment in email.Attachments)
            {
                var attachmentLog = new ZalsaLio.EntityFramework.email_log_attachment
                {
                    bin_data = attachment.Data,
                    int_email_log_id = log.id,
                    str_cid = attachment.Cid,
                    str_contenttype = attachment.ContentType,
                    str_filename = attachment.FileName
                };
                
                db.Entry(attachmentLog).State = System.Data.Entity.EntityState.Added;
            
                db.SaveChanges();
            }
            
            // Each To and Cc address gets its own receiver row in Waiting status, tagged with its
            // receiver type.
            foreach (var to in To!)
            {
                var receiver = new ZalsaLio.EntityFramework.email_log_receiver
                {
                    int_email_log_id = log.id,
                    int_status = (int)EmailLogStatus.Waiting,
                    str_receiver = to,
                    time_modified = DateTime.Now,
                    int_receiver_type = (int)EmailLogReceiverType.To,
                };
                
                db.Entry(receiver).State = System.Data.Entity.EntityState.Added;
                
                db.SaveChanges();
            }
            
            foreach (var cc in Cc ?? Enumerable.Empty<string>())
            {
                var receiver = new ZalsaLio.EntityFramework.email_log_receiver
                {
                    int_email_log_id = log.id,
                    int_status = (int)EmailLogStatus.Waiting,
                    str_receiver = cc,
                    time_modified = DateTime.Now,
                    int_receiver_type = (int)EmailLogReceiverType.Cc,
                };
                
                db.Entry(receiver).State = System.Data.Entity.EntityState.Added;
                
                db.SaveChanges();
            }
            
            // Clearing the draft flag marks the log complete once every attachment and receiver
            // row exists.
            log.int_draft_state = false;
            
            db.Entry(log).State = System.Data.Entity.EntityState.Modified;
            
            db.SaveChanges();
            
            // The config row is looked up again in this context before its sync time is set and
            // saved.
            var syncConfigReference = db.ExternalSyncConfigs.FirstOrDefault(x => x.id == _syncConfig.id);

            syncConfigReference.time_sync = DateTime.Now;
            
            db.Entry(syncConfigReference).State = System.Data.Entity.EntityState.Modified;
            
            db.SaveChanges();
        }
        catch (Exception e)
        {
            // Failures are logged and their message stored on the config row; the exception is not
            // rethrown.
            Serilog.Log.Error(e, e.Message);

            var syncConfigReference = db.ExternalSyncConfigs.FirstOrDefault(x => x.id == _syncConfig.id);

            syncConfigReference.str_syncerror = e.Message;
            
            db.Entry(syncConfigReference).State = System.Data.Entity.EntityState.Modified;
            
            db.SaveChanges();
        }
    }
}
