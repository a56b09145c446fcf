' Two scroll controls built on MultiButton, each with a pair of arrow items and an integer
' ScrollValue clamped between MinScrollValue and MaxScrollValue. A left-button click or a tick on
' an item moves the value by one, clamps it, stores it through ScrollValue and raises
' ScrollValueChanged only when the value changed. NoSlideHScroll places Left and Right side by
' side. NoSlideScroll stacks Up and Down and also raises TickUp or TickDown on every click or
' tick. The Min and Max setters keep Min no greater than Max by moving the other bound and the
' value.
Imports DALLEDEX.T4Controls

Public Class NoSlideHScroll

  Inherits MultiButton

  ''' <summary>
  ''' The handlers compare against these references: Left decreases the value and Right increases
  ''' it.
  ''' </summary>
  Private WithEvents moLeft As MultiButtonItem
  Private WithEvents moRight As MultiButtonItem
  Public Event ScrollValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)

  ''' <summary>
  ''' Starts at 0, below the default minimum of 1, until a setter or handler clamps it. A Right
  ''' click from 0 gives 1 and a Left click gives -1, which is clamped to 1; both differ from 0, so
  ''' the change event fires.
  ''' </summary>
  Private miScrollValue As Int32 = 0
  Private miMaxScrollValue As Int32 = 10
  Private miMinScrollValue As Int32 = 1

  Public Sub New()
    moLeft = New MultiButtonItem(Me, "Left", New Rectangle(0, 0, 10, 10), MultiButtonItem.SpecialButtonType.Left, Nothing, CheckModeType.Undefined, MultiButtonItem.ScaleModeType.Both, True, False)
    moRight = New MultiButtonItem(Me, "Right", New Rectangle(10, 0, 10, 10), MultiButtonItem.SpecialButtonType.Right, Nothing, CheckModeType.Undefined, MultiButtonItem.ScaleModeType.Both, True, False)
    ' The template size matches the combined bounds of the two 10x10 items at x 0 and x 10.
    SetScaleBothTemplate(New Point(0, 0), New Size(20, 10))

    Add(moLeft)
    Add(moRight)
  End Sub

  Public Overrides Sub OnItemClicked(ByVal poItem As MultiButtonItem, ByVal peMouseButtons As System.Windows.Forms.MouseButtons)
    Dim iScroll As Int32

    ' Only left-button clicks scroll; other buttons return without raising events.
    If peMouseButtons <> Windows.Forms.MouseButtons.Left Then Exit Sub

    iScroll = ScrollValue

    ' Decrement
    Select Case True
      ' Example of the clamp below: at value 10 with Max 10, Right gives 11, Min with 10 brings it
      ' back to 10, and since that equals the current value nothing is stored or raised.
      Case poItem Is moLeft
        iScroll -= 1
      Case poItem Is moRight
        iScroll += 1
    End Select

    ' Limit value
    iScroll = New List(Of Int32) From {MaxScrollValue, iScroll}.Min
    iScroll = New List(Of Int32) From {MinScrollValue, iScroll}.Max

    If iScroll.Equals(ScrollValue) = False Then
      ' Set value
      ScrollValue = iScroll

      ' Event
      RaiseEvent ScrollValueChanged(Me, EventArgs.Empty)
    End If

  End Sub

  ''' <summary>
  ''' Repeats the click logic without a mouse-button check; the speed-range argument is not used.
  ''' </summary>
  Public Overrides Sub OnItemTicked(ByVal poItem As MultiButtonItem, ByVal peScrollSpeedRange As ScrollSpeedRangeType)

    Dim iScroll As Int32 = ScrollValue

    ' Decrement
    Select Case True
      Case poItem Is moLeft
        iScroll -= 1
      Case poItem Is moRight
        iScroll += 1
    End Select

    ' Limit value
    iScroll = New List(Of Int32) From {MaxScrollValue, iScroll}.Min
    iScroll = New List(Of Int32) From {MinScrollValue, iScroll}.Max

    If iScroll.Equals(ScrollValue) = False Then
      ' Set value
      ScrollValue = iScroll

      ' Event
      RaiseEvent ScrollValueChanged(Me, EventArgs.Empty)
    End If
  End Sub

  Public Property ScrollValue() As Int32

    Get
      ScrollValue = miScrollValue
    End Get
    Set(ByVal piValue As Int32)

      ' Clamps against the stored bounds: with Min 1 and Max 10, assigning 15 stores 10 and
      ' assigning -3 stores 1. It raises no event itself; only the item handlers do.
      miScrollValue = piValue

      miScrollValue = New List(Of Int32) From {miMaxScrollValue, miScrollValue}.Min
      miScrollValue = New List(Of Int32) From {miMinScrollValue, miScrollValue}.Max

    End Set
  End Property

  Public Property MaxScrollValue() As Int32

    Get
      MaxScrollValue = miMaxScrollValue
    End Get
    Set(ByVal piValue As Int32)

      ' Pulls the value and the minimum down to the new maximum: with Min 1 and value 8, Max 5
      ' stores value 5, and Max 0 makes both Min and value 0.
      miMaxScrollValue = piValue

      miScrollValue = New List(Of Int32) From {miMaxScrollValue, miScrollValue}.Min
      miMinScrollValue = New List(Of Int32) From {miMaxScrollValue, miMinScrollValue}.Min

    End Set
  End Property

  Public Property MinScrollValue() As Int32

    Get
      MinScrollValue = miMinScrollValue
    End Get
    Set(ByVal piValue As Int32)

      ' Mirror of MaxScrollValue: pushes the value and the maximum up, so Min 12 with Max 10 makes
      ' both Max and value 12.
      miMinScrollValue = piValue

      miScrollValue = New List(Of Int32) From {miMinScrollValue, miScrollValue}.Max
      miMaxScrollValue = New List(Of Int32) From {miMaxScrollValue, miMinScrollValue}.Max

    End Set
  End Property

