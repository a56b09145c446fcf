namespace DALLEDEX.T4Chart.UserObjects {
    using System;

    /// <summary>
    /// GroupSelected applies when the object is selected as part of a group.
    /// </summary>
    enum ObjectState { None, Highlighted, Selected, GroupSelected, Normal = None
}
    
    [Flags]
    enum SnapToScale {None = 0, Time = 1, Price = 2, Both = 3, Never = None
}
    
    /// <summary>
    /// Controls snap to bar behavior for drawing objects
    /// </summary>
    enum SnapToBar {
        /// <summary>
        /// No snap to bar behavior
        /// </summary>
        None, 
        /// <summary>
        /// Snap to bar for the first use point only during creation
        /// </summary>
        FirstPoint, 
        /// <summary>
        /// Snap to bar for all modifications to the first user point (but does not affect other user points)
        /// </summary>
        Always
    }
    
    
}
