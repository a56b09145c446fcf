' Prop-firm options: an enable switch and the commission exclusion scope, which starts as
' LiquidationFeeOnly.
Imports System.ComponentModel

Public Class FirmPropFirm

  <DefaultValue(False)> Public Property Enabled As Boolean

  <DefaultValue(0)> Public Property CommissionExclusionScope As PropFirmCommissionExclusionScope = PropFirmCommissionExclusionScope.LiquidationFeeOnly

End Class
