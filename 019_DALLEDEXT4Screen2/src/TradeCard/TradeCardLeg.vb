' Models one leg of a trade card, keeping two sets of values taken from the same constructor
' arguments. Quantity, TheoPrice and BuySell can be edited later. The Orginal fields,
' OriginalRatio and FutureOption can only be read after construction.
Imports DALLEDEX.APIPlus
Namespace TradeCard
    Public Class TradeCardLeg

        Private mstrDescription As String
        Public ReadOnly Property Description As String
            Get
                Return Me.mstrDescription
            End Get
        End Property
        Private mintQuantity As Integer
        Public Property Quantity As Integer
            Get
                Return Me.mintQuantity
            End Get
            Set(value As Integer)
                ' Any value below 1 is raised to 1, so setting 0 or -3 stores 1. The constructor
                ' writes the field directly, so this rule applies only to later sets.
                Me.mintQuantity = Math.Max(1, value)
            End Set
        End Property
        ''' <summary>
        ''' The setter stores the given value as is, with no rounding, unlike the constructor.
        ''' </summary>
        Private moTheoPrice As Nullable(Of Price)
        Public Property TheoPrice As Nullable(Of Price)
            Get
                Return Me.moTheoPrice
            End Get
            Set(value As Nullable(Of Price))
                Me.moTheoPrice = value
            End Set
        End Property
        Private menBuySell As BuySell
        Public Property BuySell As BuySell
            Get
                Return Me.menBuySell
            End Get
            Set(value As BuySell)
                Me.menBuySell = value
            End Set
        End Property
        ''' <summary>
        ''' LegRatio returns the quantity passed to the constructor, which stays fixed when Quantity
        ''' is edited.
        ''' </summary>
        Private mintOrginalQuantity As Integer
        Public ReadOnly Property LegRatio As Integer
            Get
                Return Me.mintOrginalQuantity
            End Get
        End Property
        Private moOrginalTheo As Nullable(Of Price)
        Public ReadOnly Property OrginalTheo As Nullable(Of Price)
            Get
                Return Me.moOrginalTheo
            End Get
        End Property
        Private menOrginalBuySell As BuySell
        Public ReadOnly Property OrginalBuySell As BuySell
            Get
                Return Me.menOrginalBuySell
            End Get
        End Property
        Private mdblOriginalRatio As Double
        Public ReadOnly Property OriginalRatio As Double
            Get
                Return Me.mdblOriginalRatio
            End Get
        End Property
        Private menFutureOption As OptionsMath.FutureOptionType
        Public ReadOnly Property FutureOption As OptionsMath.FutureOptionType
            Get
                Return Me.menFutureOption
            End Get
        End Property
        Public Sub New(market As Market, quantity As Integer, theo As Nullable(Of Price), description As String, buysell As BuySell, futureoption As OptionsMath.FutureOptionType,
                       ratio As Double)
            Me.mintQuantity = quantity
            ' GetValueOrDefault means a Nothing theo is rounded from the default Price rather than
            ' kept empty.
            Me.moTheoPrice = theo.GetValueOrDefault().RoundDown(market)
            Me.mstrDescription = description
            Me.menBuySell = buysell
            Me.mintOrginalQuantity = quantity
            ' Keeps the unrounded input, including Nothing, unlike TheoPrice above.
            Me.moOrginalTheo = theo
            Me.menOrginalBuySell = buysell
            Me.mdblOriginalRatio = ratio
            Me.menFutureOption = futureoption
        End Sub
    End Class
End Namespace
