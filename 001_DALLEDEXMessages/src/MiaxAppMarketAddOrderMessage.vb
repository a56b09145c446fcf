' Represents a market add-order message and converts it to binary through WriteBytes and
' ReadBytes, and to XML attributes through WriteXML. Each method calls the MiaxAppMarketBase
' version first, so the shared header always comes before the order fields. ReadBytes must read
' fields in exactly the order WriteBytes writes them.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketAddOrderMessage
    Inherits MiaxAppMarketBase

    Public InstrumentId As UInteger
    Public OrderType As MarketOrderType
    Public OrderId As ULong
    Public OrderSide As MarketOrderSide
    Public Price As Decimal
    Public Size As UInteger

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.AddOrderMessage
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(Me.InstrumentId)
        Writer.Write(CByte(Me.OrderType))
        Writer.Write(Me.OrderId)
        Writer.Write(CByte(Me.OrderSide))
        WritePrice9(Writer, Me.Price)
        Writer.Write(Me.Size)
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.InstrumentId = Reader.ReadUInt32()
        ' The byte is stored in the enum with no range check, so a value the enum does not define
        ' is kept unchanged.
        Me.OrderType = Reader.ReadByte()
        Me.OrderId = Reader.ReadUInt64
        Me.OrderSide = Reader.ReadByte()
        Me.Price = ReadPrice9(Reader)
        Me.Size = Reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "InstrumentId", Me.InstrumentId)
        ' OrderType and OrderSide are saved to XML as their numeric byte, not as the enum name
        ' that the base uses for MessageType.
        XMLUtil.SaveAttribute(Root, "OrderType", CByte(Me.OrderType))
        XMLUtil.SaveAttribute(Root, "OrderId", Me.OrderId)
        XMLUtil.SaveAttribute(Root, "OrderSide", CByte(Me.OrderSide))
        XMLUtil.SaveAttribute(Root, "Price", Me.Price)
        XMLUtil.SaveAttribute(Root, "Size", Me.Size)
    End Sub
End Class
