/*
 * Order lifecycle event kinds, and a four-valued Side enumeration.
 */
namespace DALLEDEX.T4Chart.Orders {
    enum OrderEventType { Working, PartialFill, Fill, Revised, Removed }

    enum Side { Buy, Sell, Undefined, Unknown
}
}
