/*
 * Adapts a service-layer coordinate model to the Api coordinate interface by forwarding every
 * property read to the wrapped model, so changes to the model's settable properties show through.
 */
using ZalsaLio.BackgroundWorkers.SpeedLimit.Api;

namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Service
{
    public class CoordinateDto : ICoordinateDto
    {
        private readonly ICoordinateModel _coordinateModel;

        public CoordinateDto(ICoordinateModel coordinateModel)
        {
            _coordinateModel = coordinateModel;
        }

        public long Id => _coordinateModel.Id;
        public decimal Longitude => _coordinateModel.Longitude;
        public decimal Latitude => _coordinateModel.Latitude;
    }
}
