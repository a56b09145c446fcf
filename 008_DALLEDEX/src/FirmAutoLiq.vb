' Holds a firm's automatic-liquidation settings: margin percentages, switches for pre-trade
' checks, trace and account-block timings, alert targets and prop-firm options. DefaultValue
' attributes only describe defaults to serializers and designers; the starting values come from
' the property types and the field initializers.
Imports System.ComponentModel

Public Class FirmAutoLiq
  <DefaultValue(False)> Public Property Enabled As Boolean
  <DefaultValue(0)> Public Property PreTradeMarginPC As Integer
  <DefaultValue(0)> Public Property DayTradingMarginPC As Integer
  <DefaultValue(0)> Public Property OvernightMarginPC As Integer

  <DefaultValue("")> Public Property PolicyURL As String

  <DefaultValue(False)> Public Property GetClosedTimeForLiquidationDisabled As Boolean

  <DefaultValue(False)> Public Property DisableMarginPreTradeChecks As Boolean
  <DefaultValue(False)> Public Property DisableNetEquityPreTradeChecks As Boolean

  <DefaultValue(False)> Public Property IgnoreWorkingOrderMargin As Boolean

  <Obsolete("No longer used")> <DefaultValue(False)> Public Property EnableParentFirmRiskStatusFloor As Boolean

  ''' <summary>
  ''' Both the getter and the setter raise values below 10 to 10, so setting 5 reads back as 10.
  ''' </summary>
  <DefaultValue(60)> Public Property LiquidationCheckTraceSnapshotSeconds As Integer
    Get
      Return Math.Max(miLiquidationCheckTraceSnapshotSeconds, 10)
    End Get
    Set(value As Integer)
      miLiquidationCheckTraceSnapshotSeconds = Math.Max(value, 10)
    End Set
  End Property
  Private miLiquidationCheckTraceSnapshotSeconds As Integer = 60

  ''' <summary>
  ''' Clamped to the range 0 to 600 on both set and get: 900 becomes 600, and -5 becomes 0.
  ''' </summary>
  <DefaultValue(0)> Public Property AccountBlockedSeconds As Integer
    Get
      Return Math.Max(Math.Min(miAccountBlockedSeconds, 600), 0)
    End Get
    Set(value As Integer)
      miAccountBlockedSeconds = Math.Max(Math.Min(value, 600), 0)
    End Set
  End Property
  Private miAccountBlockedSeconds As Integer = 0

  ''' <summary>
  ''' Nested settings objects are created with each instance, so they start as objects rather than
  ''' Nothing.
  ''' </summary>
  Public Property FailedLiquidationAlert As New LiquidationAlert
  Public Property LateLiquidationAlert As New LiquidationAlert
  
  Public Property PropFirm As New FirmPropFirm
End Class
