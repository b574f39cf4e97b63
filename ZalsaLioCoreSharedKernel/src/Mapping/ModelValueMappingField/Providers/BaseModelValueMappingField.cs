/*
 * Base for fields that either carry a value to apply or defer to the caller: GetValueOrDefault
 * returns the stored value only when shouldOverride was true, otherwise the caller's default.
 */
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers
{
    public abstract class BaseModelValueMappingField<T> : IModelValueMappingField<T>
    {
        private readonly T _value;
        private readonly bool _shouldOverride;

        protected BaseModelValueMappingField(bool shouldOverride, T value)
        {
            _shouldOverride = shouldOverride;
            _value = value;
        }

        public virtual T GetValueOrDefault(T defaultValue)
        {
            if (!_shouldOverride)
                return defaultValue;

            return _value;
        }
    }
}
