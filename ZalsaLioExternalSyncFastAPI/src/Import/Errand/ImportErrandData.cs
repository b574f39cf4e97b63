/*
 * Immutable pair of an errand and the property found for it, sent as the Data of a work order
 * import; either value is stored as given, null included.
 */
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Errand
{
    public class ImportErrandData
    {
        public ImportErrandData(Fi2Errand fi2Errand, Fi2Property fi2Property)
        {
            Fi2Errand = fi2Errand;
            Fi2Property = fi2Property;
        }
        
        public Fi2Errand Fi2Errand { get; }
        
        public Fi2Property Fi2Property { get; }
    }
}
