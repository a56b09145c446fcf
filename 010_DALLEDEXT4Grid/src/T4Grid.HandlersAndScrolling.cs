using System;
using System.Drawing;
using System.Collections.Generic;
using System.Windows.Forms;
using static DALLEDEX.T4Grid.DefaultGridStyles;
using DALLEDEX.T4Grid.ScrollManagment;
using DALLEDEX.T4Grid.Scroll;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using DALLEDEX.T4Grid.GridData.SortedCollection;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.Util;
using System.ComponentModel;
using DALLEDEX.T4Grid.Controllers;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// DALLEDEX Data Grid Control
    /// </summary>    
    public partial class T4Grid : ThemeScrollControl, IStyleableGrid, IDisposable
    {
        #region Resources

        /// <summary>
        /// Gets or sets the strategy to use when editors need to use theme styles but do not have 
        /// direct access to a <see cref="T4Grid"/> instance.
        /// </summary>
        /// <remarks>
        /// The <see cref="EditorThemeStyles"/> instance, which is set to a <see cref="DefaultEditorThemeStyles"/> instance by default, 
        /// wraps a <see cref="T4Grid"/> instance and also keeps track of already loaded <see cref="Style"/> instances. When an editor 
        /// needs to get a particular theme, the GetStyle() method is called with the desired theme name, which allows the Editor to
        /// retrieve the desired theme <see cref="Style"/> instance.
        /// </remarks>
        public static IEditorThemeStyles EditorThemeStyles { get; private set; } = new DefaultEditorThemeStyles();

        #endregion Resources

        #region Fields

        /// <summary>
        /// Event handler for requesting custom cell styles.
        /// </summary>
        public delegate void CustomCellStyleEventHandler(object sender, CustomCellStyleEventArgs e);

        /// <summary>
        /// Event handler for custom drawing a cell. 
        /// </summary>
        public delegate void CustomDrawGridCellEventHandler(object sender, CustomDrawGridCellEventArgs e);

        /// <summary>
        /// Delegate for using delegates to perform row comparisons for sorting
        /// </summary>
        internal delegate Int32 CustomCompareRowsHandler(IDataRow row1, IDataRow row2, Int32 compresult, Boolean groupcompare);

        /// <summary>
        /// Event handler for requesting custom row styles.
        /// </summary>
        public delegate void CustomRowStyleEventHandler(object sender, CustomRowStyleEventArgs e);

        /// <summary>
        /// Event handler for requesting group row styles.
        /// </summary>
        public delegate void CustomGroupRowStyleEventHandler(object sender, CustomGroupRowStyleEventArgs e);

        /// <summary>
        /// Event handler for getting a custom cell editor to use
        /// </summary>
        public delegate void CustomGridCellEditorEventHandler(object sender, CustomGridCellEditorEventArgs e);

        /// <summary>
        /// Event handler for the EditValueCommitted event when the editor 
        /// value has been changed and commited.
        /// </summary>
        public delegate void EditValueCommittedEventHandler(object sender, GridEditorEventArgs e);
             
        /// <summary>
        /// Event handler for filtering the view
        /// </summary>
        public delegate void CustomFilterEventHandler(object sender, CustomFilterEventArgs e);

        /// <summary>
        /// Event handler for producing sorting outside T4Grid
        /// </summary>
        public delegate void CustomSortEventHandler(object sender, CustomSortEventArgs e);

        /// <summary>
        /// Event handler for group row collapsing
        /// </summary>
        public delegate void GroupRowCollapsibleEventHandler(object sender, GroupRowCollapsibleEventArgs e);

        /// <summary>
        /// Event handler for custom drawing a cell. 
        /// </summary>
        public delegate void CustomDrawGroupRowEventHandler(object sender, CustomDrawGroupRowEventArgs e);

        /// <summary>
        /// Event handler for the EditValueChanged event when the editor 
        /// value has been changed but not yet commited.
        /// </summary>
        public delegate void EditValueChangedEventHandler(object sender, GridEditorEventArgs e);

        /// <summary>
        /// Event handler for custom expression evaluation
        /// </summary>
        public delegate void CustomFormatTextEventHandler(object sender, CustomFormatTextEventArgs e);

        /// <summary>
        /// Event handler for Grouprow text formatting
        /// </summary>
        public delegate void CustomFormatGroupRowTextEventHandler(object sender, CustomFormatGroupRowTextEventArgs e);

        /// <summary>
        /// Event handler for ColumnChangd event
        /// </summary>
        public delegate void ColumnChangedEventHandler(object sender, ColumnChangedEventArgs e);

        /// <summary>
        /// Event handler for RowCountChanged event
        /// </summary>
        public delegate void RowCountChangedEventHandler(object sender, RowCountChangedEventArgs e);

        /// <summary>
        /// Event handler for panic the grid. This is called in an inconsistent processing state so 
        /// be careful what you do in the event handler.
        /// </summary>
        public delegate void PanicEventHandler(object sender, PanicEventArgs e);

        /// <summary>
        /// Event handler for vertical position changed.
        /// </summary>
        public delegate void ScrollPositionChangedEventHandler(object sender, ScrollPositionChangedEventArgs e);

        /// <summary>
        /// Event handler for data flush complete events
        /// </summary>
        public delegate void DataFlushCompleteEventHandler(object sender, DataFlushCompleteEventArgs e);

        /// <summary>
        /// Event handler for AsyncDataMode completion events
        /// </summary>
        public delegate void AsyncCompletionEventHandler(object sender, AsyncCompletionEventArgs e);

        #endregion

        /// <summary>
        /// Responds to mouse double clicks when you double-click on the edge of a column
        /// header to size the column to fit the widest part of the text in the visible
        /// rows.
        /// Example of Auto-sizing a column due to a double-click. 
        /// </summary>
        /// <param name="e">Event information.</param>
        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);

            if (!InClientArea(e.Location))
                return;

            // determine if we double-clicked on the edge of a column header to autosize the column.
            HitInfo inf = ComputeHitInfo(e.Location);

            if (inf.InColumnHeader && inf.Column != null)
            {
                if (TestColumnSizingHandle(e.Location.X, inf))
                {
                    // Determine the column to resize
                    GridColumn col = null;
                    if (Math.Abs(e.Location.X - inf.ColumnHeaderBounds.End) < 4)
                        col = inf.Column;
                    else if (Math.Abs(e.Location.X - inf.ColumnHeaderBounds.Start) < 4)
                    {
                        // determine previous column.
                        RenderColumn[] rendcols = GetRenderColumns();
                        RenderColumn lastcol = null;
                        for (int c = 0; c < rendcols.Length; c++)
                            if (rendcols[c].Column == inf.Column)
                                break;
                            else
                                lastcol = rendcols[c];
                        if (lastcol != null)
                            col = lastcol.Column;
                    }

                    if (mMouseState == MouseState.SizingColumn)
                        EndColumnDragSize(-1); // should never happen, but it does occasionaly.. so bail..

                    if (mAllColumnsSameWidth)
                        SyncronizeColumnWidths();
                    else
                        using (GraphicsCache resources = new GraphicsCache())
                        {
                            Graphics g = CreateGraphics();
                            resources.Add(g);
                            BestFitColumn(col, true, g, resources);
                        }
                }
            }
        }

        /// <summary>
        /// Called when the font changes.
        /// </summary>
        /// <param name="e">Event information</param>
        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);

            if (mAutoSizeOnFontChange != BestFitType.None)
                BestFit(mAutoSizeOnFontChange);
        }
        
        #region IScrollableTarget Members

        /// <summary>
        /// Gets the current scrollable rectangle.
        /// </summary>
        protected override System.Drawing.Rectangle ScrollableRectangle
        {
            get { return GetScrollableRect(); }
        }

        /// <summary>
        /// Gets the horizontal content width.
        /// </summary>
        protected override int ContentWidth
        {
            get 
            { 
                // Get overall width of all visible columns
                int totalVisibleColumnWidth = mColumns.TotalVisibleColumnWidth();

                // Get the left frozen column total width
                int leftFrozenColumnTotalWidth = GetLeftFrozenColumnTotalWidth();
                int rightFrozenColumnTotalWidth = GetRightFrozenColumnRect().Width;

                return totalVisibleColumnWidth - leftFrozenColumnTotalWidth - rightFrozenColumnTotalWidth;
            }
        }

        /// <summary>
        /// Gets the vertical content height.
        /// </summary>
        protected override int ContentHeight
        {
            get { return mDataMgr.TotalVisibleRowHeight;}
        }

        /// <summary>
        /// Gets the amount to scroll for a horizontal line scroll.
        /// </summary>
        /// <param name="direction">Direction of scroll.</param>
        /// <returns>Number of pixels to scroll.</returns>
        protected override int GetHScrollLineDelta(ScrollDirection direction)
        {
            int lines = 0, pixels = 0;
            ComputeHScrollIntervals(direction, 1, ref lines, ref pixels);

            return lines;
        }

        /// <summary>
        /// Gets the amount to scroll for a horizontal page scroll.
        /// </summary>
        /// <param name="direction">Direction of scroll.</param>
        /// <returns>Number of pixels to scroll.</returns>
        protected override int GetHScrollPageDelta(ScrollDirection direction)
        {
            int lines = 0, pixels = 0;
            ComputeHScrollIntervals(direction, 1, ref lines, ref pixels);

            return pixels;
        }

        /// <summary>
        /// Gets the amount to scroll for a vertical line scroll.
        /// </summary>
        /// <param name="direction">Direction of scroll.</param>
        /// <param name="lines">Number of lines to scroll.</param>
        /// <returns>Number of pixels to scroll.</returns>
        protected override int GetVScrollLineDelta(ScrollDirection direction, int lines)
        {
            int pixels = 0, scrolllines = 0;
            ComputeVScrollIntervals(direction, lines, ref scrolllines, ref pixels);

            return scrolllines;
        }

        /// <summary>
        /// Gets the amount to scroll for a vertical page scroll.
        /// </summary>
        /// <param name="direction">Direction of scroll.</param>
        /// <returns>Number of pixels to scroll.</returns>
        protected override int GetVScrollPageDelta(ScrollDirection direction)
        {
            int pixels = 0, scrolllines = 0;
            ComputeVScrollIntervals(direction, 1, ref scrolllines, ref pixels);

            return pixels;
        }

        /// <summary>
        /// Horizontal position changed by the scroll manager
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Scroll changed event information.</param>
        private void mScrollMgr_HorizScrollChanged(object sender, ScrollChangedEventArgs e)
        {            
            // Fire ScrollPositionChanged event.
            ScrollPositionChangedEventArgs spe = new ScrollPositionChangedEventArgs(
                HorizontalScrollPosition, HorizontalScrollLimit, VerticalScrollPosition, VerticalScrollLimit);
            OnScrollPositionChanged(spe);

            DoRefresh(false);
        }

        /// <summary>
        /// Called when the scroll position is updated.
        /// </summary>
        protected override void OnScrollPositionUpdated()
        {
            // end editing if necessary 
            EndEditCell(true);

            // Fire ScrollPositionChanged event.
            ScrollPositionChangedEventArgs spe = new ScrollPositionChangedEventArgs(
                HorizontalScrollPosition, HorizontalScrollLimit, VerticalScrollPosition, VerticalScrollLimit);
            OnScrollPositionChanged(spe);

            DoRefresh(false);
        }

        /// <summary>
        /// Animation frame rendering event
        /// </summary>
        protected override void OnScrollAnimationUpdate()
        {
            DoRefresh(false);
        }

        /// <summary>
        /// Vertical position changed by the scroll manager.
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Scroll changed event information.</param>
        private void mScrollMgr_VertScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            // Fire ScrollPositionChange event
            ScrollPositionChangedEventArgs spe = new ScrollPositionChangedEventArgs(HorizontalScrollPosition,
                HorizontalScrollLimit, VerticalScrollPosition, VerticalScrollLimit);
            OnScrollPositionChanged(spe);

            DoRefresh(false);
        }
        #endregion

        /// <summary>
        /// Performs async update of grid data. This timer only 
        /// fires when the grid is not in a BeginUpdate state.
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event info</param>
        private void mUpdateTimer_Tick(object sender, EventArgs e)
        {
            if (mBeginUpdateCounter == 0)            
            {
                if (Metrics.Tracking)
                {
                    Metrics.AsyncUpdates.SetValue(mAsyncMode.ToString());

                    Metrics.FlushTime1SecAvg.Start();
                    Metrics.FlushTime.Start();
                }
                
                // Flush data updates from the DataBuffer into the table
                mDataMgr.FlushBuffer();

                if (Metrics.Tracking)
                {
                    Metrics.FlushTime.Stop();
                    Metrics.FlushTime1SecAvg.Stop();

                    Metrics.TotalRowCount.SetValue(mDataMgr.RowCount);
                }

                try
                {
                    if (ProcessCellInvalidations())
                        DoRefresh(true);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.mUpdateTimer_Tick(), Error calling ProcessCellInvalidations: {0}", ex);
                    DoRefresh(false); // ok.. just draw what we've got..
                }
            }
        }

        /// <summary>
        /// Handles ending editor scenarios
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event data</param>
        private void mEditorHelper_CloseEditor(object sender, EventArgs e)
        {
            EndEditCell(false);
        }

        #region Controllers

        /// <summary>
        /// Register a grid controller
        /// </summary>
        /// <param name="c">GridController to register</param>
        public void RegisterController(GridController c)
        {
            if (c != null && !mRegisteredControllers.Contains(c))
                mRegisteredControllers.Add(c);
        }

        /// <summary>
        /// Unregister a grid controller
        /// </summary>
        /// <param name="c">GridController to unregister</param>
        public void UnregisterController(GridController c)
        {
            if (mRegisteredControllers.Contains(c))
                mRegisteredControllers.Remove(c);
        }

        /// <summary>
        /// Test if a grid controller is registered with this gridcontrol
        /// </summary>
        /// <param name="c">GridController to test</param>
        /// <returns></returns>
        public bool IsControllerRegistered(GridController c)
        {
            return mRegisteredControllers.Contains(c);
        }

        #endregion

        /// <summary>
        /// Gets style by style name.
        /// </summary>
        /// <param name="styleName">Name of style to retrieve.</param>
        /// <returns>Returns style if found, otherwise returns null if style not found.</returns>
        public Style GetStyle(string styleName)
        {
            if (mStyleCollection.ContainsKey(styleName))
                return mStyleCollection[styleName] as Style;

            return null;
        }
    }
    
    /// <summary>
    /// Trace class.
    /// Wraps System.Diagnostics.Trace control
    /// And adds ability to turn ON Info and Component messages.
    /// </summary>
    internal class Tracing
    {
        /// <summary>
        /// Defines trace categories.
        /// </summary>
        public class Category
        {
            /// <summary>
            /// Gets the error category.
            /// </summary>
            public static readonly string Error = "Error";

            /// <summary>
            /// Get the warning category.
            /// </summary>
            public static readonly string Warning = "Warning";

            /// <summary>
            /// Gets the information category.
            /// </summary>
            public static readonly string Component = "T4Grid";

            /// <summary>
            /// Creates a new instance of the class.
            /// </summary>
            private Category() { }
        }

        /// <summary>
        /// Gets or sets whether or not information tracing is forced on.
        /// </summary>
        public static bool ForceTraceInfo
        {
            get { return sTraceInfo; }
            set { sTraceInfo = value; }
        }

        #region Error messages

        /// <summary>
        /// Traces an error message.
        /// </summary>
        /// <param name="message">Error message to trace.</param>
        public static void ErrorTrace(string message)
        {
            if (Switch.TraceError || TraceInfo)
                System.Diagnostics.Trace.WriteLine(message, Category.Error);
        }

        /// <summary>
        /// Traces an error message.
        /// </summary>
        /// <param name="format">Format string.</param>
        /// <param name="args">Arguemnts.</param>
        public static void ErrorTrace(string format, params object[] args)
        {
            if (Switch.TraceError || TraceInfo)
                System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Error);
        }

        #endregion

        #region Warnings

        /// <summary>
        /// Traces a warning.
        /// </summary>
        /// <param name="message">Message to trace.</param>
        public static void WarnTrace(string message)
        {
            System.Diagnostics.Trace.WriteLine(message, Category.Warning);
        }

        /// <summary>
        /// Traces a warning.
        /// </summary>
        /// <param name="format">Format string.</param>
        /// <param name="args">Arguments.</param>
        public static void WarnTrace(string format, params object[] args)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Warning);
        }

        #endregion

        #region Informational messages

        /// <summary>
        /// Traces informational message.
        /// </summary>
        /// <param name="message">Message to trace.</param>
        public static void InfoTrace(string message)
        {
            if (TraceInfo)
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
        }

        /// <summary>
        /// Traces informational message.
        /// </summary>
        /// <param name="format">Format string</param>
        /// <param name="args">Arguments.</param>
        public static void InfoTrace(string format, params object[] args)
        {
            if (TraceInfo)
                System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component);
        }

        #endregion

        #region Verbose tracing

        /// <summary>
        /// Traces message.
        /// </summary>
        /// <param name="message">Message to trace.</param>
        public static void Trace(string message)
        {
            if (Switch.TraceVerbose)
                System.Diagnostics.Trace.WriteLine(message, Category.Component);
        }

        /// <summary>
        /// Traces message.
        /// </summary>
        /// <param name="format">Format string.</param>
        /// <param name="args">Arguments</param>
        public static void Trace(string format, params object[] args)
        {
            if (Switch.TraceVerbose)
                System.Diagnostics.Trace.WriteLine(string.Format(format, args), Category.Component);
        }

        #endregion

        #region Trace switch support

        /// <summary>
        /// Gets whether informational messages are traced.
        /// </summary>
        public static bool TraceInfo
        {
            get { return sTraceInfo || Switch.TraceInfo; }
        }

        /// <summary>
        /// Gets whether verbose messages are traced.
        /// </summary>
        public static bool TraceVerbose
        {
            get { return Switch.TraceVerbose; }
        }

        /// <summary>
        /// TraceSwitch controls tracing.
        /// </summary>
        public static TraceSwitch Switch = new TraceSwitch("GridTrace", "T4Grid Tracing");
        #endregion
        
        /// <summary>
        /// Flag for forcing outputting info
        /// </summary>
        private static bool sTraceInfo = false;

        /// <summary>
        /// Creates a new instance of the class.
        /// </summary>
        private Tracing() { }
    }
}
