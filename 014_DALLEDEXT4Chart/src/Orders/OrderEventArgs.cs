/*
 * Event data that hands listeners one PositionWorkingOrders instance, fixed at construction in a
 * readonly field.
 */
using System;

using DALLEDEX.T4Chart.Orders;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Orders
{
    public class OrderEventArgs : EventArgs
    {
        public readonly PositionWorkingOrders WorkingOrders;

        public OrderEventArgs(PositionWorkingOrders wrkords) : base()
        {
            WorkingOrders = wrkords;
        }
    }
}
