/*
 * Vehicle statuses numbered 0 to 3, with ITrafik as the default 0.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum VehicleStatus
{
	ITrafik = 0,
	Avställd = 1,
	Såld = 2,
	Skrotad = 3
}
