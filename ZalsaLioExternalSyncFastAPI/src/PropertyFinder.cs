/*
 * Resolves an entity of one of five kinds to the fi2property it belongs to, moving up one parent
 * link per call. Find dispatches on the entity name. Structures, spati systems and spaces look up
 * their own record and recurse into Find with the parent's kind and id; cases pass this finder to
 * FindPropertyAsync; a property ends the walk. Each lookup first searches a per-kind in-memory
 * list and calls the FastAPI client only on a miss, adding any non-null result, so later lookups
 * reuse records already fetched. The Load methods can fill four of these lists in bulk before
 * searching.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.FastAPI.Api.Extensions;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure;

namespace ZalsaLio.ExternalSync.FastAPI
{
    public class PropertyFinder
    {
        private readonly Api.IFastApiClient _fastApiClient;
        /// <summary>
        /// Per-kind caches searched by Id with a linear scan; entries are only ever added, never
        /// removed or refreshed.
        /// </summary>
        private readonly List<Api.Schema.Fi2Property.Fi2Property> _fi2Properties;
        private readonly List<Api.Schema.Fi2Structure.Fi2Structure> _fi2Structures;
        private readonly List<Api.Schema.Fi2SpatiSystem.Fi2SpatiSystem> _fi2SpatiSystems;
        private readonly List<Api.Schema.Fi2Space.Fi2Space> _fi2Spaces;
        /// <summary>
        /// Cases have no bulk loader, so this list fills only through FindFi2Case.
        /// </summary>
        private readonly List<Api.Schema.Fi2Case.Fi2Case> _fi2Cases;

        /// <summary>
        /// Private, so instances come only from Create; every cache starts empty.
        /// </summary>
        private PropertyFinder(Api.IFastApiClient fastApiClient)
        {
            _fastApiClient = fastApiClient;
            _fi2Properties = new List<Api.Schema.Fi2Property.Fi2Property>();
            _fi2Structures = new List<Api.Schema.Fi2Structure.Fi2Structure>();
            _fi2SpatiSystems = new List<Api.Schema.Fi2SpatiSystem.Fi2SpatiSystem>();
            _fi2Spaces = new List<Api.Schema.Fi2Space.Fi2Space>();
            _fi2Cases = new List<Api.Schema.Fi2Case.Fi2Case>();
        }

        /// <summary>
        /// Appends the whole list returned by the API; calling it twice leaves duplicates, and
        /// lookups then return the first match.
        /// </summary>
        public async Task LoadFi2Properties()
        {
            _fi2Properties.AddRange(await _fastApiClient.GetFi2PropertiesAsync());
        }

        public async Task LoadFi2Structures()
        {
            _fi2Structures.AddRange(await _fastApiClient.GetFi2StructuresAsync());
        }
        
        public async Task LoadFi2SpatiSystems()
        {
            _fi2SpatiSystems.AddRange(await _fastApiClient.GetFi2SpatiSystemsAsync());
        }
        
        public async Task LoadFi2Spaces()
        {
            _fi2Spaces.AddRange(await _fastApiClient.GetFi2SpacesAsync());
        }

        /// <summary>
        /// Names must match these lowercase strings exactly, because the switch compares them
        /// ordinally. Any other name, including the null passed on when a parent object is missing,
        /// returns null. For example, a space whose parent object names fi2structure with id "7"
        /// resolves through FindFi2Structure("7"), then that structure's parent, until a
        /// fi2property or a miss ends the walk.
        /// </summary>
        public async Task<Api.Schema.Fi2Property.Fi2Property?> Find(string entityName, string entityId)
        {
            switch (entityName)
            {
                case "fi2property":
                    return await FindFi2Property(entityId);
                case "fi2structure":
                    return await FindFi2Structure(entityId);
                case "fi2spatisystem":
                    return await FindFi2SpatiSystem(entityId);
                case "fi2space": 
                    return await FindFi2Space(entityId);
                case "fi2case": 
                    return await FindFi2Case(entityId);
                default:
                    return null;
            }
        }

        /// <summary>
        /// A case is resolved through the FindPropertyAsync extension, which receives this finder,
        /// instead of recursing into Find directly.
        /// </summary>
        private async Task<Api.Schema.Fi2Property.Fi2Property?> FindFi2Case(string entityId)
        {
            var fi2Case = _fi2Cases.FirstOrDefault(x => x.Id == entityId);
            if (fi2Case is not null)
            {
                return await fi2Case.FindPropertyAsync(this);
            }

            fi2Case = await _fastApiClient.GetFi2CaseAsync(entityId);

            // A case the API does not return is not cached, so a later request for the same id
            // calls the API again.
            if (fi2Case is null)
            {
                return null;
            }

            _fi2Cases.Add(fi2Case);

            return await fi2Case.FindPropertyAsync(this);
        }

        private async Task<Api.Schema.Fi2Property.Fi2Property?> FindFi2Space(string entityId)
        {
            var fi2Space = _fi2Spaces.FirstOrDefault(x => x.Id == entityId);
            if (fi2Space is not null)
            {
                // A cached space skips the API and recurses straight into its parent. The
                // null-forgiving operators let a missing parent object reach Find as null, which
                // then returns null.
                return await this.Find(
                    fi2Space.Fi2SpaceParentobject?.Fi2Item!, 
                    fi2Space.Fi2SpaceParentobject?.Fi2ParentIds?.Fi2Id!);
            }

            fi2Space = await _fastApiClient.GetFi2SpaceAsync(entityId);

            if (fi2Space is null)
            {
                return null;
            }

            _fi2Spaces.Add(fi2Space);

            return await this.Find(
                fi2Space.Fi2SpaceParentobject?.Fi2Item!, 
                fi2Space.Fi2SpaceParentobject?.Fi2ParentIds?.Fi2Id!);
        }

        private async Task<Api.Schema.Fi2Property.Fi2Property?> FindFi2SpatiSystem(string entityId)
        {
            var fi2SpatiSystem = _fi2SpatiSystems.FirstOrDefault(x => x.Id == entityId);
            if (fi2SpatiSystem is not null)
            {
                return await this.Find(
                    fi2SpatiSystem.Fi2SpsysParentobject?.Fi2Item!, 
                    fi2SpatiSystem.Fi2SpsysParentobject?.Fi2ParentIds?.Fi2Id!);
            }

            fi2SpatiSystem = await _fastApiClient.GetFi2SpatiSystemAsync(entityId);

            if (fi2SpatiSystem is null)
            {
                return null;
            }

            _fi2SpatiSystems.Add(fi2SpatiSystem);

            return await this.Find(
                fi2SpatiSystem.Fi2SpsysParentobject?.Fi2Item!, 
                fi2SpatiSystem.Fi2SpsysParentobject?.Fi2ParentIds?.Fi2Id!);
        }

        private async Task<Api.Schema.Fi2Property.Fi2Property?> FindFi2Structure(string entityId)
        {
            var fi2Structure = _fi2Structures.FirstOrDefault(x => x.Id == entityId);
            if (fi2Structure is not null)
            {
                return await this.Find(
                    fi2Structure.Fi2StructParentobject?.Fi2Item!, 
                    fi2Structure.Fi2StructParentobject?.Fi2ParentIds?.Fi2Id!);
            }

            fi2Structure = await _fastApiClient.GetFi2StructureAsync(entityId);
            
            if (fi2Structure is null)
            {
                return null;
            }

            _fi2Structures.Add(fi2Structure);

            return await this.Find(
                fi2Structure.Fi2StructParentobject?.Fi2Item!, 
                fi2Structure.Fi2StructParentobject?.Fi2ParentIds?.Fi2Id!);
        }

        private async Task<Api.Schema.Fi2Property.Fi2Property?> FindFi2Property(string entityId)
        {
            // Properties end the recursion: the record itself is the result.
            var fi2Property = _fi2Properties.FirstOrDefault(x => x.Id == entityId);
            if (fi2Property is not null)
            {
                return fi2Property;
            }

            fi2Property = await _fastApiClient.GetFi2PropertyAsync(entityId);

            if (fi2Property is null)
            {
                return null;
            }

            _fi2Properties.Add(fi2Property);

            return fi2Property;
        }

        /// <summary>
        /// The only way to get an instance; the caller supplies the FastAPI client used on every
        /// cache miss.
        /// </summary>
        public static PropertyFinder Create(Api.IFastApiClient fastApiClient) => new(fastApiClient);
    }
}
