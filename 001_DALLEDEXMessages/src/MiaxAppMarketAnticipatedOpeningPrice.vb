' Carries the anticipated opening price and match quantity for one instrument. After the base
' header it writes or reads InstrumentID, then the price through the shared Price9 helpers, then
' OpeningMatchQuantity as a 4-byte unsigned integer.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketAnticipatedOpeningPrice
    Inherits MiaxAppMarketBase

    Public InstrumentID As UInteger
    Public AnticipatedOpeningPrice As Decimal
    Public OpeningMatchQuantity As UInteger

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The reader must be at the start of the base header, because ReadBytes reads the header
    ''' before this message's own fields.
    ''' </summary>
    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.AnticipatedOpeningPrice
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(Me.InstrumentID)
        WritePrice9(Writer, Me.AnticipatedOpeningPrice)
        Writer.Write(Me.OpeningMatchQuantity)
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.InstrumentID = Reader.ReadUInt32()
        Me.AnticipatedOpeningPrice = ReadPrice9(Reader)
        Me.OpeningMatchQuantity = Reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "InstrumentID", Me.InstrumentID)
        XMLUtil.SaveAttribute(Root, "AnticipatedOpeningPrice", Me.AnticipatedOpeningPrice)
        XMLUtil.SaveAttribute(Root, "OpeningMatchQuantity", Me.OpeningMatchQuantity)
    End Sub
End Class
