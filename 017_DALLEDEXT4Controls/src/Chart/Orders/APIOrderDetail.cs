/*
 * Wraps an API Order as an IOrderDetail, reading each property from the wrapped order on every
 * access; nothing is copied or cached here, so values follow the order object.
 */
using DALLEDEX.APIPlus;
using DALLEDEX.T4Chart.Orders;

namespace DALLEDEX.T4Controls.Chart.Orders
{
    public class APIOrderDetail : IOrderDetail
    {
        private readonly Order mOrder;

        public APIOrderDetail(Order order)
        {
            mOrder = order;
        }

        public string OrderID { get => mOrder.UniqueID; }

        public OrderStatus Status { get => mOrder.Status; }

        public BuySell Side { get => mOrder.BuySell; }

        public PriceType PriceType { get => mOrder.PriceType; }

        public string OrderTypeSummary { get => mOrder.Display.Summary_OrderType; }

        /// <summary>
        /// Nullable, so callers must handle an order that has no working price.
        /// </summary>
        public Price? WorkingPrice { get => mOrder.WorkingPrice; }

        public int WorkingVolume { get => mOrder.WorkingVolume; }
    }
}
