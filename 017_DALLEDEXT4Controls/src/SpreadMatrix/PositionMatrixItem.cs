/*
 * Shows a trading position as the net quantity next to buys-sells, in one cell split into two
 * halves. The constructor copies the counts from the position and subscribes to its updates. The
 * handler ignores updates flagged as UPL-only and raises Updated only when net, buys or sells
 * changed. Dispose unsubscribes and drops the position, after which the style and paint hooks fall
 * back to a blank cell.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Types.Extensions;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	internal sealed class PositionMatrixItem : MatrixItem, IDisposable
	{
		private PositionDisplay mDisplayType;
		private Position mPosition = null;

		private int mNet = 0;
		private int mBuys = 0;
		private int mSells = 0;

		public PositionMatrixItem(IMatrixGridController owner, int row, int col, Position position, PositionDisplay displayType)
			: base(owner, row, col)
		{
			mDisplayType = displayType;

			// A null position leaves all counts at 0 with no subscription, so the cell renders
			// blank like a disposed one.
			if (position != null)
			{
				try
				{
					mPosition = position;
					mNet = mPosition.Net;
					mBuys = mPosition.Buys;
					mSells = mPosition.Sells;

					mPosition.PositionUpdate += new Position.PositionUpdateEventHandler(mPosition_PositionUpdate);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("PositionMatrixItem(), Error: {0}", ex);
				}
			}
		}

		public void Dispose()
		{
			if (mPosition != null)
			{
				mPosition.PositionUpdate -= new Position.PositionUpdateEventHandler(mPosition_PositionUpdate);
				mPosition = null;
			}
		}

		private void mPosition_PositionUpdate(Position poPosition, bool pbUPLOnly)
		{
			// Updates flagged UPL-only are skipped without taking the lock; only the three counts
			// drawn here are compared.
			if (!pbUPLOnly)
			{
				lock (SyncLock)
				{
					int net = poPosition.Net;
					int buys = poPosition.Buys;
					int sells = poPosition.Sells;

					if (net != mNet || buys != mBuys || sells != mSells)
					{
						mNet = net;
						mBuys = buys;
						mSells = sells;

						OnUpdated();
					}
				}
			}
		}

		public override string Text
		{
			get
			{
				// For example, net 3 with 5 buys and 2 sells gives "3 (5-2)".
				return string.Format("{0} ({1}-{2})", mNet, mBuys, mSells);
			}
		}



		public override double? Value
		{
			get { return mNet; }
		}

		public override void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
		{
			if (mPosition == null)
			{
				e.Style.BackColor = Owner.Grid.BackColor;
				return;
			}

			base.OnCustomizeDisplayStyle(e);

			e.Style.TextAlignment = TextAlignment.Center;
		}

		public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
			if (e.IsBuffered)
			{
				return;
			}

			// Regions are rebuilt on every unbuffered paint, so the previous layout is cleared
			// even when the cell then paints blank.
			ClearHitRegions();

			if (mPosition == null)
			{
				e.Handled = true;
				return;
			}

			PaintNetAndWorking(e);
		}

		private void PaintNetAndWorking(CustomDrawGridCellEventArgs e)
		{
			try
			{
				e.Graphics.PixelOffsetMode = PixelOffsetMode.HighSpeed;

				// divide the area into the left and right regions
				//
				Rectangle leftRect = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y,
					(int)Math.Ceiling((double)e.BoundingRect.Width / 2), e.BoundingRect.Height);

				// Odd widths give the extra pixel to the left half. Width 101 yields 51 (ceiling)
				// and 50 (floor), so the two halves always sum to the full width.
				Rectangle rightRect = new Rectangle(leftRect.Right, e.BoundingRect.Y,
					(int)Math.Floor((double)e.BoundingRect.Width / 2), e.BoundingRect.Height);

				RegisterHitRegion(new HitRegion(leftRect, MatrixHitType.None));
				RegisterHitRegion(new HitRegion(rightRect, MatrixHitType.None));

				e.DrawCellBackground();

				Font f = e.GraphicsCache.GetFont(e.Style, Owner.Font);
				string netText = string.Format("{0}", mNet);
				string workingText = string.Format("{0}-{1}", mBuys, mSells);

				Rectangle netRect = leftRect;
				Rectangle workingRect = rightRect;

				// The default layout puts net on the left and buys-sells on the right;
				// BuysSellsNet swaps the two rectangles.
				if (mDisplayType == PositionDisplay.BuysSellsNet)
				{
					netRect = rightRect;
					workingRect = leftRect;
				}

				Brush netBrush = e.GraphicsCache.GetBrush(APIPlus.Theme.Instance.Styles.GridDisplay.FontColor);
				Brush workingBrush = e.GraphicsCache.GetBrush(APIPlus.Theme.Instance.Styles.GridDisplay.FontColor);

				// Only net is coloured by sign, using the positive and negative theme colors; zero
				// keeps the grid font color.
				if (mNet > 0)
				{
					netBrush = e.GraphicsCache.GetBrush(APIPlus.Theme.Instance.Styles.PositiveDisplay.FontColor);
				}
				else if (mNet < 0)
				{
					netBrush = e.GraphicsCache.GetBrush(APIPlus.Theme.Instance.Styles.NegativeDisplay.FontColor);
				}

				StringFormat fnt = GetDefaultStringFormat(e.GraphicsCache);
				e.Graphics.DrawString(netText, f, netBrush, netRect, fnt);
				e.Graphics.DrawString(workingText, f, workingBrush, workingRect, fnt);

				// A divider at the split point and a line along the top edge are drawn before any
				// configured borders.
				e.Graphics.DrawLine(Pens.DarkGray, leftRect.Right, leftRect.Top, leftRect.Right, leftRect.Bottom);
				e.Graphics.DrawLine(Pens.DarkGray, e.BoundingRect.Left, e.BoundingRect.Top, e.BoundingRect.Right, e.BoundingRect.Top);

				// draw borders
				//
				PaintCellBorders(e.Graphics, e.GraphicsCache, e.BoundingRect);
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("PositionMatrixItem.PaintPriceAndVolume(), Error: {0}", ex);
			}
			finally
			{
				e.Handled = true;
			}
		}
	}
}
