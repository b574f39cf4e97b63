/*
 * Vehicle sync choices numbered 0 to 2, with NoVehicleImport as the default value.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum VehicleSyncFlag
{
	NoVehicleImport = 0,
	UppdateraBefintligaFordon = 1,
	UppdateraBefintligaFordonOchLäggTillNya = 2
}
