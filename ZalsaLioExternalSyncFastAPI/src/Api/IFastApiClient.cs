/*
 * Declares the asynchronous operations offered by a client of the external API. It fetches cases,
 * orders and errands from a given DateTime, and looks up single properties, structures, spati
 * systems, spaces, cases and orders by string id. It lists all properties, structures, spati
 * systems and spaces, and sends updated cases and orders back.
 */
using Fi2Case = ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case.Fi2Case;
using Fi2Order = ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order.Fi2Order;
using Fi2Errand = ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand.Fi2Errand;
using Fi2SpatiSystem = ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem.Fi2SpatiSystem;
using Fi2Space = ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space.Fi2Space;
using Fi2Structure = ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure.Fi2Structure;
using Fi2Property = ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property.Fi2Property;
using System;
using System.Threading.Tasks;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.FastAPI.Api
{
    public interface IFastApiClient
    {
        Task<IEnumerable<Fi2Case>> GetCasesAsync(DateTime fetchFrom);
        Task<IEnumerable<Fi2Order>> GetOrdersAsync(DateTime fetchFrom);
        Task<IEnumerable<Fi2Errand>> GetErrandsAsync(DateTime fetchFrom);
        Task<Fi2Property> GetFi2PropertyAsync(string id);
        Task<Fi2Structure> GetFi2StructureAsync(string id);
        Task<Fi2SpatiSystem> GetFi2SpatiSystemAsync(string id);
        Task<Fi2Space> GetFi2SpaceAsync(string id);
        Task<Fi2Case> GetFi2CaseAsync(string id);
        /// <summary>
        /// Unlike the case, order and errand fetches, these list calls take no parameter to narrow
        /// their results.
        /// </summary>
        Task<IEnumerable<Fi2Property>> GetFi2PropertiesAsync();
        Task<IEnumerable<Fi2Structure>> GetFi2StructuresAsync();
        Task<IEnumerable<Fi2SpatiSystem>> GetFi2SpatiSystemsAsync();
        Task<IEnumerable<Fi2Space>> GetFi2SpacesAsync();
        /// <summary>
        /// The two Update overloads are chosen at compile time by argument type; each returns a
        /// plain Task, so no updated entity comes back.
        /// </summary>
        Task Update(Fi2Case @case);
        Task Update(Fi2Order order);
        Task<Fi2Order> GetOrderAsync(string id);
    }
}
