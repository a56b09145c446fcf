' Holds the header that every market message shares, a message type byte and a timestamp, and adds
' it after the MiaxAppBase part in both binary and XML form. Each subclass extends these methods
' after calling them.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketBase
    Inherits MiaxAppBase

    Public MessageType As MarketMessageType
    Public Timestamp As DateTime

    ''' <summary>
    ''' Gives the enum member's name, or its number when the byte is not a defined member.
    ''' </summary>
    Protected Overrides ReadOnly Property Name As String
        Get
            Return Me.MessageType.ToString
        End Get
    End Property

    Protected Sub New()
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(CByte(Me.MessageType))
        WriteTimestamp(Writer, Me.Timestamp)
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.MessageType = CType(Reader.ReadByte(), MarketMessageType)
        Me.Timestamp = ReadTimestamp(Reader)
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "MessageType", Me.MessageType.ToString)
        XMLUtil.SaveAttribute(Root, "Timestamp", Me.Timestamp.ToString("o"))
    End Sub
End Class
