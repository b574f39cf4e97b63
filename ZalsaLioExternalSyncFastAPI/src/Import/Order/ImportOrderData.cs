/*
 * Immutable bundle of an order and the records looked up for it, sent as the Data of a work order
 * import command. Case, space and spatial system are null when the order or its space has no
 * parent of that kind, and the property is whatever the finder returned.
 */
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Order
{
    public class ImportOrderData
    {
        public ImportOrderData(Fi2Order fi2Order, Fi2Property fi2Property, Fi2Case fi2Case, Fi2Space fi2Space, Fi2SpatiSystem fi2SpatiSystem)
        {
            Fi2Order = fi2Order;
            Fi2Property = fi2Property;
            Fi2Case = fi2Case;
            Fi2Space = fi2Space;
            Fi2SpatiSystem = fi2SpatiSystem;
        }
        
        public Fi2Order Fi2Order { get; }
        
        public Fi2Property Fi2Property { get; }
        
        public Fi2Case Fi2Case { get; }
        
        public Fi2Space Fi2Space { get; }
        
        public Fi2SpatiSystem Fi2SpatiSystem { get; }
    }
}
