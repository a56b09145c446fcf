Imports DALLEDEX.T4Grid.Configuration

Namespace OptionSheet.Config

    ''' <summary>
    ''' The two series settings the model builder's series page lists beside the model ones: the
    ''' rate type of the days-to-expiry rate and the at-the-money price the series was last valued
    ''' at (shown read-only).
    ''' </summary>
    Partial Friend Class SeriesConfig

        Private meDTERateType As OptionsMath.ModelRateType = OptionsMath.ModelRateType.Percent
        Private mdblAtMoneyPrice As Double? = Nothing

        <PropertyConfig("DTE Rate Type", "<h4>DTE RATE TYPE</h4><hr>How the rate used over the days to expiry is quoted.", CustomGroup:="Interest Rate Components")>
        <System.ComponentModel.DefaultValue(OptionsMath.ModelRateType.Percent)>
        Public Property DTERateType() As OptionsMath.ModelRateType
            Get
                Return meDTERateType
            End Get
            Set(ByVal value As OptionsMath.ModelRateType)
                meDTERateType = value
            End Set
        End Property

        <PropertyConfig("At the Money Price", "<h4>AT THE MONEY PRICE</h4><hr>The underlying price the series is valued at.", CustomGroup:="Model", Restorable:=False)>
        Public Property AtMoneyPrice() As Double?
            Get
                Return mdblAtMoneyPrice
            End Get
            Set(ByVal value As Double?)
                mdblAtMoneyPrice = value
            End Set
        End Property

    End Class

End Namespace
