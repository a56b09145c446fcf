namespace DALLEDEX.T4Chart.Scripting {
    using System;
    using System.ComponentModel.Composition;
    using System.ComponentModel.Composition.Hosting;
    using DALLEDEX.T4Chart.DataProvider;
    using DALLEDEX.T4Chart.Studies;
    using DALLEDEX.T4Chart.UserObjects;
    using DALLEDEX.T4Chart.ComparativeChart.Chart;

        
    /// <summary>
    /// Flags that identify special characteristics of a custom study
    /// </summary>
    [Flags()]
    enum SCriptProperties {
        /// <summary>
        /// Flag values must stay powers of two so that they can be combined.
        /// </summary>
        Empty = 0,
        Timer = 1
    }
}
