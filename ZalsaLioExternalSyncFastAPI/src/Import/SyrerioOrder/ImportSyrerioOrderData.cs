/*
 * Immutable bundle passed as the Data of a work order import: the order, its property, case, space
 * and spatial system, and the DB access error report. Case, space, system and report are null when
 * not found.
 */
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem;
using ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess.Models;

namespace ZalsaLio.ExternalSync.FastAPI.Import.SyrerioOrder
{
    public class ImportSyrerioOrderData
    {
        public ImportSyrerioOrderData(Fi2Order fi2Order, Fi2Property fi2Property, Fi2Case fi2Case, Fi2Space fi2Space, Fi2SpatiSystem fi2SpatiSystem, ErrorReport dbAccessView)
        {
            Fi2Order = fi2Order;
            Fi2Property = fi2Property;
            Fi2Case = fi2Case;
            Fi2Space = fi2Space;
            Fi2SpatiSystem = fi2SpatiSystem;
            DbAccessView = dbAccessView;
        }
        
        public Fi2Order Fi2Order { get; }
        
        public Fi2Property Fi2Property { get; }
        
        public Fi2Case Fi2Case { get; }
        
        public Fi2Space Fi2Space { get; }
        
        public Fi2SpatiSystem Fi2SpatiSystem { get; }
        
        /// <summary>
        /// Holds the error report fetched by case Id, or null when no case with an Id was loaded.
        /// </summary>
        public ErrorReport DbAccessView { get; }
    }
}
