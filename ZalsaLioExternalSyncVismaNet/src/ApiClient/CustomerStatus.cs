/*
 * Defines the lowercase text codes for customer states: active, on hold, credit hold, inactive and
 * one-time.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient
{
    public class CustomerStatus
    {
        public const string ACTIVE = "active";
        public const string ON_HOLD = "onhold";
        public const string CREDIT_HOLD = "credithold";
        public const string INACTIVE = "inactive";
        public const string ONE_TIME = "onetime";
    }
}
