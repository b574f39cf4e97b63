namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// Values 1 to 23 share their numbers with HouseWorkType, so a cast between the two enums maps
/// member to member. Keep both lists in step.
/// </summary>
public enum FortnoxHouseWorkType
{
	BABYSITTING = 1, // Barnpassning
	CONSTRUCTION = 2, // Byggarbete
	ELECTRICITY = 3, // El- och VVS-arbete
	MOVINGSERVICES = 4, // Flyttjänster
	GLASSMETALWORK = 5, // Glas- och metallarbeten
	ITSERVICES = 6, // IT-tjänster
	TEXTILECLOTHING = 7, // Textil
	GROUNDDRAINAGEWORK = 8, // Mark- och dräneringsarbeten
	MASONRY = 9, // Murning
	PAINTINGWALLPAPERING = 10, // Målning och tapetsering
	OTHERCARE = 11, // Pleje eller annonen omsorg
	MAJORAPPLIANCEREPAIR = 12, // Reparation och underhåll av vitvaror
	SNOWPLOWING = 13, // Snöröjning
	CLEANING = 14, // Städning
	GARDENING = 15, // Trädgårdsarbete
	HVAC = 16, // VVS-arbete
	HOMEMAINTENANCE = 17,
	REFURNISHING = 18,
	TRANSPORTATIONSERVICES = 19,
	WASHINGANDCAREOFCLOTHING = 20,

	SOLARCELLS = 21,
	STORAGESELFPRODUCEDELECTRICTY = 22,
	CHARGINGSTATIONELECTRICVEHICLE = 23,
}
