using System.Xml.Linq;
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Services.ExternalSync
{
    public class ExternalSyncModelResult : IExternalSyncModelResult
    {
        private readonly IExternalSyncDtoResult _dto;
        private XDocument _data;

        public ExternalSyncModelResult(IExternalSyncDtoResult dto)
        {
            _dto = dto;
        }

        public int Id => _dto.Id;
        public int? CompanyId => _dto.CompanyId;
        public ExternalSyncObjectType ObjectType => _dto.ObjectType;
        public string WriteBackId => _dto.WritebackId;
        public string UpdateId => _dto.Updateid;

        /// <summary>
        /// Parsed on first read; blank data gives a document without root.
        /// </summary>
        public XDocument Data => _data ??= string.IsNullOrWhiteSpace(_dto.Data) ? new XDocument() : XDocument.Parse($"<root>{_dto.Data}</root>");

        /// <summary>
        /// A row with an update id changes an object the other system already has.
        /// </summary>
        public bool IsUpdate() => !string.IsNullOrEmpty(UpdateId);
    }
}
