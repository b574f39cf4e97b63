/*
 * Forwards the company id, the external system and an optional FetchFrom time from an
 * IExternalWorkorderCommentUpdatesModel to the IExternalWorkorderCommentUpdatesDto interface.
 */
using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class ExternalWorkorderCommentUpdatesDto : IExternalWorkorderCommentUpdatesDto
    {
        private readonly IExternalWorkorderCommentUpdatesModel _model;

        public int CompanyId { get {  return _model.CompanyId; } }
        public string ExternalSystem { get {  return _model.ExternalSystem; } }
        /// <summary>
        /// Nullable here, unlike FetchFrom on ExternalWorkorderNewTimeReportsDto, which is a plain
        /// DateTime.
        /// </summary>
        public DateTime? FetchFrom { get {  return _model.FetchFrom; } }

        public ExternalWorkorderCommentUpdatesDto(IExternalWorkorderCommentUpdatesModel model)
        {
            _model = model;
        }
    }
}
