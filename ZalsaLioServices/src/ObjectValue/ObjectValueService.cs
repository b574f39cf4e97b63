/*
 * Resolves the stored value of a named property for a given number by delegating directly to the
 * object value repository. A null number is passed through unchanged.
 */
using ZalsaLio.Core.Infrastructure.ObjectValue;
using ZalsaLio.Core.Services.ObjectValue;

namespace ZalsaLio.Services.ObjectValue
{
    public class ObjectValueService : IObjectValueService
    {
        private readonly IObjectValueRepository _objectValueRepository;

        public ObjectValueService(IObjectValueRepository objectValueRepository)
        {
            _objectValueRepository = objectValueRepository;
        }

        public string GetValueFromNo(string propertyName, int? no)
        {
            return _objectValueRepository.GetValueFromNo(propertyName, no);
        }
    }
}
