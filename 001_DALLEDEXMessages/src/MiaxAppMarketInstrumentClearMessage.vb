' Carries an instrument-clear message, whose body after the base header is a single 4-byte
' instrument ID. WriteBytes, ReadBytes and WriteXML each run the base version before handling that
' field.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketInstrumentClearMessage
    Inherits MiaxAppMarketBase

    Public InstrumentID As UInteger

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    ''' <summary>
    ''' Base defaults are applied first, and then MessageType is set to this message's type.
    ''' </summary>
    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.InstrumentClearMessage
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(Me.InstrumentID)
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.InstrumentID = Reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "InstrumentID", Me.InstrumentID)
    End Sub
End Class
