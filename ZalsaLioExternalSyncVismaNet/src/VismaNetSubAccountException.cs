/*
 * Exceptions for sub account setup. One names a configured segment id that could not be found; the
 * other wraps the inner failure when fetching segment definitions fails, as the store does.
 */
namespace ZalsaLio.ExternalSync.VismaNet
{
    using System;

    [Serializable]
    public class VismaNetSubAccountException : Exception
    {
        public VismaNetSubAccountException(int segmentId)
            : base($"Can't find configured segment id in MELRORO for required sub account ({segmentId}) in Visma.net. Make sure that sub account is configured correct and not marked as VALIDATE in Visma.net.") { }

        public VismaNetSubAccountException(Exception e) :
            base("Attempts to rebuild sub accounts failed. This could be due to connectivity issues and resolve itself or configuration issues in MELRORO or Visma.net.", e)
        {
        }
    }
}
