namespace ZalsaLio.Core.Infrastructure.ObjectValue
{
    /// <summary>
    /// Handles the object of objecttype = 'value'
    /// </summary>
    public interface IObjectValueRepository
    {
        /// <summary>
        ///  Get a no of the value
        /// </summary>
        /// <param name="stringProperty"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        int? GetNoFromValue(string stringProperty, string value);

        /// <summary>
        ///  Get a value of the specific object (value type)
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="no"></param>
        /// <returns></returns>
        string GetValueFromNo(string propertyName, int? no);
    }
}
