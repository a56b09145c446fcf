' Holds the user's order-entry preferences and exposes them, with captions and editor limits, to
' the configuration framework through IConfigurable. Some properties keep their own backing fields
' and some are plain auto-properties. KeyboardTicket and OrderTags keep no state here: they read
' and write the shared GlobalCore.Settings objects. Several setters rewrite the incoming value
' based on the build (IsAlpha), the master user's AutoPull or the user's role. The AutoVolume
' properties share one integer in which -1 means the reset feature is off, and FilterProperty and
' IsEnabled tell the editor how to treat those entries.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings.Config

    <ConfigurableAttribute("Order Entry")>
    Public Class OrderEntrySettings
        Implements IConfigurable

#Region "Variables"

        ''' <summary>
        ''' A new GUID string is created per instance and backs ObjectId, so each instance carries
        ''' its own ID.
        ''' </summary>
        Private mConfigID As String = Guid.NewGuid().ToString
        Private mblnAdvancedKeyboardShortcuts As Boolean = False
        Private mblnMouseDownTrading As Boolean
        Private meAutoPull As AutoPullType
        ''' <summary>
        ''' Auto quantity reset value: -1 means the feature is off, and 0 or more is the quantity to
        ''' reset to.
        ''' </summary>
        Private miAutoVolume As Integer
        Private meTradeConfirmations As TradeConfirm

