/*
 * Provides a base for objects that plug behaviour into a T4Grid. Each instance is bound to one
 * grid when it is constructed. Register, UnRegister and IsActive hand the controller to that
 * grid's own registration methods, so the grid, not this class, tracks whether a controller is
 * active. Each internal event method passes its arguments unchanged to a protected virtual On…
 * hook, and every hook returns HandlerResult.NotHandled unless a subclass overrides it.
 */
using System;
using DALLEDEX.T4Grid.Controls;
using System.Windows.Forms;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.Controllers
{
  public abstract class GridController
  {
    #region Members

    /// <summary>
    /// The grid this controller belongs to; set once in the constructor and used by every
    /// registration call.
    /// </summary>
    private readonly T4Grid mGrid;
    #endregion
    #region Abstract Members

    /// <summary>
    /// Each concrete controller must supply this value; the base class itself never reads it.
    /// </summary>
    public abstract Handles Handles { get; }

    #endregion

    /// <summary>
    /// The constructor is internal, so only classes in this assembly can derive from the
    /// controller. A null grid is stored as is and throws only later, when Register, UnRegister or
    /// IsActive dereferences it.
    /// </summary>
    internal GridController(T4Grid grid)
    {
      this.mGrid = grid;

    }

    public T4Grid Grid
    {
      get
      {
        return mGrid;
      }
    }

    public void Register()
    {
      this.mGrid.RegisterController(this);
    }
    public void UnRegister()
    {
      this.mGrid.UnregisterController(this);
    }
    /// <summary>
    /// Read from the grid on each access, so it also reflects registrations made directly on the
    /// grid.
    /// </summary>
    public bool IsActive
    {
      get
      {
        return this.mGrid.IsControllerRegistered(this);
      }
    }

    #region Virtuals

    /// <summary>
    /// These entry points are internal and non-virtual, so a subclass changes behaviour only
    /// through the matching protected hook, whose result is returned unchanged.
    /// </summary>
    internal HandlerResult CustomCellStyle(CustomCellStyleEventArgs e)
    {
      return this.OnCustomCellStyle(e);
    }
    protected virtual HandlerResult OnCustomCellStyle(CustomCellStyleEventArgs e)
    {
      return HandlerResult.NotHandled;
    }
    internal HandlerResult Leave(EventArgs e)
    {
      return this.OnLeave(e);
    }
    protected virtual HandlerResult OnLeave(EventArgs e)
    {
      return HandlerResult.NotHandled;
    }
    internal HandlerResult MouseDown(MouseEventArgs e)
    {
      return this.OnMouseDown(e);
    }
    protected virtual HandlerResult OnMouseDown(MouseEventArgs e)
    {
      return HandlerResult.NotHandled;
    }
    internal HandlerResult MouseMove(MouseEventArgs e)
    {
      return this.OnMouseMove(e);
    }
    protected virtual HandlerResult OnMouseMove(MouseEventArgs e)
    {
      return HandlerResult.NotHandled;
    }
    internal HandlerResult MouseUp(MouseEventArgs e)
    {
      return this.OnMouseUp(e);
    }
    protected virtual HandlerResult OnMouseUp(MouseEventArgs e)
    {
      return HandlerResult.NotHandled;
    }
    internal HandlerResult CustomDrawRowHeaderCell(CustomDrawRowHeaderCellEventArgs e)
    {
      return this.OnCustomDrawRowHeaderCell(e);
    }
    protected virtual HandlerResult OnCustomDrawRowHeaderCell(CustomDrawRowHeaderCellEventArgs e)
    {
      return HandlerResult.NotHandled;
    }


    internal HandlerResult OffsetRow(RowOffsetEventArgs e)
    {
      return this.OnOffsetRow(e);
    }
    protected virtual HandlerResult OnOffsetRow(RowOffsetEventArgs e)
    {
      return HandlerResult.NotHandled;
    }
    internal HandlerResult CustomRowRenderOrder(CustomRowRenderOrderEventArgs e)
    {
      return this.OnCustomRowRenderOrder(e);
    }
    protected virtual HandlerResult OnCustomRowRenderOrder(CustomRowRenderOrderEventArgs e)
    {
      return HandlerResult.NotHandled;
    }

    internal HandlerResult ScrollPositionChanged(ScrollPositionChangedEventArgs e)
    {
      return this.OnScrollPositionChanged(e);
    }
    protected virtual HandlerResult OnScrollPositionChanged(ScrollPositionChangedEventArgs e)
    {
      return HandlerResult.NotHandled;
    }



    internal HandlerResult EndAddRow(AsyncCompletionEventArgs e)
    {
      return OnEndAddRow(e);
    }
    protected virtual HandlerResult OnEndAddRow(AsyncCompletionEventArgs e)
    {
      return HandlerResult.NotHandled;
    }


    #endregion

  }
}
