/*
 * String identifiers for the case, order and errand systems, shared as compile-time constants.
 */
namespace ZalsaLio.ExternalSync.FastAPI
{
    public class Constants
    {
        public const string SystemNameCase = "fastapi_case";
        public const string SystemNameOrder = "fastapi_order";
        public const string SystemNameErrand = "fastapi_errand";
    }
}
