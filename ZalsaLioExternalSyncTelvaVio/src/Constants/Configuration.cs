/*
 * Holds the sync system names for the three TelvaVio flows as plain string constants, one each for
 * orders, pickup furniture and rearrangement.
 */
using ZalsaLio.ExternalSync.TelvaVio.Imports;
using ZalsaLio.ExternalSync.TelvaVio.Imports.PickupFurniture;
using ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement;

namespace ZalsaLio.ExternalSync.TelvaVio.Constants
{
    public class Configuration
    {
    	// Order
	    public const string SYNC_SYSTEM_NAME = "telvavio";
	    // PickUpFurniture
	    public const string PickUp_SYNC_SYSTEM_NAME = "telvavioPickUpFurniture";
	    // Rearrangement
        public const string Rearrangement_SYNC_SYSTEM_NAME = "telvavioRearrangement";
	}
}
