''' <summary>
''' Traded volume at one price level. Every value is set once in the constructor, so an update needs
''' a new instance.
''' </summary>
Public Class VolumeAtPrice

  ''' <summary>Price</summary>
  Public ReadOnly Property Price As Price

  ''' <summary>Volume at the price</summary>
  Public ReadOnly Property Volume As Integer

  ''' <summary>BidVolume at the price</summary>
  Public ReadOnly Property BidVolume As Integer

  ''' <summary>OfferVolume at the price</summary>
  Public ReadOnly Property OfferVolume As Integer

  ''' <summary>last time the volume at price was updated</summary>
  Public ReadOnly Property Time As Date

  ''' <summary>Add a volume at a price, keeps a Volume, BidVolume, OfferVolume, LastTransactionTime entries for each price level.  Default Constructor cannot be used.</summary>
  ''' <param name="price">Price</param><param name="volume">int Volume</param><param name="bidvolume">int BidVolume</param><param name="offervolume">int OfferVolume</param>
  ''' <param name="time">DateTime Time</param>
  Public Sub New(price As Price, volume As Integer, bidvolume As Integer, offervolume As Integer, time As DateTime)
    ' Values are stored as given; nothing checks that BidVolume plus OfferVolume equals Volume or
    ' that volumes are positive.
    _Price = price
    _Volume = volume
    _BidVolume = bidvolume
    _OfferVolume = offervolume
    _Time = time
  End Sub

End Class
