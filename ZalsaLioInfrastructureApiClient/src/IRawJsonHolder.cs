/*
 * Lets a deserialized result receive the exact response text it was read from.
 */
namespace ZalsaLio.Infrastructure.ApiClient;

public interface IRawJsonHolder
{
	string RawJson { get; set; }
}
