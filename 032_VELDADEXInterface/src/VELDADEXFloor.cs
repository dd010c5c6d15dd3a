/*
 * Describes one floor by its ID and four flags that mark its front and rear sides as source or
 * destination.
 */
namespace VELDADEXInterface
{
    public class VELDADEXFloor
    {
        public ushort FloorID
        {
            get;
            set;
        }

        public bool SourceRear
        {
            get;
            set;
        }

        public bool SourceFront
        {
            get;
            set;
        }

        public bool DestinationFront
        {
            get;
            set;
        }

        public bool DestinationRear
        {
            get;
            set;
        }

        /// <summary>
        /// Sets every property to zero or false, which are the same values the type's defaults
        /// would give.
        /// </summary>
        public VELDADEXFloor()
        {
            this.FloorID = 0;
            this.SourceRear = false;
            this.SourceFront = false;
            this.DestinationFront = false;
            this.DestinationRear = false;
        }
    }
}
