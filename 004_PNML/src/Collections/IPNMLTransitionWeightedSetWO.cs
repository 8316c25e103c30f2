using PNML;

namespace PNML.Collections {
    /// <summary>
    /// Transition counterpart of the place or reference write contract; weights are doubles per
    /// transition.
    /// </summary>
    public interface IPNMLTransitionWeightedSetWO : IPNMLTransitionEnumerable {
        // Writing functions
        void SetWeight(PNMLTransition elem, double w);
        void Clear();
        void AddWeightedSet(IPNMLTransitionWeightedSetRO ws);
    }
}
