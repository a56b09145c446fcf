' Market refresh request: it sets its request type to "R" and appends one byte choosing what to
' refresh, such as instrument definitions or the order book. WriteBytes and ReadBytes call
' MsgMiaxSesMMarketBase first, so its fields come before this byte.
Imports System.IO
Imports System.Xml
Imports DALLEDEX.Messages.Miax.SesM.Market.Types

Public Class MsgMiaxSesMMarketRefreshRequest
    Inherits MsgMiaxSesMMarketBase

#Region "Member Variables"
    Public RefreshMessageType As DALLEDEX.Messages.Miax.SesM.Market.Types.RefreshMessageType
#End Region

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.MiaxSesMToMMarketRefreshRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Only the refresh type byte is read here; the caller must position the reader after the base
    ''' class fields.
    ''' </summary>
    Public Sub New(Reader As BinaryReader)
        Me.New()
        ReadFields(Reader)

    End Sub


    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMToMMarketRefreshRequest, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)

    End Sub


#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        RequestType = Miax.SesM.Market.Types.RequestResponseType.RefreshRequest
    End Sub

    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(CByte(RefreshMessageType))
    End Sub

    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)
        ReadFields(Reader)
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        ' Saved as the raw byte, so a top-of-market request appears as 81, the code for "Q".
        XMLUtil.SaveAttribute(Root, "RefreshMessageType", CByte(RefreshMessageType))
    End Sub

#End Region

#Region "Private Methods"

    Private Sub ReadFields(Reader As BinaryReader)
        RefreshMessageType = Reader.ReadByte()
    End Sub


#End Region

End Class
