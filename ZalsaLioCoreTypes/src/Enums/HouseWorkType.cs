namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// None = 0 is what an unset field holds and has no counterpart in FortnoxHouseWorkType. Members 1
/// to 23 match it by number, so changing one list alone breaks a cast between them.
/// </summary>
public enum HouseWorkType
{
	None = 0,
	BabySitting = 1,            // Barnpassning
	Construction = 2,           // Byggarbete
	Electrical = 3,             // El- och VVS-arbete
	RelocationServices = 4,     // Flyttjänster
	GlassAndSheetMetal = 5,     // Glas- och metallarbeten
	ItServices = 6,             // IT-tjänster
	ClothingAndFabricCare = 7,  // Textil
	GroundOrDrainage = 8,       // Mark- och dräneringsarbeten
	Masonry = 9,                // Murning
	PaintingAndWallpapering = 10, // Målning och tapetsering
	PersonalCare = 11,          // Pleje eller annonen omsorg
	DomesticApplianceRepair = 12, // Reparation och underhåll av vitvaror
	SnowRemoval = 13,           // Snöröjning
	Cleaning = 14,              // Städning
	Gardening = 15,             // Trädgårdsarbete
	Hvac = 16,            // VVS-arbete

	HOMEMAINTENANCE = 17,
	FURNISHING = 18,
	TRANSPORTATIONSERVICES = 19,
	WASHINGANDCAREOFCLOTHING = 20,

	SOLARCELLS = 21,
	STORAGESELFPRODUCEDELECTRICTY = 22,
	CHARGINGSTATIONELECTRICVEHICLE = 23,

	// Visma eEkonomi names (ZalsaLioExternalSyncVismaEEkonom).
	RutBabySitt = BabySitting,
	RotConstructionWork = Construction,
	RotElectricalWork = Electrical,
	RutRemovalServices = RelocationServices,
	RotGlassSheetMetalWork = GlassAndSheetMetal,
	RutITServices = ItServices,
	RutCareClothTextile = ClothingAndFabricCare,
	RotGroundWork = GroundOrDrainage,
	RotBrickWork = Masonry,
	RotPaintDecorateWork = PaintingAndWallpapering,
	RutOtherCare = PersonalCare,
	RutHomeAppliances = DomesticApplianceRepair,
	RutSnowRemove = SnowRemoval,
	RutCleanJobWork = Cleaning,
	RutGarden = Gardening,
	RotPlumbWork = Hvac
}
