namespace Evdatix.Models
{
    // This could be leveraged to have an enum for this. However, figuring
    // out what is actually correct specifications may be a challenge and it is also beyound the scope of this GIG
    // hence it is decided to just use a decimal.
    // ideally this Model would not be needed. as input we would have a decimal which is the length of the vehicle.
    // However keeping this would be the best option if we cant directly call the Vegvesen api endpoint Passeringstid
    internal class CarLengthUnder
    {

    }
}
