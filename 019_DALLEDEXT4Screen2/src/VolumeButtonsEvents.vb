' Events of the volume pads (VolumeButtons, VolumeButtons2) to the contract window.
Public Delegate Sub PullOrdersEventHandler()
Public Delegate Sub FlattenPositionEventHandler()
Public Delegate Sub ReversePositionEventHandler()
Public Delegate Sub OrderLinkChangedEventHandler(ByVal peOrderLink As OrderLink)
Public Delegate Sub PriceTypeChangedEventHandler(ByVal pePriceType As PriceType)
Public Delegate Sub ActivationChangedEventHandler(ByVal poActivation As DALLEDEX.APIPlus.Activation)
Public Delegate Sub MouseUpEventHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
