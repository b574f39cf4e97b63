/*
 * Numeric house work type codes in a ROT group and a RUT group. Values are explicit and skip 8 and
 * 16, so a code maps by its value, not its position.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Enums;

public enum VismaHouseWorkType
{
    None = 0,

    // ROT
    RotConstructionWork = 1,
    RotElectricalWork = 2,
    RotGlassSheetMetalWork = 3,
    RotGroundWork = 4,
    RotBrickWork = 5,
    RotPaintDecorateWork = 6,
    RotPlumbWork = 7,

    //  RUT
    RutCleanJobWork = 9,
    RutCareClothTextile = 10,
    RutCook = 11,
    RutSnowRemove = 12,
    RutGarden = 13,
    RutBabySitt = 14,
    RutOtherCare = 15,
    RutHouseWorkHelp = 17,
    RutRemovalServices = 18,
    RutITServices = 19,

    /// <summary>
    /// The heat pump codes are ROT types, but their values follow the RUT block.
    /// </summary>
    RotHeatPump = 20,
    RotHeatPump2 = 21,

    RutHomeAppliances = 22
}