#End Region

        ''' <summary>
        ''' Backed settings are set through their fields, not their properties. As a result,
        ''' construction does not run the AutoPull setter's master-user lookup and does not push
        ''' MouseDownTrading into APIPlus.Settings. Auto-properties are set through Me.
        ''' </summary>
        Sub New()

            Me.LastTradeTotalVolume = True
            Me.XMouse = True

            mblnMouseDownTrading = False
            meAutoPull = AutoPullType.None
            ' Starting at -1 means auto quantity reset begins switched off, so AutoVolumeEnabled
            ' reads False.
            miAutoVolume = -1

            Me.ForceDelayMarketConfirmation = True
            Me.OneClickStop = False
            meTradeConfirmations = TradeConfirm.None

            Me.TradeConfirmThenPull = False
            Me.ResetOrderType = False
            Me.ReviseToMarket = False
            Me.ReviseToMarketSlippage = 10
            ' 99999 equals the editor's MaxValue for this property, so the default is the largest
            ' clip the spin editor allows.
            Me.RightClickNetClip = 99999
            Me.AntiFrontRunning = False

        End Sub

        ''' <summary>
        ''' Honoured only in alpha builds. Outside them the getter reports False, the setter stores
        ''' False whatever is passed, and FilterProperty flags the entry as filtered.
        ''' </summary>
        <PropertyConfig("Advanced Keyboard Shortcuts", "<h4>Advanced Keyboard Shortcuts</h4><hr><p>Lock / Unlock All Trading = X</p>",
                        CustomGroup:="Keyboard Shortcuts")>
        Public Property AdvancedKeyboardShortcuts As Boolean
            Get
                If APIPlus.Settings.IsAlpha Then
                    Return mblnAdvancedKeyboardShortcuts
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)
                If APIPlus.Settings.IsAlpha Then
                    mblnAdvancedKeyboardShortcuts = value
                Else
                    mblnAdvancedKeyboardShortcuts = False
                End If
            End Set
        End Property

        ''' <summary>
        ''' Has no backing field: reads and writes go straight to
        ''' GlobalCore.Settings.OrderTicketSettings.KeyboardTicket, so this entry and the one in
        ''' OrderTicketSettings always show the same value.
        ''' </summary>
        <PropertyConfig("Keyboard Tickets Enabled", "<h4>Keyboard Tickets Enabled</h4><hr><p>Whether keyboard order entry tickets are enabled.  NOT available for Risk Managers or Administrators.</p>", CustomGroup:="Keyboard Shortcuts", Restorable:=False)>
        Public Property KeyboardTicket As Boolean
            Get
                Return GlobalCore.Settings.OrderTicketSettings.KeyboardTicket
            End Get
            Set(value As Boolean)
                GlobalCore.Settings.OrderTicketSettings.KeyboardTicket = value
            End Set
        End Property

        <PropertyConfig("Cumulative At Price", "<h4>Cumulative At Price</h4><hr><p>Trade volume can be displayed as either the most recent individual trade volume or the cumulative volume traded at the most recent trade price.  In total trade mode the trace volume is reset to zero if a new price is traded.<p>",
                        CustomGroup:="Last Trade", Restorable:=False)>
        Public Property LastTradeTotalVolume As Boolean

        <PropertyConfig("Mouse Auto Focus", "<h4>Mouse Auto Focus</h4><hr><p>Contract windows will be become active by simply rolling the mouse over them.</p>",
            CustomGroup:="Mouse", Restorable:=False)>
        Public Property XMouse As Boolean

        <PropertyConfig("Mouse Down Submission Mode", "<h4>Mouse Down Submission Mode</h4><hr><p>Submission can either occur on a mouse down or a mouse up.</p>",
            CustomGroup:="Mouse", Restorable:=False)>
        Public Property MouseDownTrading As Boolean
            Get
                Return mblnMouseDownTrading
            End Get
            Set(value As Boolean)
                mblnMouseDownTrading = value
                ' Keeps the APIPlus-wide flag in step with this setting. The getter reads only the
                ' local field, so a change made directly on APIPlus.Settings does not show up
                ' here.
                APIPlus.Settings.MouseDownTrading = value
            End Set
        End Property

        <PropertyConfig("Auto Pull", "<h4>Auto Pull</h4><hr><p>Attempts to cancel orders that are already working that may fill against an order being placed.</p><p>User:  Will pull orders accross all accounts for a particular user.<p>Account:  Will only pull orders that exist in the same account as the order being placed.</p>",
            CustomGroup:="Pull", Restorable:=False)>
        Public Property AutoPull As AutoPullType
            Get
                ' For risk or administrator roles, a stored Master is reported as User; the stored
                ' value itself is left untouched.
                If GlobalCore.Host.UserData.InRoleRiskOrAdministrator AndAlso (meAutoPull = AutoPullType.Master) Then
                    'Temporary Fix.  This functionality will be corrected.
                    Return AutoPullType.[User]
                End If

                Return meAutoPull
            End Get
            Set(value As AutoPullType)
                ' If the master user's AutoPull is anything other than None, it replaces whatever
                ' is being set. Example: the master user has Account and the caller sets None, so
                ' Account is stored.
                If GlobalCore.Host.UserData.MasterUser.AutoPull = AutoPullType.None Then
                    meAutoPull = value
                Else
                    meAutoPull = GlobalCore.Host.UserData.MasterUser.AutoPull
                End If

                ' Even after that override, risk and administrator roles cannot keep Master: it is
                ' stored as User, which matches what the getter reports.
                If GlobalCore.Host.UserData.InRoleRiskOrAdministrator AndAlso (meAutoPull = AutoPullType.Master) Then
                    meAutoPull = AutoPullType.[User]
                End If
            End Set
        End Property

        <PropertyConfig("Auto Quantity Reset", "<h4>Auto Reset Quantity</h4><hr><p>A contract window quantity will automatically be reset to the specified value after an order is submitted.</p>",
            CustomGroup:="Submission", Restorable:=False)>
        Public Property AutoVolumeEnabled As Boolean
            Get
                ' Enabled is derived, not stored: any value other than -1, including 0, counts as
                ' on.
                Return miAutoVolume <> -1
            End Get
            Set(value As Boolean)
                ' Turning the feature on writes 0 and turning it off writes -1, so any earlier
                ' quantity is lost. Example: with AutoVolume at 5, setting Enabled to False and
                ' then True leaves AutoVolume at 0.
                If value Then
                    miAutoVolume = 0
                Else
                    miAutoVolume = -1
                End If
            End Set
        End Property

        <PropertyConfig("Auto Quantity Reset Value", "<h4>Auto Quantity Reset Value</h4><hr><p>A contract window quantity will automatically be reset to the specified value after an order is submitted.</p>",
            MinValue:=0, MaxValue:=99999, DisplayDecimals:=0, ValueIncrement:=1,
            CustomEditor:="CommitOnlyNumSpin", CustomGroup:="Submission", Restorable:=False)>
        Public Property AutoVolumeDisplay As Integer
            Get
                ' Clamps the -1 sentinel to 0 for the spin editor, so a disabled setting displays
                ' 0.
                Return Math.Max(miAutoVolume, 0)
            End Get
            Set(value As Integer)
                ' Writes straight to the shared field. Setting 3 while the feature is disabled
                ' therefore also makes AutoVolumeEnabled True.
                miAutoVolume = value
            End Set
        End Property

        <PropertyConfig("Auto Quantity Reset Value", "", CustomGroup:="Submission", Restorable:=False)>
        Public Property AutoVolume As Integer
            Get
                ' Returns the unclamped field, -1 included. FilterProperty always flags this
                ' entry, so only code sees the raw value.
                Return miAutoVolume
            End Get
            Set(value As Integer)
                miAutoVolume = value
            End Set
        End Property

        <PropertyConfig("Delay Market Confirmation", "<h4>Delay Market Confirmation</h4><hr><p>Provides confirmation of an order prior to being submitted into a delay market.</p>",
            CustomGroup:="Submission", Restorable:=False)>
        Public Property ForceDelayMarketConfirmation As Boolean

        <PropertyConfig("One Click Stop", "<h4>One Click Stop</h4><hr><p>Submits a stop order with a single click.  Normal behavior is to enter a limit order which should fill instantly at the same price.</p>",
            CustomGroup:="Submission", Restorable:=False)>
        Public Property OneClickStop As Boolean

        <PropertyConfig("Order Confirmation", "<h4>Order Confirmation</h4><hr><p>Provides confirmation of an order prior to being submitted.</p>",
           CustomGroup:="Submission", Restorable:=False)>
        Public Property TradeConfirmations As TradeConfirm
            Get
                Return meTradeConfirmations
            End Get
            Set(value As TradeConfirm)
                meTradeConfirmations = value
                ' A raw value of 999 is replaced with TradeConfirm.Order; any other value is kept
                ' exactly as passed.
                If value = 999 Then meTradeConfirmations = TradeConfirm.Order
            End Set
        End Property

        <PropertyConfig("Order Tags", "<h4>Order Tags</h4><hr><p>Preconfigured list of order tags that are made available to the order ticket and order book for quick revision.</p>",
           CustomGroup:="Submission", CustomEditor:="OrderTagEditor", Restorable:=False)>
        Public Property OrderTags As String
            Get
                Return GlobalCore.Settings.OrderbookSettings.OrderTags
            End Get
            Set(value As String)
                GlobalCore.Settings.OrderbookSettings.OrderTags = value
            End Set
        End Property

        ''' <summary>
        ''' True only for Order, Pull, Roll and Revise. None, and any value outside those four,
        ''' gives False.
        ''' </summary>
        Public Function IsTradeConfirmEnabled() As Boolean
            Select Case meTradeConfirmations
                Case TradeConfirm.Order, TradeConfirm.Pull, TradeConfirm.Roll, TradeConfirm.Revise
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        <PropertyConfig("Pull After Confirmation", "<h4>Pull After Confirmation</h4><hr><p>If True Pulls will occur only after a pull confirmation.  It is concidered higher risk to prompt prior any pull due to the delay it adds in a panic moment.</p>",
           CustomGroup:="Submission")>
        Public Property TradeConfirmThenPull As Boolean

        <PropertyConfig("Reset Order Type", "<h4>Reset Order Type</h4><hr><p>Resets a contract window to limit order mode following the submission of an order.</p>",
           CustomGroup:="Submission", Restorable:=False)>
        Public Property ResetOrderType As Boolean

        <PropertyConfig("Revise to Market", "", CustomGroup:="Submission")>
        Public Property ReviseToMarket As Boolean
        <PropertyConfig("Revise to Market Slippage", "", MinValue:=0, MaxValue:=999, DisplayDecimals:=0, ValueIncrement:=1, CustomGroup:="Submission")>
        Public Property ReviseToMarketSlippage As Integer

        <PropertyConfig("Right Click Net Clip", "<h4>Right Click Net Clip</h4><hr><p>Applies a custom clip size to the net position quantitiy when clicking on net position.</p>",
           CustomGroup:="Submission", MinValue:=0, MaxValue:=99999, DisplayDecimals:=0, ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin", Restorable:=False)>
        Public Property RightClickNetClip As Integer
        <PropertyConfig("Right Drag Drop Submit Then Cancel", "<h4>Right Drag Drop Submit Then Cancel</h4><hr><p>WARNING: THIS FEATURE CAN RESULT IN DOUBLE FILLS!  There is a believe that front running can occur at the exchange matching engine.  When orders are revised at the exchange the original order must be canceled and a new order created.  Both the order cancelation and order submission would result in notifications being broadcast to users.  The understanding is that a 3rd party can intercept the cancelation and submit a new order in front of the order that is part of the original revision.  This feature submits a new order prior to canceling the original order which should eliminate the possability of front running.  This feature does not work on linked or activation orders.</p>",
           CustomGroup:="Submission")>
        Public Property AntiFrontRunning As Boolean

#Region "Configuration"

        ''' <summary>
        ''' Category, ObjectName and the class attribute all use the same "Order Entry" text.
        ''' </summary>
        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Order Entry"
            End Get
        End Property

        ''' <summary>
        ''' Returns True for entries to be filtered: AutoVolume always, and
        ''' AdvancedKeyboardShortcuts outside alpha builds. Entries are matched by name string, so
        ''' renaming a property without updating these cases stops it being filtered.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Select Case propertyname
                Case "AdvancedKeyboardShortcuts"
                    If APIPlus.Settings.IsAlpha Then
                        Return False
                    Else
                        Return True
                    End If
                Case "AutoVolume"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Only AutoVolumeDisplay depends on state: it is enabled while the shared field is not -1.
        ''' Every other entry stays enabled.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Select Case propertyname
                Case "AutoVolumeDisplay"
                    If AutoVolumeEnabled Then
                        Return True
                    Else
                        Return False
                    End If
                Case Else
                    Return True
            End Select
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                ' mConfigID is already a String, so ToString returns the same text.
                Return mConfigID.ToString
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Order Entry"
            End Get
        End Property

#End Region

    End Class

End Namespace
