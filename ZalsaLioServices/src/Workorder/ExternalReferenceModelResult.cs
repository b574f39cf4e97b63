/*
 * Exposes an IExternalReferenceDtoResult as an IExternalReferenceModelResult by forwarding the
 * work order id, external reference and status on each read.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Services.Workorder
{
    public class ExternalReferenceModelResult : IExternalReferenceModelResult
    {
        /// <summary>
        /// The constructor stores whatever it is given, including null; any property read on null
        /// then throws NullReferenceException.
        /// </summary>
        private readonly IExternalReferenceDtoResult _externalReference;

        public int WorkorderId { get { return _externalReference.WorkorderId; } }

        public string ExternalReference { get { return _externalReference.ExternalReference; } }

        public WorkorderStatus Status { get { return _externalReference.Status; } }

        public ExternalReferenceModelResult(IExternalReferenceDtoResult externalReference)
        {
            _externalReference = externalReference;
        }
    }
}
