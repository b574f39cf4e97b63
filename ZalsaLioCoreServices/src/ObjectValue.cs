/*
 * Maps a property name and an optional number to a string value.
 */
namespace ZalsaLio.Core.Services.ObjectValue;

public interface IObjectValueService
{
    string GetValueFromNo(string propertyName, int? no);
}
