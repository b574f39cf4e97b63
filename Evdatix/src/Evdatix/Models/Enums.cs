namespace Evdatix.Models
{
    /// <summary>
    /// Sent as Bilsize. The numbers are the service's codes and must not be renumbered.
    /// </summary>
    public enum VehicleSize // FartoeySize
    {
        None = 0,
        Small = 1,
        Large = 2,
        MC = 3
    }
 
    //Fartoeytypens informasjon for fartoeystyperelaterte takster pcl Autopass  
    //sp, *: Bilstasjoner er definert med Size_type som over og Vehicle_type enten=Null hvis kun type er relevant
    // eller = 10 for å lese fra litenBilType, = 11 for å lese fra storBilType eller  = 20 for å lese fra motorsykkelType. 
    // Vær da spesielt oppmerksom på parameterne litenBilType, stor og motorsykkel11Type.
    public enum SmallCarType
    {
        /// <summary>
        /// Sent as Litenbiltype, so keep the numbers as they are.
        /// </summary>
        None = 0,
        Gasoline = 1, // bensin
        Diesel = 2,
        Electric = 3,
        ChargableHybrid = 4,
        Hydrogen = 5
    }
 
    //MbilType for alle biltakster bortsett for den endringen som ikke er effektiv før 2014. Gjelder kun de som har Vegkategori = K
    //For øvrige takster settes MbilType =0
    // For evdatixestasjonene som har vegkategori K nye takster fra 2014 som avhenger av utslippsklasse
    // settes foreløpig i databasen med MbilType=3 for EURO V som tilsvarer en forhøyet takst.
    // Minst inntil videre bør dermed MbilType = 1 for EURO VI og MbilType = 2 for EURO V.
    // MbilType=5 brukes for å hente betalende til forhøyet takst og skal bli aktuell fra 1.1.15
    //OBS! de stasjonene som har Vegkategori = K kan også vis utviklingen i takstene over tid man kan sjekke resultatet for å endre MbilType.
    // NB!Autocamper og elbil er her EKSKLUDERT, må evt. skeie mot feil verdi for ønsket effekt.
    public enum LargeCarType
    {
        /// <summary>
        /// Sent as Storbiltype. The numbers follow the codes described above, with EuroVI as 1 and
        /// EUROV as 2.
        /// </summary>
        None = 0,
        EuroVI = 1,
        EUROV = 2,
        Electric = 3,
        ChargableHybrid = 4
    }
}
