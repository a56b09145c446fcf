' Carries the system state after the base header: a version string in a fixed 8-byte field, a
' session ID byte and a status byte.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketSystemState
    Inherits MiaxAppMarketBase

    Public Version As String
    Public SessionID As Byte
    Public SystemStatus As SystemStatus

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.SystemState
        ' Default version text of six characters, which WritePaddedString stores in the 8-byte
        ' field.
        Me.Version = "DoM1.0"
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        WritePaddedString(Writer, Me.Version, 8)
        Writer.Write(Me.SessionID)
        Writer.Write(CByte(Me.SystemStatus))
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        ' The width 8 must match the one WritePaddedString uses in WriteBytes, so that SessionID
        ' and SystemStatus are read from the right offsets.
        Me.Version = ReadPaddedString(Reader, 8)
        Me.SessionID = Reader.ReadByte()
        Me.SystemStatus = Reader.ReadByte()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "Version", Version)
        XMLUtil.SaveAttribute(Root, "SessionID", SessionID)
        XMLUtil.SaveAttribute(Root, "SystemStatus", Me.SystemStatus.ToString)
    End Sub

End Class
