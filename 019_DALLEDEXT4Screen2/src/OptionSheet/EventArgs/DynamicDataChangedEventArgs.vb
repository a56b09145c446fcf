' Carries flags saying which parts of the option sheet's dynamic data have changed. A handler can
' test each flag on its own, or test Changed to see whether any of them is set. Every flag is
' fixed when the object is built and is only read after that.
Namespace OptionSheet.EventArgs

    Public Class DynamicDataChangedEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' An instance built this way leaves every flag False, so Changed returns False.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal oldatmcash As System.Nullable(Of Double), ByVal newatmcash As System.Nullable(Of Double), _
                       ByVal timetoexpirychanged As Boolean, ByVal serieschanged As Boolean, ByVal settingschanged As Boolean, _
                       ByVal settlementchanged As Boolean, ByVal userstaticpricechanged As Boolean)
            mblnTimeToExpiryChanged = timetoexpirychanged
            ' The ATM flag is worked out here from the two cash values rather than passed in.
            ' Nullable Equals treats two empty values as equal, so Nothing against Nothing gives
            ' False, Nothing against 101.5 gives True, and 101.5 against 101.5 gives False.
            mblnATMChanged = Not oldatmcash.Equals(newatmcash)
            mblnSeriesChanged = serieschanged
            mblnSharedSettingsChanged = settingschanged
            mblnSettlementChanged = settlementchanged
            mblnUserStaticPriceChanged = userstaticpricechanged
        End Sub

        Private mblnTimeToExpiryChanged As Boolean = False
        Private mblnATMChanged As Boolean = False
        Private mblnSeriesChanged As Boolean = False
        Private mblnSharedSettingsChanged As Boolean = False
        Private mblnSettlementChanged As Boolean = False
        Private mdblOldATMCash As System.Nullable(Of Double)
        Private mdblNewATMCash As System.Nullable(Of Double)
        Private mblnUserStaticPriceChanged As Boolean = False


        Public ReadOnly Property AtTheMoneyChanged() As Boolean
            Get
                Return mblnATMChanged
            End Get
        End Property

        Public ReadOnly Property TimeToExpiryChanged() As Boolean
            Get
                Return mblnTimeToExpiryChanged
            End Get
        End Property

        Public ReadOnly Property SeriesChanged() As Boolean
            Get
                Return mblnSeriesChanged
            End Get
        End Property

        Public ReadOnly Property SettingsChanged() As Boolean
            Get
                Return mblnSharedSettingsChanged
            End Get
        End Property


        Public ReadOnly Property SettlementChanged() As Boolean
            Get
                Return mblnSettlementChanged
            End Get
        End Property

        Public ReadOnly Property UserStaticPriceChanged() As Boolean
            Get
                Return mblnUserStaticPriceChanged
            End Get
        End Property

        ''' <summary>
        ''' Returns True when at least one of the six flags is set. For example, if only
        ''' timetoexpirychanged was True, this still returns True.
        ''' </summary>
        Public ReadOnly Property Changed() As Boolean
            Get
                Return mblnTimeToExpiryChanged Or mblnATMChanged Or mblnSeriesChanged Or mblnSharedSettingsChanged Or mblnSettlementChanged Or mblnUserStaticPriceChanged
            End Get
        End Property

    End Class

End Namespace
