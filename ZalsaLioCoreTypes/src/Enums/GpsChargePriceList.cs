/*
 * Flag values are powers of two, so they combine: NorwayLargeVehicle | NorwayHandicapMark gives 6.
 */
using System;

namespace ZalsaLio.Core.Types.Enums;

[Flags]
public enum GpsChargePriceList
{
	Default = 1,
    NorwayLargeVehicle = 2,
    NorwayHandicapMark = 4
}
