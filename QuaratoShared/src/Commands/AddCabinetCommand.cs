/*
 * Carries the identifier, name and alcohol-lock frequency for a new cabinet; unlike the other
 * commands, Idcab here has no [JsonIgnore], so a JSON body can supply it.
 */
namespace Quarato.Shared.Commands
{
    public class AddCabinetCommand
    {
        public string Idcab { get; set; }

        public string Name { get; set; }

        public double AlcoholLockFrequency { get; set; }
    }
}
