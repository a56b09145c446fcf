/*
 * Fans every ladder callback out to a list of child LadderController objects, so one LadderDisplay
 * can host several controllers behind the single controller it talks to. Children are called in
 * the order they were added. An exception from one child is logged through Tracing and the loop
 * moves on to the next child, so the other children still see the event. Query callbacks combine
 * the children's answers: the bool ones are OR-ed and the best-fit width takes the maximum. Depth
 * updates and header painting are also timed per child, and slow children are logged by their own
 * ID.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace DALLEDEX.T4Controls.MarketLadder
{
    internal class AggregateController : LadderController
    {
        /// <summary>
        /// Registered children in registration order, which is also the dispatch order for every
        /// callback. No callback may add or remove children while a dispatch loop is running: List
        /// enumeration then throws InvalidOperationException on its next step, and that step is
        /// outside the per-child try.
        /// </summary>
        List<LadderController> mControllers = new List<LadderController>();
        public AggregateController(LadderDisplay ladder)
            : base(ladder)
        {
        }

        public bool Contains(LadderController c)
        {
            return (mControllers.Contains(c));
        }

        public int Count
        {
            get { return (mControllers.Count); }
        }

        /// <summary>
        /// Registers a child and at once calls its OnInitialize, so the child is ready before the
        /// next dispatched event. The child is appended before OnInitialize runs, so it stays
        /// registered even if OnInitialize throws; the throw is only logged. A controller already
        /// in the list, as judged by List.Contains, is logged and the list is left unchanged.
        /// </summary>
        public void AddController(LadderController c)
        {
            if (!mControllers.Contains(c))
            {
                mControllers.Add(c);
                try
                {
                    c.OnInitialize();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.AddController(), [{0}], Controller raised an unhandled exception during it's OnInitialize() call. Error: {1}", ID, ex);
                }
            }
            else
            {
                Tracing.ErrorTrace("AggregateController.AddController(), Error: The specified ladder controller is already registered with this ladder.");
            }
        }

        /// <summary>
        /// Calls the child's OnDeInitialize before taking it out of the list, and removes it even
        /// if that call throws. A controller that is not registered is only logged.
        /// </summary>
        public void RemoveController(LadderController c)
        {
            if (mControllers.Contains(c))
            {
                try
                {
                    c.OnDeInitialize();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.RemoveController(), [{0}], Controller raised an unhandled exception during it's OnDeInitialize() call. Error: {1}", ID, ex);
                }

                mControllers.Remove(c);
            }
            else
            {
                Tracing.ErrorTrace("AggregateController.RemoveController(), Error: The specified ladder controller is not registered with this ladder.");
            }
        }

        /// <summary>
        /// Reports the runtime type name, so a subclass reports its own name; this is the tag
        /// written into the error traces.
        /// </summary>
        public override String ID
        {
            get { return (this.GetType().Name); }
        }

        /// <summary>
        /// The aggregate has nothing of its own to set up; each child is initialized when
        /// AddController registers it.
        /// </summary>
        public override void OnInitialize()
        {
        }

        /// <summary>
        /// Deinitializes every child in order and then empties the list, so afterwards Count is
        /// zero and later callbacks reach no child.
        /// </summary>
        public override void OnDeInitialize()
        {
            foreach (LadderController c in mControllers)
            {
                try
                {
                    c.OnDeInitialize();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnDeInitialize(), [{0}], Controller raised an unhandled exception during it's OnDeInitialize() call. Error: {1}", ID, ex);
                }
            }
            mControllers.Clear();
        }

        /// <summary>
        /// True when at least one child says it customized the column; for example, answers false,
        /// true, false give true. The non-short-circuit |= keeps calling the remaining children
        /// after one returns true, so each child still gets its chance to customize.
        /// </summary>
        public override bool OnWillCustomizeColumn(ColumnType colType, String colID)
        {
            bool bModified = false;
            foreach (LadderController c in mControllers)
            {
                try
                {
                    bModified |= c.OnWillCustomizeColumn(colType, colID);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnWillCustomizeColumn(), [{0}], Controller raised an unhandled exception during it's OnWillCustomizeColumn() call. Error: {1}", ID, ex);
                }
            }
            return (bModified);
        }

        /// <summary>
        /// Each child is timed with PerformanceTimer, and any child that takes more than 1 ms is
        /// logged by its own ID, because every child's time adds up on each update. A child that
        /// throws skips the timing check, since the exception leaves the try block before
        /// StopMilliseconds runs.
        /// </summary>
        public override void OnDepthUpdate(DepthUpdateArgs e)
        {
                foreach (LadderController c in mControllers)
                {
                    try
                    {
                        PerformanceTimer pt = new PerformanceTimer(true);
                        c.OnDepthUpdate(e);
                        decimal elapsedms = pt.StopMilliseconds();
                        if (elapsedms > 1.0M)
                        {
                            Tracing.ErrorTrace("AggregateController.OnDepthUpdate(), LadderController [{0}] was in OnDepthUpdate() for {1}ms. This will negatively impact application performance and must be improved.", c.ID, elapsedms);
                        }
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("AggregateController.OnDepthUpdate(), [{0}], Controller raised an unhandled exception during it's OnPaintLadderCell() call. Error: {1}", ID, ex);
                    }
                }
        }

        /// <summary>
        /// Same per-child timing and 1 ms threshold as OnDepthUpdate, applied to the GUIInvoked
        /// variant.
        /// </summary>
        public override void OnDepthUpdateGUIInvoked(DepthUpdateArgs e)
        {
            foreach (LadderController c in mControllers)
            {
                try
                {
                    PerformanceTimer pt = new PerformanceTimer(true);
                    c.OnDepthUpdateGUIInvoked(e);
                    decimal elapsedms = pt.StopMilliseconds();
                    if (elapsedms > 1.0M)
                    {
                        Tracing.ErrorTrace("AggregateController.OnDepthUpdateGUIInvoked(), LadderController [{0}] was in OnDepthUpdateGUIInvoked() for {1}ms. This will negatively impact application performance and must be improved.", c.ID, elapsedms);
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnDepthUpdateGUIInvoked(), [{0}], Controller raised an unhandled exception during it's OnDepthUpdateGUIInvoked() call. Error: {1}", ID, ex);
                }
            }
        }

        /// <summary>
        /// OR-combines the children's answers in the same way as OnWillCustomizeColumn, and every
        /// child is still called.
        /// </summary>
        public override bool OnWillCustomizeColumnHeader(ColumnType colType, String colID)
        {
            bool bModified=false;
            foreach (LadderController c in mControllers)
            {
                try
                {
                    bModified |=c.OnWillCustomizeColumnHeader(colType, colID);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnWillCustomizeColumnHeader(), [{0}], Controller raised an unhandled exception during it's OnWillCustomizeColumnHeader() call. Error: {1}", ID, ex);
                }
            }
            return (bModified);
        }

        /// <summary>
        /// A row needs updating when any child says so; for example, answers false, false, true
        /// give true. A child that throws counts as false.
        /// </summary>
        public override bool OnHasUpdate(ColumnType colType, String colID, LadderRowData rowDepth)
        {
            bool bHasUpdate = false;
            foreach (LadderController c in mControllers)
            {
                try
                {
                    bHasUpdate |= c.OnHasUpdate(colType, colID, rowDepth);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.HasUpdate(), [{0}], Controller raised an unhandled exception during it's HasUpdate() call. Error: {1}", ID, ex);
                }
            }
            return (bHasUpdate);
        }

        /// <summary>
        /// Every child paints the same cell with the same LadderPaintArgs in registration order, so
        /// later children paint after earlier ones.
        /// </summary>
        public override void OnPaintLadderCell(ColumnType colType, String colID, LadderRowData rowDepth, LadderDisplayData display, LadderPaintArgs e)
        {
            foreach (LadderController c in mControllers)
            {
                try
                {
                    c.OnPaintLadderCell(colType, colID, rowDepth, display, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnPaintLadderCell(), [{0}], Controller raised an unhandled exception during it's OnPaintLadderCell() call. Error: {1}", ID, ex);
                }
            }
        }

        /// <summary>
        /// Header painting uses a tighter 0.5 ms threshold than depth updates before a child is
        /// logged as slow.
        /// </summary>
        public override void OnPaintColumnHeader(ColumnType colType, String colID, LadderPaintArgs e)
        {
            foreach (LadderController c in mControllers)
            {
                try
                {
                    PerformanceTimer pt = new PerformanceTimer(true);
                    c.OnPaintColumnHeader(colType, colID, e);
                    decimal elapsedms = pt.StopMilliseconds();
                    if (elapsedms > 0.5M)
                    {
                        Tracing.ErrorTrace("AggregateController.OnPaintColumnHeader(), LadderController [{0}] was in OnPaintColumnHeader() for {1}ms. This slow painting will negatively impact application performance and must be improved.", c.ID, elapsedms);
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnPaintColumnHeader(), [{0}], Controller raised an unhandled exception during it's OnPaintColumnHeader() call. Error: {1}", ID, ex);
                }
            }
        }

        /// <summary>
        /// Every child sees each mouse event, and no child can keep it from reaching the others.
        /// </summary>
        public override void OnMouseDown(MouseEventArgs e, HitInfo hit)
        {

            foreach (LadderController c in mControllers)
            {
                try
                {
                    c.OnMouseDown(e, hit);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnMouseDown(), [{0}], Controller raised an unhandled exception during it's OnMouseDown() call. Error: {1}", ID, ex);
                }
            }
        }

        public override void OnMouseUp(MouseEventArgs e, HitInfo hit)
        {
            foreach (LadderController c in mControllers)
            {
                try
                {
                    c.OnMouseUp(e, hit);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnMouseUp(), [{0}], Controller raised an unhandled exception during it's OnMouseUp() call. Error: {1}", ID, ex);
                }
            }
        }

        public override void OnColumToggled(ColumnType colType, string colID)
        {
            foreach (LadderController c in mControllers)
            {
                try
                {
                    c.OnColumToggled(colType, colID);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnColumToggled(), [{0}], Controller raised an unhandled exception during it's OnColumToggled() call. Error: {1}", ID, ex);
                }
            }
        }

        /// <summary>
        /// Returns the widest width any child asks for, or 0 when there are no children; for
        /// example, requests of 40, 65 and 50 give 65. A child that throws contributes nothing.
        /// </summary>
        public override int OnBestFitColumn(ColumnType colType, string colID)
        {
            int widthreq = 0;
            foreach (LadderController c in mControllers)
            {
                try
                {
                    widthreq = Math.Max(widthreq, c.OnBestFitColumn(colType, colID));
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AggregateController.OnBestFitColumn(), [{0}], Controller raised an unhandled exception during it's OnBestFitColumn() call. Error: {1}", ID, ex);
                }
            }
            return (widthreq);
        }
    }
}
