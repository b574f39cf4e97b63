/*
 * Holds the external-system name string shared by this Hantverksdata sync.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.Constants
{
	public class Configuration
	{
		public const string SYNC_SYSTEM_NAME = "hantverksdata";
	}
}
