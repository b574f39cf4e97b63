/*
 * Immutable vehicle description read by `CalculateEvdatix`. It casts the three enums to their
 * underlying numbers and converts `CarLengthUnder` to a string for the query, so, for example,
 * `VehicleSize.Large` is sent as `Bilsize` 2.
 */
namespace Evdatix.Models
{
    public class VehicleDefinition
    {
        public VehicleDefinition(VehicleSize VehicleSize, SmallCarType SmallCarType, LargeCarType LargeCarType, decimal CarLengthUnder)
        {
            this.VehicleSize = VehicleSize;
            this.SmallCarType = SmallCarType;
            this.LargeCarType = LargeCarType;
            this.CarLengthUnder = CarLengthUnder;
        }
 
        public VehicleSize VehicleSize { get; }
        public SmallCarType SmallCarType { get; }
        public LargeCarType LargeCarType { get; }
        public decimal CarLengthUnder { get; }
    }
}
