/*
 * Drives dragging an order to a new price. Each mouse down or move converts the pointer's Y to a
 * price through the scale and updates the panel's drag preview. Mouse up passes the original tick
 * price, new price, side, margin rectangle and Y to the chart's ReviseOrders. The preview is
 * cleared by a callback handed to ReviseOrders, or at once when there is no order detail or it is
 * empty. After Cancel, every mouse event is ignored.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Chart.Orders;
using DALLEDEX.T4Chart.Scales;

namespace DALLEDEX.T4Chart {
    internal class OrderDragMouseHandler : IMouseHandler {
        PriceDetail mOrderPriceDetail;
        ChartPanel mPanel;
        IPriceScale mScale;
        RectangleF mMarginRect;
        /// <summary>
        /// Set by Cancel and never reset, so a cancelled handler stays inert.
        /// </summary>
        bool mCancelled = false;

        public OrderDragMouseHandler(PriceDetail orderPriceDetail, ChartPanel panel, IPriceScale scale, RectangleF marginRect) {
            mOrderPriceDetail = orderPriceDetail;
            mPanel = panel;
            mScale = scale;
            mMarginRect = marginRect;
        }

        public void Cancel() {
            mCancelled = true;
            mPanel.SetDragRevisionPrice(null, 0);
        }

        #region IMouseHandler Members

        public void MouseMove(MouseEventArgs e) {
            if (!mCancelled) {
                double price = mScale.PositionValue(e.Y, true);

                mPanel.SetDragRevisionPrice(mOrderPriceDetail, price);
            }
        }

        public void MouseDown(MouseEventArgs e) {
            if (!mCancelled) {
                double price = mScale.PositionValue(e.Y, true);

                mPanel.SetDragRevisionPrice(mOrderPriceDetail, price);
            }
        }

        public void MouseUp(MouseEventArgs e) {
            if (!mCancelled) {
                if (mOrderPriceDetail != null && !mOrderPriceDetail.IsEmpty) {
                    double newprice = mScale.PositionValue(e.Y, true);
                    mPanel.Chart.ReviseOrders(mOrderPriceDetail.TickPrice, newprice, mOrderPriceDetail.Side, mMarginRect, e.Y,
                        () => {
                            mPanel.SetDragRevisionPrice(null, 0);
                        }
                    );
                } else {
                    mPanel.SetDragRevisionPrice(null, 0);
                }
            }
        }

        public void MouseLeave(EventArgs e) {
        }
        #endregion
    }
}
