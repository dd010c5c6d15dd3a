/*
 * Pairs a floor number with separate front and rear flags.
 */
namespace MCEDriver {
    public class ElevatorFloor {
        public int FloorNumber { get; set; }
        public bool Front { get; set; }
        public bool Rear { get; set; }
    }
}
