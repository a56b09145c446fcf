' Carries an instrument id with two price/size pairs named MBB and MBO. WriteBytes appends them
' after the base fields: a 4-byte id, then each price in Price9 form followed by its 4-byte size,
' 28 bytes in all.
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketTopOfMarketMessage
    Inherits MiaxAppMarketBase

    Public InstrumentID As UInteger
    Public MBBPrice As Decimal
    Public MBBSize As UInteger
    Public MBOPrice As Decimal
    Public MBOSize As UInteger

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Reader As BinaryReader)
        MyBase.New()
        Call ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        ' The market decoder maps this same type value back to this class.
        MyBase.MessageType = MarketMessageType.TopOfMarketMessage
    End Sub

    Public Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)

        Writer.Write(InstrumentID)
        ' Prices are written in the 8-byte Price9 form used by the other messages.
        WritePrice9(Writer, MBBPrice)
        Writer.Write(MBBSize)
        WritePrice9(Writer, MBOPrice)
        Writer.Write(MBOSize)

    End Sub

    Public Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)

    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)

    End Sub

End Class
