/*
 * Keeps stored geo shapes in step with incoming shape models. Resources are looked up from the
 * model's identity column, identity value and mapping fields. Each incoming shape is then matched
 * against each found resource to add, update or delete stored shapes. ReSync truncates the stored
 * shapes in one repository call. GeoShapeDto and ResourceDto adapt the incoming model and the
 * looked-up resource to the repository's DTO interfaces.
 */
using System.Linq;
using ZalsaLio.Core.Infrastructure.Geofencing;
using ZalsaLio.Core.Infrastructure.Resource;
using ZalsaLio.Core.Services.Geofencing;

namespace ZalsaLio.Services.GeofencingService
{
    public class GeofencingService : IGeofencingService
    {
        private readonly IGeofencingRepository _geofencingRepository;
        private readonly IResourceRepository _resourceRepository;

        public GeofencingService(IGeofencingRepository geofencingRepository, IResourceRepository resourceRepository)
        {
            _geofencingRepository = geofencingRepository;
            _resourceRepository = resourceRepository;
        }

        public void AddGeoShapes(IGeoShapeModel geoShapeModel)
        {
            var resources = _resourceRepository.GetResource(new ResourceDto(geoShapeModel)).ToList();

            // With no matching resource nothing is written.
            if (!resources.Any()) return;

            foreach (var resource in resources)
            {
                foreach (var geoShape in geoShapeModel.GeoShapes)
                {
                    // Looked up once per resource and shape pair, so 2 resources and 3 shapes make
                    // 6 lookups.
                    var existingGeoShapeId = _geofencingRepository.GetExistingGeoShapeId(geoShape.GeoShapeIdentifier, resource.ResourceId);

                    // A new shape is added only when it is not stored yet for this resource and
                    // its identifier equals the resource's own GeoShapeIdentifier; other unstored
                    // shapes are skipped.
                    if (!existingGeoShapeId.HasValue && geoShape.GeoShapeIdentifier == resource.GeoShapeIdentifier)
                    {
                        _geofencingRepository.AddGeoShape(new GeoShapeDto(geoShapeModel.SourceUrl, resource, geoShape));
                    }

                    // An already stored shape gets the new WKT and source URL whether or not its
                    // identifier matches the resource's own identifier.
                    if (existingGeoShapeId.HasValue)
                    {
                        _geofencingRepository.UpdateGeoShape(existingGeoShapeId.Value, geoShape.GeoShapeAsWkt, geoShapeModel.SourceUrl);
                    }
                }
            }
        }

        public void DeleteGeoShape(IGeoShapeModel model)
        {
            var resources = _resourceRepository.GetResource(new ResourceDto(model)).ToList();

            foreach (var resource in resources)
            {
                foreach (var geoShape in model.GeoShapes)
                {
                    // Issued for every resource and shape pair without first checking that the
                    // shape exists.
                    _geofencingRepository.DeleteGeoShape(geoShape.GeoShapeIdentifier, resource.ResourceId);
                }
            }
        }

        public void ReSync()
        {
            _geofencingRepository.TruncateGeoShapes();
        }
    }

    public class GeoShapeDto : IGeoShapeDto
    {
        private readonly IResourceDtoResult _resource;
        private readonly Core.Types.Geofencing.GeoShape _geoShape;

        public GeoShapeDto(string url, IResourceDtoResult resource, Core.Types.Geofencing.GeoShape geoShape)
        {
            SourceUrl = url;
            _resource = resource;
            _geoShape = geoShape;
        }

        public string GeoShapeId => _geoShape.GeoShapeIdentifier;

        public string GeoShapeAsWkt => _geoShape.GeoShapeAsWkt;

        /// <summary>
        /// Null when no resource is given; otherwise the resource type cast to a nullable int.
        /// </summary>
        public int? ResourceType => (int?) _resource?.ResourceType;

        public int? ResourceId => _resource?.ResourceId;

        public string SourceUrl { get; }
    }

    public class ResourceDto : IResourceDto
    {
        private readonly IGeoShapeModel _geoShapeModel;

        public ResourceDto(IGeoShapeModel geoShapeModel)
        {
            _geoShapeModel = geoShapeModel;
        }

        public string IdentityColumnName => _geoShapeModel.IdentityColumnName;

        public string IdentityValue => _geoShapeModel.IdentityValue;

        /// <summary>
        /// ToList copies the field names on each read, so every read returns a new list.
        /// </summary>
        public System.Collections.Generic.IEnumerable<string> MappingFields => _geoShapeModel.MappingFields.ToList();
    }
}
