' Holds helper types for the option strategy solver form: column positions for its leg data, a
' delegate shape for market depth updates, a tooltip text builder for greek amounts per lot size,
' and event arguments that flag which parts of a strategy leg changed. QuickInfo does all its work
' in the constructor, so its text reflects the values passed at creation; setting FormatAmount or
' GreeksName later does not rebuild QuickInfoForLots. StrategyLegChangedEventArgs cannot change
' after construction.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Common
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.GenericUtils

Namespace OptionStrategySolver


    Partial Public Class frmOptionStrategySolver
        Inherits frmCore
        Implements IConfigHost

        ''' <summary>
        ''' Zero-based positions 0 through 6 for leg data; changing a member's value changes every
        ''' index read through this enum.
        ''' </summary>
        Public Enum LegColDataIndex
            UniqueID = 0
            Quantity = 1
            Contract = 2
            Description = 3
            Theoretical = 4
            Delta = 5
            BuySell = 6
        End Enum

        ''' <summary>
        ''' Delegate matching a handler that takes a sender and an APIPlus.MarketDepth.
        ''' </summary>
        Private Delegate Sub StrategyMarketDepthUpdateDelegate(ByVal sender As Object, ByVal poDepth As APIPlus.MarketDepth)
    End Class

    Public Class QuickInfo
        Dim mQuickInfoForLots As String
        Dim mGreeksName As String
        Dim mShowHedge As Boolean
        Dim mToolTipBalloon As Boolean
        Dim mFormatAmount As Byte
        Dim mToolTipTitle As String
        Dim mInitalValue As Double

        ''' <summary>
        ''' Builds one line for each of the fixed lot sizes 25, 50, 75 and 100 from InitalValue
        ''' times the lot, rounded to TrimAmount decimal places, then joins the lines with CRLF into
        ''' QuickInfoForLots.
        ''' </summary>
        Public Sub New(ByVal ShowHedge As Boolean, ByVal IsBalloonToolTip As Boolean, ByVal TrimAmount As Byte, ByVal WhichGreekName As String, ByVal InitalValue As Double)
            mShowHedge = ShowHedge
            mToolTipBalloon = IsBalloonToolTip
            mFormatAmount = TrimAmount
            mGreeksName = WhichGreekName
            mInitalValue = InitalValue
            Dim Lots() As Integer = {25, 50, 75, 100} 'hardcoded based on what is being asked, user cannot change parameters
            Dim AmtInt(3) As Double

            Dim AmtStr(3) As String
            For count As Integer = 0 To 3
                ' FormatNumber returns a string that is converted back to Double, so only the
                ' rounding survives: 0.2 times 25 with one decimal gives 5, not "5.0".
                AmtInt(count) = FormatNumber(mInitalValue * Lots(count), mFormatAmount)
                If ShowHedge = True Then
                    ' The formatted text is used as the resource key. Square brackets mark values
                    ' and angle brackets stand in for braces, which String.Format would take as
                    ' format items. For the example above with Delta the key is "[-5] = Hedge
                    ' [5] = [Delta]    <[25] lot>", where the negated amount is the hedge.
                    AmtStr(count) = ResourceManager.GetResourceString(Me.GetType, String.Format("[{0}] = Hedge    [{1}] = [{2}]    <[{3}] lot>", AmtInt(count) * -1, AmtInt(count), WhichGreekName, Lots(count)))
                Else
                    AmtStr(count) = ResourceManager.GetResourceString(Me.GetType, String.Format("[{0}]    <[{1}] lot>", AmtInt(count), Lots(count)))
                End If
                ' After the lookup the brackets are stripped and angle brackets become braces.
                ' When the resource text matches the key, this gives text like "-5 = Hedge    5 =
                ' Delta    {25 lot}".
                AmtStr(count) = Replace(AmtStr(count), "[", "")
                AmtStr(count) = Replace(AmtStr(count), "]", "")
                AmtStr(count) = Replace(AmtStr(count), "<", "{")
                AmtStr(count) = Replace(AmtStr(count), ">", "}")
            Next count
            If ShowHedge = True Then
                ' The title ends with two CRLF pairs, leaving a blank line between it and any text
                ' placed after it.
                mToolTipTitle = ResourceManager.GetResourceString(Me.GetType, String.Format("Hedge & [{0}] given number of lots.", WhichGreekName)) + vbCrLf + vbCrLf
            Else
                mToolTipTitle = ResourceManager.GetResourceString(Me.GetType, String.Format("[{0}] given number of lots.", WhichGreekName)) + vbCrLf + vbCrLf
            End If
            mToolTipTitle = Replace(mToolTipTitle, "[", "")
            mToolTipTitle = Replace(mToolTipTitle, "]", "")
            mQuickInfoForLots = Join(AmtStr, vbCrLf)
        End Sub

        Public ReadOnly Property ShowHedge() As Boolean
            Get
                Return mShowHedge
            End Get
        End Property

        Public Property QuickInfoForLots() As String
            Get
                Return mQuickInfoForLots
            End Get
            Set(ByVal value As String)
                mQuickInfoForLots = value
            End Set
        End Property

        Public Property GreeksName() As String
            Get
                Return mGreeksName
            End Get
            Set(ByVal value As String)
                mGreeksName = value
            End Set
        End Property

        Public ReadOnly Property ToolTipBalloon() As Boolean
            Get
                Return mToolTipBalloon
            End Get
        End Property

        Public Property FormatAmount() As Byte
            Get
                Return mFormatAmount
            End Get
            Set(ByVal value As Byte)
                mFormatAmount = value
            End Set
        End Property


    End Class


    ''' <summary>
    ''' Carries four flags telling listeners which of ratio, buy/sell, leg price and leg delta
    ''' changed; several may be true at once.
    ''' </summary>
    Friend Class StrategyLegChangedEventArgs
        Inherits System.EventArgs
        Private miOriginalRatio As Integer
        Private miNewRatio As Integer

        Private mbRatioChanged As Boolean = False
        Public ReadOnly Property RatioChanged() As Boolean
            Get
                Return mbRatioChanged
            End Get
        End Property

        Private mbLegPriceChanged As Boolean = False
        Public ReadOnly Property LegPriceChanged() As Boolean
            Get
                Return mbLegPriceChanged
            End Get
        End Property

        Private mbLegDeltaChanged As Boolean = False
        Public ReadOnly Property LegDeltaChanged() As Boolean
            Get
                Return mbLegDeltaChanged
            End Get
        End Property

        Private mbBuySellChanged As Boolean = False
        Public ReadOnly Property BuySellChanged() As Boolean
            Get
                Return mbBuySellChanged
            End Get
        End Property

        ''' <summary>
        ''' Parameter order is ratio, buysell, legprice, legdelta, which differs from the order the
        ''' properties are declared in, so positional arguments must follow this order.
        ''' </summary>
        Public Sub New(ByVal ratio As Boolean, ByVal buysell As Boolean, ByVal legprice As Boolean, ByVal legdelta As Boolean)
            MyBase.New()
            mbRatioChanged = ratio
            mbBuySellChanged = buysell
            mbLegPriceChanged = legprice
            mbLegDeltaChanged = legdelta
        End Sub
    End Class

End Namespace
