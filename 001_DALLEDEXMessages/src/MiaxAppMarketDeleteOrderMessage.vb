' Carries a delete-order message. After the base header its body holds only a 4-byte instrument ID
' and an 8-byte order ID, written and read in that order, and both are saved to XML as plain
' numbers.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketDeleteOrderMessage
    Inherits MiaxAppMarketBase

    Public InstrumentId As UInteger
    Public OrderId As ULong

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the base header first, so the stream must be at the start of the whole message.
    ''' </summary>
    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.DeleteOrderMessage
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(Me.InstrumentId)
        Writer.Write(Me.OrderId)
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.InstrumentId = Reader.ReadUInt32()
        Me.OrderId = Reader.ReadUInt64
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "InstrumentId", Me.InstrumentId)
        XMLUtil.SaveAttribute(Root, "OrderId", Me.OrderId)
    End Sub
End Class
