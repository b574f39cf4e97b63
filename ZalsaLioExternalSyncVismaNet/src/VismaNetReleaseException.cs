/*
 * Exception naming the supplier invoice number that failed to release in the remote system.
 */
namespace ZalsaLio.ExternalSync.VismaNet
{
    using System;

    [Serializable]
    public class VismaNetReleaseException : Exception
    {
        public VismaNetReleaseException(int supplierInvoice)
            : base($"Could not release supplier invoice ({supplierInvoice}) in Visma.net.")
        {
        }
    }
}
