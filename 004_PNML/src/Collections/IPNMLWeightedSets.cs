using PNML;
using PNMLCoreClasses;
using System.Resources;
using PNML.Collections;

namespace PNML.Collections
{
    /// <summary>
    /// IPNMLWeightedSets is created in order to work with weighted sets as arcs inscriptions.
    /// incorperates write only interface IPNMLWeightedSetWO
    /// Sort of a multi weight.
    /// </summary>
    public interface IPNMLRefOrPlaceWeightedSetWO : IPNMLRefOrPlaceEnumerable
    {
        void SetWeight(PNMLRefOrPlace elem, double w); // sets/re-sets *w weight for *r element.
        void Clear(); //Clears the list and initializes it to empty.
        /// <summary>
        /// Merges another weighted set, read through its read-only interface, into this one; how
        /// weights of shared elements combine is up to the implementing class.
        /// </summary>
        void AddWeightedSet(IPNMLRefOrPlaceWeightedSetRO ws);
    }
    /// <summary>
    /// Same write-only contract as the set above, but for transitions.
    /// </summary>
    public interface IPNMLTransitionWeightedSetWO: IPNMLTransitionEnumerable
    {
        void SetWeight(PNMLTransition elem, double w); // sets/re-sets *w weight for *r element.
        void Clear(); //Clears the list and initializes it to empty.
        void AddWeightedSet(IPNMLTransitionWeightedSetRO ws);
    }
}
