/*
 * Pushes local vehicles and GPS trips to the Next API and builds a readable run report. Run
 * exports vehicles first: each vehicle with a license plate is matched to a Next resource by
 * registration number and is then updated when its local copy is newer, skipped, or created with a
 * zero-consumption fuel row, and the new resource id is stored back on the vehicle. If trip export
 * is enabled, each updated trip becomes a despatch on a regular or an additional workorder, chosen
 * by whether the workorder number in the trip's reference is numeric, and a workorder row is then
 * created or updated for it. Lookup lists, per-resource fuel settings, the set of checked
 * resources and the report buffer live in instance fields that are never cleared, so a second Run
 * on the same instance reuses them and appends to the same report.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.GpsTrips;
using ZalsaLio.Core.Infrastructure.Vehicle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;
using ZalsaLio.ExternalSync.Next.ApiClient;
using ZalsaLio.ExternalSync.Next.ApiClient.Models;

namespace ZalsaLio.ExternalSync.Next.Export
{
    public class NextExportVehiclesSyncProvider : BaseExternalSync
    {
        private readonly NextSyncConfig _config;
        private readonly NextApi _api;
        private readonly ILogger<NextExportVehiclesSyncProvider> _logger;
        private readonly IVehicleRepository _vehicleRepository;
        private readonly IGpsTripsRepository _tripsRepository;
        /// <summary>
        /// Despatch fuel settings keyed by Next resource id, filled by GetDespatchFuel so that each
        /// resource's fuel rows are fetched and resolved at most once per instance.
        /// </summary>
        private readonly Dictionary<int, NextDespatchFuel> _despatchFuels = new Dictionary<int, NextDespatchFuel>();
        /// <summary>
        /// Resource ids already handled by EnsureResourceTypes; once an id is here the resource is
        /// skipped, even if saving its types failed.
        /// </summary>
        private readonly HashSet<int> _resourcesWithTypes = new HashSet<int>();
        /// <summary>
        /// Lookup lists loaded lazily from Next by the Get methods below; null means not fetched
        /// yet.
        /// </summary>
        private List<NextItemUnit> _itemUnits;
        private List<NextNamedType> _measuringMethodTypes;
        private List<NextNamedType> _transportationTypes;
        /// <summary>
        /// Report buffer written by every method; it goes to the logger only at the end of a Run
        /// that does not throw.
        /// </summary>
        private readonly StringBuilder _sb = new StringBuilder();

        public NextExportVehiclesSyncProvider(
            NextSyncConfig config, NextApi api, ILogger<NextExportVehiclesSyncProvider> logger, IVehicleRepository vehicleRepository, IGpsTripsRepository tripsRepository)
        {
            _config = config;
            _api = api;
            _logger = logger;
            _vehicleRepository = vehicleRepository;
            _tripsRepository = tripsRepository;
        }

        /// <summary>
        /// Blocks on the async vehicle export, then on the trip export if it is enabled. Failures
        /// for single vehicles or trips are caught inside those methods and do not reach here; an
        /// exception that does escape is added to the report, logged with its stack and rethrown,
        /// so the info-level report is not logged on that path. CompletedWithChanges is returned
        /// whenever no exception escapes, even if nothing was exported.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            var watch = Stopwatch.StartNew();

            try
            {
                _sb.AppendLine($"NextExportVehiclesSyncProvider: running for company {_config.CompanyId} ...");

                ExportVehicles().GetAwaiter().GetResult();

                if(_config.ExportGpsTrips)
                {
                    ExportTrips().GetAwaiter().GetResult();
                }
                else
                {
                    _sb.AppendLine($"    Export Trips ... Disabled!");
                }
            }
            catch (Exception ex)
            {
                _sb.AppendLine($"!!! An Error occurred: { ex.Message }");
                _logger.LogError(ex, $"NextExportVehiclesSyncProvider: An error occurred: { ex.Message }");
                throw;
            }

            _sb.AppendLine($"Total duration:  {watch.Elapsed}");

            _logger.LogInformation(_sb.ToString());

            return CompletedWithChanges();
        }

        /// <summary>
        /// Loads the company's vehicles that have a license plate and, only if there are any, the
        /// full Next resource list once, then handles each vehicle in its own try block. Returns
        /// false only when there are no vehicles, in which case no API call is made; otherwise it
        /// returns true regardless of per-vehicle failures.
        /// </summary>
        private async Task<bool> ExportVehicles()
        {
            var watch = Stopwatch.StartNew();
            _sb.AppendLine($"    Export Vehicles ...");
            var vehicles = (await _vehicleRepository
                .ByCompanyWithLicensePlate(_config.Company)
                .ConfigureAwait(false))
                .ToList();

            _sb.AppendLine($"        Vehicles: {vehicles.Count}");

            if(vehicles.Count == 0)
            {
                return false;
            }

            var resources = await _api.GetResources();
            _sb.AppendLine($"        Resources: {resources.Count}");

            foreach (var vehicle in vehicles)
            {
                try
                {
                    // Matching is exact, case-sensitive string equality of registration number and
                    // license plate; if several resources share a number, only the first one
                    // returned is used.
                    var resource = resources.FirstOrDefault(r => r.RegistrationNo == vehicle.str_licenseplate);
                    if(resource != null)
                    {
                        // Example: a vehicle modified at 10:05 whose resource changed at 10:00 is
                        // updated; a vehicle with no modification time always counts as up to
                        // date. The update also sends the Active flag, so an existing resource can
                        // be deactivated this way.
                        if(vehicle.time_modified.HasValue && vehicle.time_modified.Value > resource.Changed)
                        {
                            _sb.AppendLine($"        Vehicle '{vehicle.str_licenseplate}': updating.'");
                            var newResourceData = VehicleToResource(vehicle);
                            await _api.UpdateResource(resource.Id, newResourceData);
                            continue;
                        }
                        else
                        {
                            _sb.AppendLine($"        Vehicle '{vehicle.str_licenseplate}': up to date.'");
                            continue;
                        }
                    }

                    // Inactive vehicles are only skipped when no resource matches; a null status
                    // counts as 0, so a vehicle with null status that is not deleted is created.
                    if(vehicle.int_status.GetValueOrDefault(0) != 0 || vehicle.Deleted)
                    {
                        _sb.AppendLine($"        Vehicle '{vehicle.str_licenseplate}': inactive. Do not create.'");
                        continue;
                    }

                    _sb.AppendLine($"        Vehicle '{vehicle.str_licenseplate}': creating.'");

                    var newResource = VehicleToResource(vehicle);
                    // The resource returned by the API replaces the local one because its
                    // Next-assigned Id is needed for the stored external id and for the fuel row.
                    newResource = await _api.AddResource(newResource);
                    await _vehicleRepository.SetExternalIdAndSystem(vehicle.id, $"{newResource.Id}", "Next");

                    // A new resource gets one fuel row with the mapped fuel type, consumption 0
                    // and the built-in kilometer measuring unit; GetDespatchFuel later warns about
                    // the zero consumption when trips use this resource.
                    var resourceFuel = new NextResourceFuelBase()
                    {
                        ResourceId = newResource.Id,
                        FuelTypeId = FuelTypeToNext(vehicle.int_fueltype),
                        Consumption = 0.0M,
                        MeasureItemUnitId = NextItemUnitResolver.BuiltInKilometerId
                    };

                    await _api.AddResourceFuel(resourceFuel);
                }
                catch (Exception ex)
                {
                    // The catch covers a single vehicle, so the loop goes on; if AddResource
                    // already succeeded, the resource stays in Next even when storing its id or
                    // adding its fuel row failed.
                    var exceptionData = ex.ToMelroroJsonSafe(true);
                    _sb.AppendLine($"        !!! An Error processing vehicle '{vehicle.str_licenseplate}': { ex.Message }\n{exceptionData}");
                    _logger.LogError(ex, $"NextExportVehiclesSyncProvider: Error exporting vehicle '{vehicle.str_licenseplate}': { ex.Message }\n{exceptionData}");
                }
            }

            _sb.AppendLine($"    Duration:  {watch.Elapsed}");

            return true;
        }

        /// <summary>
        /// Lists trips updated since the configured FetchFrom for the company and, if there are
        /// any, loads the Next resources once. Each trip is handled in its own try block, and any
        /// exception becomes an ERROR line in the report. Returns false only when there are no
        /// trips.
        /// </summary>
        private async Task<bool> ExportTrips()
        {
            var watch = Stopwatch.StartNew();
            _sb.AppendLine($"    Export Trips ...");
            var trips = _tripsRepository.ListUpdatedTrips(_config.FetchFrom, _config.CompanyId);

            _sb.AppendLine($"        Trips: {trips.Count()}");

            if (trips.Count == 0)
            {
                return false;
            }

            var resources = await _api.GetResources();
            _sb.AppendLine($"        Resources: {resources.Count}");

            foreach (var trip in trips)
            {
                try
                {
                    _sb.AppendLine($"        Trip ID={trip.Id}");

                    // The workorder, vehicle and driver references, plus a numeric driver id, are
                    // all required before any API call; if one is missing, only this trip is
                    // aborted.
                    if (trip.WorkorderExternalReference == null)
                    {
                        throw new Exception($"Workorder ID={trip.WorkorderId} has undefined ExternalReference.");
                    }
                    if (trip.VehicleExternalReference == null)
                    {
                        throw new Exception($"Vehicle ID={trip.VehicleId} has undefined ExternalId.");
                    }
                    if (trip.DriverExternalId == null)
                    {
                        throw new Exception($"Salesman ID={trip.DriverId} has undefined ExternalId.");
                    }

                    if (!int.TryParse(trip.DriverExternalId, out int nextUserId))
                    {
                        throw new Exception($"Salesman ID={trip.DriverId} has invalid ExternalId: {trip.DriverExternalId}");
                    }

                    // The vehicle reference is compared with the resource Id formatted as a
                    // string, so "42" matches Id 42 but "042" does not.
                    var resource = resources.FirstOrDefault(r => $"{r.Id}" == trip.VehicleExternalReference)
                        ?? throw new Exception($"Resource ID={trip.VehicleExternalReference} was not found (from Vehicle ID={trip.VehicleId}, LicensePlate='{trip.VehicleLicensePlate}').");

                    // Runs before mapping so that ToDespatch receives the resource with any
                    // measuring method and transportation type ids that EnsureResourceTypes filled
                    // in.
                    await EnsureResourceTypes(resource);

                    var despatchFuel = await GetDespatchFuel(resource.Id, trip.VehicleFuelType);

                    var despatch = NextDespatchMapper.ToDespatch(trip, resource, nextUserId, despatchFuel);

                    // The workorder reference must have the form "project:number"; for example
                    // "P100:17" gives project "P100" and number "17".
                    if (!ParseWorkorderExternalReference(trip.WorkorderExternalReference, out string projectNumber, out string workorderNumber))
                    {
                        throw new Exception($"Invalid workorder ExternalReference: '{trip.WorkorderExternalReference}'");
                    }

                    // A numeric number selects a regular workorder, looked up by its integer
                    // value; a value such as "17A" takes the additional-workorder branch with the
                    // number kept as a string.
                    if (int.TryParse(workorderNumber, out int workOrderNo))
                    {
                        // A trip with an ExternalId was exported before: its stored "id:id" pair
                        // names the existing despatch, which is updated unless Next reports it as
                        // locked.
                        if (trip.ExternalId != null)
                        {
                            if(!ParseTripExternalReference(trip.ExternalId, out int workorderId, out int despatchId))
                            {
                                throw new Exception($"Invalid trip ExternalId: '{trip.ExternalId}'");
                            }

                            var nextDespatch = await _api.GetWorkorderDespatch(workorderId, despatchId);
                            if (nextDespatch.Locked)
                            {
                                _sb.AppendLine($"            Workorder Despatch ID={despatchId} is locked (delivery note {nextDespatch.DeliverynoteNo}). Not updated.");
                                // continue also skips the workorder row, so nothing for this trip
                                // changes in Next while the despatch is locked.
                                continue;
                            }

                            var updatedDespatch = await _api.UpdateWorkorderDespatch(workorderId, despatchId, despatch);
                            _sb.AppendLine($"            Workorder Updated.");

                            await CreateOrUpdateWorkorderRow(trip, workorderId, updatedDespatch.Id, resource.Id, nextUserId, despatch.PerformedDate);
                        }
                        else
                        {
                            // First export: find the workorder, add the despatch and save
                            // "workorderId:despatchId" on the trip so later runs take the update
                            // path; for example, workorder 310 and despatch 9001 are stored as
                            // "310:9001".
                            var nextWorkorder = await _api.GetWorkorder(projectNumber, workOrderNo)
                                ?? throw new Exception("Next Workorder does not exist.");

                            var nextDespatch = await _api.AddWorkorderDespatch(nextWorkorder.Id, despatch);
                            // The trip is marked as exported before the workorder row step, so a
                            // failure in that step does not cause a second despatch on the next
                            // run.
                            _tripsRepository.UpdateExternalFields(trip.Id, $"{nextWorkorder.Id}:{nextDespatch.Id}", "Next");
                            _sb.AppendLine($"            Workorder Despatch Created.");

                            await CreateOrUpdateWorkorderRow(trip, nextWorkorder.Id, nextDespatch.Id, resource.Id, nextUserId, despatch.PerformedDate);
                        }
                    }
                    else
                    {
                        // Same update-or-create flow as the regular branch above, using the
                        // additional-workorder endpoints and the same stored reference format.
                        if (trip.ExternalId != null)
                        {
                            if (!ParseTripExternalReference(trip.ExternalId, out int despatchId, out int workorderId))
                            {
                                throw new Exception($"Invalid trip ExternalId: '{trip.ExternalId}'");
                            }

                            var nextDespatch = await _api.GetAdditionalWorkorderDespatch(despatchId, workorderId);
                            if (nextDespatch.Locked)
                            {
                                _sb.AppendLine($"            Additional Workorder Despatch ID={workorderId} is locked (delivery note {nextDespatch.DeliverynoteNo}). Not updated.");
                                continue;
                            }

                            var updatedDespatch = await _api.UpdateAdditionalWorkorderDespatch(despatchId, workorderId, despatch);
                            _sb.AppendLine($"            Additional Workorder Despatch Updated.");

                            await CreateOrUpdateWorkorderRow(trip, despatchId, updatedDespatch.Id, resource.Id, nextUserId, despatch.PerformedDate);
                        }
                        else
                        {
                            var nextWorkorder = await _api.GetAdditionalWorkorder(projectNumber, workorderNumber)
                                ?? throw new Exception("Next Additional Workorder does not exist.");

                            var nextDespatch = await _api.AddAdditionalWorkorderDespatch(nextWorkorder.Id, despatch);
                            _tripsRepository.UpdateExternalFields(trip.Id, $"{nextWorkorder.Id}:{nextDespatch.Id}", "Next");
                            _sb.AppendLine($"            Additional Workorder Despatch Created.");

                            await CreateOrUpdateWorkorderRow(trip, nextWorkorder.Id, nextDespatch.Id, resource.Id, nextUserId, despatch.PerformedDate);
                        }
                    }
                }
                catch (Exception ex)
                {
                    _sb.AppendLine($"            ERROR!!! {ex.Message}");

                    // Key/value pairs attached to the exception are written as indented JSON under
                    // the error line to give the report more context.
                    if(ex.Data != null && ex.Data.Count > 0)
                    {
                        var options = new JsonSerializerOptions { WriteIndented = true };
                        _sb.AppendLine(JsonSerializer.Serialize(ex.Data, options));
                    }
                }
            }

            _sb.AppendLine($"    Duration:  {watch.Elapsed}");

            return true;
        }

        /// <summary>
        /// Without a standard article for the resource, the row step is skipped with an ERROR line
        /// but no exception, so the trip still counts as exported. Otherwise it fetches the row
        /// tied to this workorder and despatch and either creates one or overwrites the fields of
        /// the existing one. In both cases Quantity is 1 and UsedQuantity is the trip distance, or
        /// 0 when the distance is unknown.
        /// </summary>
        private async Task CreateOrUpdateWorkorderRow(GpsTripModel trip, int workorderId, int despatchId, int resourceId, int userId, string performedDate)
        {
            var resourceArticle = await _api.GetStandardResourceArticle(resourceId);
            if (resourceArticle == null)
            {
                _sb.AppendLine($"            ERROR!!! Resource ID={resourceId} DOES NOT HAVE a standard article!!!");
                return;
            }

            var workorderRow = await _api.GetWorkorderRowForDespatch(workorderId, despatchId);
            if (workorderRow == null)
            {
                var newWorkorderRow = new NextWorkorderRowBase()
                {
                    WorkorderId = workorderId,
                    WorkorderDespatchId = despatchId,
                    PerformedUserId = userId,
                    ResourceId = resourceId,
                    CodeNo = resourceArticle.ArticleNo,
                    Description = resourceArticle.Description,
                    DeliveryDate = performedDate,
                    PerformedDate = performedDate,
                    ItemUnitId = resourceArticle.ItemUnitId,
                    Quantity = 1,
                    UsedQuantity = trip.Distance.GetValueOrDefault(0)
                };

                await _api.AddWorkorderRow(newWorkorderRow, resourceArticle.ArticleId);
                _sb.AppendLine($"            workorderRow created.");
            }
            else
            {
                // Only these fields are overwritten; any other values on the fetched row are sent
                // back unchanged.
                workorderRow.PerformedUserId = userId;
                workorderRow.ResourceId = resourceId;
                workorderRow.CodeNo = resourceArticle.ArticleNo;
                workorderRow.Description = resourceArticle.Description;
                workorderRow.DeliveryDate = performedDate;
                workorderRow.PerformedDate = performedDate;
                workorderRow.ItemUnitId = resourceArticle.ItemUnitId;
                workorderRow.Quantity = 1;
                workorderRow.UsedQuantity = trip.Distance.GetValueOrDefault(0);

                await _api.UpdateWorkorderRow(workorderRow, resourceArticle.ArticleId);
                _sb.AppendLine($"            workorderRow updated.");
            }
        }

        /// <summary>
        /// Returns true only for a non-blank value with exactly one colon and a non-blank part on
        /// each side; "P1:", "P1:2:3" and a blank string all fail. The parts are not trimmed, so
        /// "P1: 17" yields " 17", which int.TryParse still accepts.
        /// </summary>
        private static bool ParseWorkorderExternalReference(string value, out string projectNumber, out string workorderNumber)
        {
            projectNumber = null;
            workorderNumber = null;

            if (string.IsNullOrWhiteSpace(value))
            {
                return false;
            }

            var split = value.Split(':');

            if (split.Length != 2)
            {
                return false;
            }

            if (string.IsNullOrWhiteSpace(split[0]) || string.IsNullOrWhiteSpace(split[1]))
            {
                return false;
            }

            projectNumber = split[0];
            workorderNumber = split[1];
            return true;
        }

        /// <summary>
        /// Splits "a:b" into two integers, for example "310:9001" into 310 and 9001; "310" or
        /// "310:x" returns false with both outputs left at -1. The value must not be null, because
        /// Split is called on it directly.
        /// </summary>
        private static bool ParseTripExternalReference(string value, out int workorderId, out int despatchId)
        {
            workorderId = -1;
            despatchId = -1;

            var split = value.Split(':');
            if (split.Length != 2)
            {
                return false;
            }

            if (!int.TryParse(split[0], out int woId))
            {
                return false;
            }

            if (!int.TryParse(split[1], out int dspId))
            {
                return false;
            }

            workorderId = woId;
            despatchId = dspId;
            return true;
        }

        /// <summary>
        /// Maps the local fuel type code to a Next fuel type id. Several codes share an id; for
        /// example, 4, 6 and 8 all give -10. Null and unknown codes take the default, which is the
        /// same value returned for 0, 2 and 5.
        /// </summary>
        private static int FuelTypeToNext(int? fuelType)
        {
            switch (fuelType)
            {
                case 0:
                    return -2;
                case 1:
                    return -4;
                case 2:
                    return -2;
                case 3:
                    return -9;
                case 4:
                    return -10;
                case 5:
                    return -2;
                case 6:
                    return -10;
                case 7:
                    return -5;
                case 8:
                    return -10;
                default:
                    return -2;
            }
        }

        /// <summary>
        /// Fetched once per instance; the count goes into the report only on that first fetch.
        /// </summary>
        private async Task<List<NextItemUnit>> GetItemUnits()
        {
            if (_itemUnits == null)
            {
                _itemUnits = await _api.ListItemUnits();
                _sb.AppendLine($"        Item units: {_itemUnits.Count}");
            }
            return _itemUnits;
        }

        private async Task<List<NextNamedType>> GetMeasuringMethodTypes()
        {
            if (_measuringMethodTypes == null)
            {
                _measuringMethodTypes = await _api.ListMeasuringMethodTypes();
            }
            return _measuringMethodTypes;
        }

        private async Task<List<NextNamedType>> GetTransportationTypes()
        {
            if (_transportationTypes == null)
            {
                _transportationTypes = await _api.ListTransportationTypes();
            }
            return _transportationTypes;
        }

        /// <summary>
        /// Throws, listing the available types, when no standard estimate exists; that fails only
        /// the current trip.
        /// </summary>
        private async Task<NextNamedType> GetStandardEstimate()
        {
            var types = await GetMeasuringMethodTypes();
            return NextDespatchMapper.FindStandardEstimate(types)
                ?? throw new Exception($"Next measuring method StandardEstimate was not found. Available: {DescribeTypes(types)}");
        }

        /// <summary>
        /// Prefers the road type and falls back to the first listed type with a warning; it throws
        /// only when Next returns no types at all.
        /// </summary>
        private async Task<NextNamedType> GetRoadTransportation()
        {
            var types = await GetTransportationTypes();
            var type = NextDespatchMapper.FindRoadTransportation(types);
            if (type != null)
            {
                return type;
            }

            type = types.FirstOrDefault()
                ?? throw new Exception("Next has no transportation types.");
            _sb.AppendLine($"            WARNING: Next has no road transportation type, using '{type.Name}'. Available: {DescribeTypes(types)}");
            return type;
        }

        /// <summary>
        /// Formats types as, for example, "1='A', 2='B'" for use in warnings and exceptions.
        /// </summary>
        private static string DescribeTypes(IEnumerable<NextNamedType> types)
        {
            return string.Join(", ", types.Select(t => $"{t.Id}='{t.Name}'"));
        }

        private async Task EnsureResourceTypes(NextResource resource)
        {
            // Next only calculates fuel consumption and CO2 for a despatch when the resource
            // has a measuring method (e.g. StandardEstimate) and a transportation type configured.
            if (_resourcesWithTypes.Contains(resource.Id))
            {
                return;
            }

            // When both ids are set, nothing is changed; a measuring method other than the
            // standard estimate only produces a warning.
            if (resource.MeasuringMethodId.HasValue && resource.TransportationTypeId.HasValue)
            {
                var measuringMethod = NextDespatchMapper.FindStandardEstimate(await GetMeasuringMethodTypes());
                if (measuringMethod != null && resource.MeasuringMethodId != measuringMethod.Id)
                {
                    _sb.AppendLine($"            WARNING: Resource ID={resource.Id} does not use measuring method '{measuringMethod.Name}'. Next does not calculate fuel consumption or CO2 for its despatches.");
                }
                _resourcesWithTypes.Add(resource.Id);
                return;
            }

            // Only the missing ids are sent, and an id that is already set goes as null. Example:
            // a resource with measuring method 4 and no transportation type sends {null, roadId}
            // and keeps 4 locally. A failure to load the lookup types throws here, before the id
            // is recorded, so a later trip tries again.
            var types = new NextResourceTypes()
            {
                MeasuringMethodId = resource.MeasuringMethodId.HasValue ? (int?)null : (await GetStandardEstimate()).Id,
                TransportationTypeId = resource.TransportationTypeId.HasValue ? (int?)null : (await GetRoadTransportation()).Id
            };

            resource.MeasuringMethodId = resource.MeasuringMethodId ?? types.MeasuringMethodId;
            resource.TransportationTypeId = resource.TransportationTypeId ?? types.TransportationTypeId;
            // The id is recorded before saving, so a failed save is reported once as a warning and
            // not retried by this instance; the trip still goes on with the filled-in ids.
            _resourcesWithTypes.Add(resource.Id);

            _sb.AppendLine($"            Resource ID={resource.Id}: no measuring method or transportation type in Next. Using measuring method ID={resource.MeasuringMethodId}, transportation type ID={resource.TransportationTypeId}.");

            try
            {
                await _api.UpdateResourceTypes(resource.Id, types);
                _sb.AppendLine($"            Resource ID={resource.Id}: measuring method and transportation type saved.");
            }
            catch (Exception ex)
            {
                _sb.AppendLine($"            WARNING: Resource ID={resource.Id}: could not save measuring method and transportation type: {ex.Message}");
            }
        }

        /// <summary>
        /// The result is cached per resource, so the fuel type of the first trip's vehicle decides
        /// for every later trip on the same resource. It picks the fuel row whose type matches the
        /// vehicle's mapped type, or else the first row, and repairs that row's measure unit.
        /// MeasuredInHours is true only when that row uses the built-in hour unit, and false when
        /// there is no fuel row.
        /// </summary>
        private async Task<NextDespatchFuel> GetDespatchFuel(int resourceId, int? vehicleFuelType)
        {
            if (_despatchFuels.TryGetValue(resourceId, out var cached))
            {
                return cached;
            }

            var units = await GetItemUnits();
            int vehicleFuelTypeId = FuelTypeToNext(vehicleFuelType);

            var fuels = await _api.ListResourceFuels(resourceId);
            var fuel = fuels.FirstOrDefault(f => f.FuelTypeId == vehicleFuelTypeId) ?? fuels.FirstOrDefault();
            if (fuel != null)
            {
                fuel = await RepairResourceFuelMeasureUnit(fuel);
            }

            if (fuel == null)
            {
                _sb.AppendLine($"            WARNING: Resource ID={resourceId} has no fuel row in Next. Fuel consumption and CO2 stay empty.");
            }
            else if (fuel.Consumption == 0)
            {
                _sb.AppendLine($"            WARNING: Resource ID={resourceId} has fuel consumption 0 in Next (Resource Fuel ID={fuel.Id}). Fuel consumption and CO2 are 0.");
            }

            // Without a fuel row, the vehicle's mapped type is used instead; for example, local
            // code 3 gives -9.
            int fuelTypeId = fuel?.FuelTypeId ?? vehicleFuelTypeId;

            // The row's own consumption unit is kept unless it is missing or is the piece unit; in
            // those cases a unit is resolved from the fuel type, and if none is found this trip
            // fails.
            var consumptionUnit = NextItemUnitResolver.ById(units, fuel?.ConsumptionUnitId);
            if (consumptionUnit == null || NextItemUnitResolver.Is(consumptionUnit, NextItemUnitResolver.Piece))
            {
                consumptionUnit = NextItemUnitResolver.Find(units, NextItemUnitResolver.FuelConsumptionUnitCodes(fuelTypeId))
                    ?? throw new Exception($"No Next item unit was found for the fuel consumption of fuel type ID={fuelTypeId} (Resource ID={resourceId}).");
            }

            var despatchFuel = new NextDespatchFuel()
            {
                FuelTypeId = fuelTypeId,
                ConsumptionItemUnitId = consumptionUnit.Id,
                MeasuredInHours = fuel?.MeasureItemUnitId == NextItemUnitResolver.BuiltInHourId
            };

            _despatchFuels[resourceId] = despatchFuel;
            return despatchFuel;
        }

        /// <summary>
        /// Asks the resolver for the built-in unit that matches the row's current measure unit. If
        /// it is already that unit, the row is returned without an API call. Otherwise the passed
        /// row is changed before it is saved, and the API's copy is returned; if the save throws,
        /// the current trip fails.
        /// </summary>
        private async Task<NextResourceFuel> RepairResourceFuelMeasureUnit(NextResourceFuel fuel)
        {
            var units = await GetItemUnits();
            var current = NextItemUnitResolver.ById(units, fuel.MeasureItemUnitId);
            int builtInMeasureId = NextItemUnitResolver.BuiltInMeasureItemUnitId(fuel.MeasureItemUnitId, current);
            if (builtInMeasureId == fuel.MeasureItemUnitId)
            {
                return fuel;
            }

            var previousName = current?.Name ?? $"ID={fuel.MeasureItemUnitId}";
            fuel.MeasureItemUnitId = builtInMeasureId;
            var updated = await _api.UpdateResourceFuel(fuel.Id, fuel);
            _sb.AppendLine($"            Resource Fuel ID={fuel.Id}: measure unit changed from '{previousName}' to built-in unit ID={builtInMeasureId}.");
            return updated;
        }

        /// <summary>
        /// Builds a new resource from scratch for both create and update, using the license plate
        /// as both registration number and resource number. Environmental class, measuring method
        /// and transportation type are left null here; EnsureResourceTypes fills in missing types
        /// during trip export.
        /// </summary>
        private static NextResource VehicleToResource(VehicleModel vehicle)
        {
            var newData = new NextResource();
            // Negation of the inactive rule in ExportVehicles: a status of null or 0 on a vehicle
            // that is not deleted gives Active true.
            newData.Active = !(vehicle.int_status.GetValueOrDefault(0) != 0 || vehicle.Deleted);
            newData.Description = vehicle.str_name;
            newData.RegistrationNo = vehicle.str_licenseplate;
            newData.ResourceNo = vehicle.str_licenseplate;
            newData.Make = vehicle.str_brand;
            newData.Model = vehicle.str_model;
            newData.EnvironmentalClassId = null;
            newData.MeasuringMethodId = null;
            newData.TransportationTypeId = null;

            return newData;
        }
    }
}
