/*
 * Wraps a price-detail hit region and tags it with its handle kind (details, revise or pull); hit
 * tests and the value pass straight through to the wrapped region.
 */
using System;
using DALLEDEX.T4Chart.Orders;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart {
    internal class OrderHandle : IObjectRegion<PriceDetail> {
        private readonly IObjectRegion<PriceDetail> mRegion;
        public readonly HandleType Type;

        public enum HandleType { None, Details, ReviseHandle, PullHandle }

        public OrderHandle(IObjectRegion<PriceDetail> reg, HandleType typ) {
            this.mRegion = reg;
            this.Type = typ;
        }

        #region IObjectRegion<PriceDetail> Members

        public bool HitTest(int x, int y) {
            return mRegion.HitTest(x, y);
        }

        public PriceDetail Value {
            get { return mRegion.Value; }
        }

        #endregion
    }
}
