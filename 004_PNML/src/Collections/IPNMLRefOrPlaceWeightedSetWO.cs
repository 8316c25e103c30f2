using PNML;

namespace PNML.Collections {
    /// <summary>
    /// Write side of a weighted set of places or references; reading and enumeration come from the
    /// inherited and RO interfaces.
    /// </summary>
    public interface IPNMLRefOrPlaceWeightedSetWO : IPNMLRefOrPlaceEnumerable {
        // Writing functions
        void SetWeight(PNMLRefOrPlace elem, double w);
        void Clear();
        void AddWeightedSet(IPNMLRefOrPlaceWeightedSetRO ws);
    }
}
