Imports T4.Api

''' <summary>
''' Position for a market without legs. Every figure is the one the exchange reports for this
''' market.
''' </summary>
Public Class PositionImplReal
  Implements IPositionImpl

#Region "Class Variables"

  Private moPosition As PositionReal

#End Region


#Region "Initialization"

  Public Sub New(ByVal poPos As PositionReal)
    moPosition = poPos
  End Sub

  ''' <summary>
  ''' Nothing to subscribe to, so Init and Dispose have no work to do.
  ''' </summary>
  Public Sub Init() Implements IPositionImpl.Init
  End Sub

#End Region

  Public Sub Dispose() Implements IPositionImpl.Dispose
  End Sub

#Region "Properties"

  Public ReadOnly Property IsImplied() As Boolean Implements IPositionImpl.IsImplied
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' A real position has no legs to balance, so this is always True.
  ''' </summary>
  Public ReadOnly Property ImpliedBalanced() As Boolean Implements IPositionImpl.ImpliedBalanced
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property Buys() As Integer Implements IPositionImpl.Buys
    Get
      Return moPosition.Message.Buys
    End Get
  End Property

  Public ReadOnly Property Sells() As Integer Implements IPositionImpl.Sells
    Get
      Return moPosition.Message.Sells
    End Get
  End Property

  Public ReadOnly Property DayBuys() As Integer Implements IPositionImpl.DayBuys
    Get
      Return moPosition.Message.DayBuys
    End Get
  End Property

  Public ReadOnly Property DaySells() As Integer Implements IPositionImpl.DaySells
    Get
      Return moPosition.Message.DaySells
    End Get
  End Property

  ''' <summary>
  ''' Profit is calculated here, unlike the implied position, which returns False.
  ''' </summary>
  Public ReadOnly Property CalculateUPL() As Boolean Implements IPositionImpl.CalculateUPL
    Get
      Return True
    End Get
  End Property


  ''' <summary>
  ''' Return the average open price for all trades that make up the position.  
  ''' </summary>

  Public ReadOnly Property AverageOpenPrice() As Price Implements IPositionImpl.AverageOpenPrice
    Get
      ' The market is passed so that the reported figures can be turned into a price.
      Return moPosition.Message.AverageOpenPrice(moPosition.Market)
    End Get
  End Property

  ''' <summary>
  ''' Returns the total fill price of today's executed buy trades 
  ''' </summary>

  Public ReadOnly Property DayTotalBuyFillPrice() As System.Nullable(Of Price) Implements IPositionImpl.DayTotalBuyFillPrice
    Get
      Dim oVal As New System.Nullable(Of Price)(moPosition.Message.DayTotalBuyFillPrice(moPosition.Market))
      Return oVal
    End Get
  End Property


  ''' <summary>
  ''' Returns the total fill price of today's executed sell trades 
  ''' </summary>

  Public ReadOnly Property DayTotalSellFillPrice() As System.Nullable(Of Price) Implements IPositionImpl.DayTotalSellFillPrice
    Get
      Dim oVal As New System.Nullable(Of Price)(moPosition.Message.DayTotalSellFillPrice(moPosition.Market))
      Return oVal
    End Get
  End Property

  ''' <summary>
  ''' Returns the total fill price of all executed buy trades 
  ''' </summary>

  Public ReadOnly Property TotalBuyFillPrice() As System.Nullable(Of Price) Implements IPositionImpl.TotalBuyFillPrice
    Get
      Dim oVal As New System.Nullable(Of Price)(moPosition.Message.TotalBuyFillPrice(moPosition.Market))
      Return oVal
    End Get
  End Property

  ''' <summary>
  ''' Returns the total fill price of all executed sell trades
  ''' </summary>

  Public ReadOnly Property TotalSellFillPrice() As System.Nullable(Of Price) Implements IPositionImpl.TotalSellFillPrice
    Get
      Dim oVal As New System.Nullable(Of Price)(moPosition.Message.TotalSellFillPrice(moPosition.Market))
      Return oVal
    End Get
  End Property


#End Region

End Class
