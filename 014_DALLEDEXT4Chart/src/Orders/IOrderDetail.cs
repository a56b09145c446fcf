/*
 * Read-only view of one order's id, status, side, price type, summary text and working price and
 * volume.
 */
namespace DALLEDEX.T4Chart.Orders
{
    public interface IOrderDetail
    {
        string OrderID { get; }
        OrderStatus Status { get; }
        BuySell Side { get; }
        DALLEDEX.PriceType PriceType { get; }
        string OrderTypeSummary { get; }

        /// <summary>
        /// Nullable, so an order may report no working price.
        /// </summary>
        Price? WorkingPrice { get; }
        int WorkingVolume { get; }
    }
}