End Class


''' <summary>
''' Vertical variant of the same clamped counter, where Up decrements and Down increments.
''' </summary>
Public Class NoSlideScroll

  Inherits MultiButton

  Private WithEvents moUp As MultiButtonItem
  Private WithEvents moDown As MultiButtonItem
  Public Event TickUp()
  Public Event TickDown()
  Public Event ScrollValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)

  Private miScrollValue As Int32 = 0
  Private miMaxScrollValue As Int32 = 10
  Private miMinScrollValue As Int32 = 1

  Public Sub New()
    moUp = New MultiButtonItem(Me, "Up", New Rectangle(0, 0, 10, 10), MultiButtonItem.SpecialButtonType.Up, Nothing, CheckModeType.Undefined, MultiButtonItem.ScaleModeType.Both, True, False)
    moDown = New MultiButtonItem(Me, "Down", New Rectangle(0, 10, 10, 10), MultiButtonItem.SpecialButtonType.Down, Nothing, CheckModeType.Undefined, MultiButtonItem.ScaleModeType.Both, True, False)
    ' The template size matches the two 10x10 items stacked at y 0 and y 10.
    SetScaleBothTemplate(New Point(0, 0), New Size(10, 20))

    Add(moUp)
    Add(moDown)
  End Sub

  Public Overrides Sub OnItemClicked(ByVal poItem As MultiButtonItem, ByVal peMouseButtons As System.Windows.Forms.MouseButtons)
    Dim iScroll As Int32

    If peMouseButtons <> Windows.Forms.MouseButtons.Left Then Exit Sub

    ' Reads the field directly, while the store below goes through ScrollValue, so its clamp runs
    ' again.
    iScroll = miScrollValue

    ' Decrement
    Select Case True
      Case poItem Is moUp
        iScroll -= 1
      Case poItem Is moDown
        iScroll += 1
    End Select

    ' Limit value
    iScroll = New List(Of Int32) From {MaxScrollValue, iScroll}.Min
    iScroll = New List(Of Int32) From {MinScrollValue, iScroll}.Max

    If iScroll.Equals(miScrollValue) = False Then
      ' Set value
      ScrollValue = iScroll

      ' Event
      RaiseEvent ScrollValueChanged(Me, EventArgs.Empty)
    End If

    ' Fire the OnScroll handler
    Select Case True
      ' These fire whether or not the value moved, so listeners still get TickUp at the minimum or
      ' TickDown at the maximum.
      Case poItem Is moUp
        RaiseEvent TickUp()
      Case poItem Is moDown
        RaiseEvent TickDown()
    End Select

  End Sub

  ''' <summary>
  ''' Same path as a click, but with no mouse-button filter, so every tick also raises TickUp or
  ''' TickDown.
  ''' </summary>
  Public Overrides Sub OnItemTicked(ByVal poItem As MultiButtonItem, ByVal peScrollSpeedRange As ScrollSpeedRangeType)

    Dim iScroll As Int32 = miScrollValue

    ' Decrement
    Select Case True
      Case poItem Is moUp
        iScroll -= 1
      Case poItem Is moDown
        iScroll += 1
    End Select

    ' Limit value
    iScroll = New List(Of Int32) From {MaxScrollValue, iScroll}.Min
    iScroll = New List(Of Int32) From {MinScrollValue, iScroll}.Max

    If iScroll.Equals(miScrollValue) = False Then
      ' Set value
      ScrollValue = iScroll

      ' Event
      RaiseEvent ScrollValueChanged(Me, EventArgs.Empty)
    End If

    ' Fire the OnScroll handler
    Select Case True
      Case poItem Is moUp
        RaiseEvent TickUp()
      Case poItem Is moDown
        RaiseEvent TickDown()
    End Select

  End Sub

  Public Property ScrollValue() As Int32

    Get
      ScrollValue = miScrollValue
    End Get
    Set(ByVal piValue As Int32)

      miScrollValue = piValue

      miScrollValue = New List(Of Int32) From {miMaxScrollValue, miScrollValue}.Min
      miScrollValue = New List(Of Int32) From {miMinScrollValue, miScrollValue}.Max

    End Set
  End Property

  Public Property MaxScrollValue() As Int32

    Get
      MaxScrollValue = miMaxScrollValue
    End Get
    Set(ByVal piValue As Int32)

      ' Same bound handling as NoSlideHScroll: lowering Max also lowers the value and Min when
      ' they exceed it.
      miMaxScrollValue = piValue

      miScrollValue = New List(Of Int32) From {miMaxScrollValue, miScrollValue}.Min
      miMinScrollValue = New List(Of Int32) From {miMaxScrollValue, miMinScrollValue}.Min


    End Set
  End Property

  Public Property MinScrollValue() As Int32

    Get
      MinScrollValue = miMinScrollValue
    End Get
    Set(ByVal piValue As Int32)

      ' Raising Min also raises the value and Max when they are below it.
      miMinScrollValue = piValue

      miScrollValue = New List(Of Int32) From {miMinScrollValue, miScrollValue}.Max
      miMaxScrollValue = New List(Of Int32) From {miMaxScrollValue, miMinScrollValue}.Max

    End Set
  End Property

End Class
