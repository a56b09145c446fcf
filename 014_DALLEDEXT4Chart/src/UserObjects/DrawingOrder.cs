/*
 * Whether drawings paint in front of or behind bars.
 */
namespace DALLEDEX.T4Chart.UserObjects {
    using System.ComponentModel;

    enum DrawingOrder {
        [Description("In Front of Bars")]
        InFront,
        [Description("Behind Bars")]
        Behind
    }
    
}
