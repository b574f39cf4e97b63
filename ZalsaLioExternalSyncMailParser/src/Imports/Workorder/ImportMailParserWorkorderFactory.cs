/*
 * Turns mails into work orders. For each mail id listed for the config's system and address, the
 * job reads the mail and takes its body text plus AppendToMail. It applies the optional regex
 * pre-processing, then lets the parser strategy pick a parser for the text and pattern. A parsed
 * mail goes to the work order import; on success its attachments are uploaded and it is marked
 * processed. Every other mail is marked rejected and gets rejection mails. The factory holds the
 * services and gives each config its own job and WorkorderImportConfig.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Serilog;
using ZalsaLio.Core.Services.CentralMail;
using ZalsaLio.Core.Services.MailRejection;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.MailParser.Imports.Workorder.MailRejections;
using ZalsaLio.ExternalSync.MailParser.Interfaces;
using ZalsaLio.ValbeTra.IntegrationHelper.Extensions.Webclient;
using ZalsaLio.ValbeTra.IntegrationHelper.v1;

namespace ZalsaLio.ExternalSync.MailParser.Imports.Workorder
{
    /// <summary>
    /// Builds the mail work-order import for configs of type ImportMailParserWorkorder (252).
    /// </summary>
    public class ImportMailParserWorkorderFactory : IExternalSyncFactory
    {
        /// <summary>
        /// These are passed unchanged to every job that Create builds.
        /// </summary>
        private readonly ICentralMailService _centralMailService;
        private readonly IMailReader _mailReader;
        private readonly IParserStrategy _parserStrategy;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IMailRejectionService _mailRejectionService;
        private readonly ISystemOptions _systemOptions;

        public ImportMailParserWorkorderFactory(ICentralMailService centralMailService, IMailReader mailReader, IParserStrategy parserStrategy,
            IWorkorderImportService workorderImportService, IMailRejectionService mailRejectionService, ISystemOptions systemOptions)
        {
            _centralMailService = centralMailService;
            _mailReader = mailReader;
            _parserStrategy = parserStrategy;
            _workorderImportService = workorderImportService;
            _mailRejectionService = mailRejectionService;
            _systemOptions = systemOptions;
        }

        /// <summary>
        /// Applies only to configs whose resource type is ImportMailParserWorkorder.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportMailParserWorkorder;

        /// <summary>
        /// Builds a new job for each config, with the sync config wrapped together with the system
        /// options.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig) => new ImportMailParserWorkorder(_centralMailService, _mailReader, _parserStrategy,
            _workorderImportService, _mailRejectionService, new WorkorderImportConfig(syncConfig, _systemOptions));
    }

    /// <summary>
    /// Reads the mails sent to the config's address from the central mail service. A mail whose text the pattern
    /// parses becomes a work order (keyed by the mail id, its attachments uploaded to it) and is marked processed;
    /// any other is marked rejected, and its sender and the developer get a rejection mail.
    /// </summary>
    public class ImportMailParserWorkorder : BaseExternalSync
    {
        private readonly ICentralMailService _centralMailService;
        private readonly IMailReader _mailReader;
        private readonly IParserStrategy _parserStrategy;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IMailRejectionService _mailRejectionService;
        private readonly IWorkorderImportConfig _config;

        public ImportMailParserWorkorder(ICentralMailService centralMailService, IMailReader mailReader, IParserStrategy parserStrategy,
            IWorkorderImportService workorderImportService, IMailRejectionService mailRejectionService, IWorkorderImportConfig config)
        {
            _centralMailService = centralMailService;
            _mailReader = mailReader;
            _parserStrategy = parserStrategy;
            _workorderImportService = workorderImportService;
            _mailRejectionService = mailRejectionService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            var changed = false;
            // Ids arrive as strings. A non-numeric one makes int.Parse throw out of Run, while
            // mails handled before it keep their marks.
            foreach (var mailId in _centralMailService.GetAllMails(_config.SystemId, _config.MailAddress).Select(int.Parse))
            {
                var mail = _centralMailService.GetMailBlob(mailId);
                // Appending before parsing lets the pattern match text that the mail itself lacks.
                var text = _mailReader.GetBodyText(mail) + _config.AppendToMail;
                if (!string.IsNullOrEmpty(_config.PreProcessPattern))
                {
                    // The replacement runs on the whole text, including the appended part, before
                    // a parser is chosen.
                    text = Regex.Replace(text, _config.PreProcessPattern, _config.PreProccessReplaceWith);
                }

                // A null parser, a failed parse and a failed import all fall through to the
                // rejection below.
                var parser = _parserStrategy.Create(text, _config.Pattern);
                if (parser != null && parser.TryParse(text, out MailWorkorderModel model))
                {
                    var result = _workorderImportService.Import(new WorkorderDynamicMappingModel(model, _config, mailId));
                    if (result.Success)
                    {
                        // The upload runs before the mail is marked processed. If it throws, Run
                        // ends with the work order stored and the mail still unmarked.
                        UploadAttachments(result.Result.Id, mail);
                        _centralMailService.SetMailAsProcessed(mailId);
                        Log.Information("Mail {mailId} became work order {workorderId}", mailId, result.Result.Id);
                        changed = true;
                        // Skips the rejection block, which only mails that did not become work
                        // orders reach.
                        continue;
                    }
                }

                Log.Information("Mail {mailId} was rejected", mailId);
                _centralMailService.SetMailAsRejected(mailId);
                // The sender is always told. The developer mail, with the pattern and the mail id,
                // is added only when an address is configured.
                var rejections = new List<IMailRejectionFactory> { new ImportWorkorderMailRejectionToSenderFactory(_mailReader) };
                if (!string.IsNullOrEmpty(_config.DeveloperMail))
                {
                    rejections.Add(new ImportWorkorderMailRejectionToDeveloperFactory(_mailReader, _config.Pattern, _config.DeveloperMail, mailId));
                }
                _mailRejectionService.SendRejectionMails(mail, rejections.ToArray());
            }

            // Reports changes if at least one mail became a work order in this run.
            return changed ? CompletedWithChanges() : NoChanges();
        }

        private void UploadAttachments(int workorderId, byte[] mail)
        {
            // Returns without uploading when no ValbeTra URL is set or the mail has no
            // attachments.
            var attachments = _mailReader.GetAttachments(mail).ToList();
            if (string.IsNullOrEmpty(_config.ValbeTraUrl) || !attachments.Any())
            {
                return;
            }

            // All attachments go in one call to the work order's files path, each wrapped in a
            // MemoryStream of its bytes.
            IntegrationHelper.Instance(_config.ValbeTraUrl, _config.ValbeTraUsername, _config.ValbeTraPassword)
                .UploadFiles($"workorder/{workorderId}/files/filer", attachments.Select(x => new UploadFile { Filename = x.Filename, ContentType = x.ContentType, Stream = new MemoryStream(x.Bytes) }));
        }
    }
}
