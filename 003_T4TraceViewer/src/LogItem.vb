' Turns trace-log input into LogItem rows that a viewer can sort and display. Three Load overloads
' build an item from a plain text line, from an XML trace element, or from a chart-data reader
' record, and each fills the XML text the row shows. UnpackLogitems walks a decoded message tree:
' it opens arrays and compressed wrappers recursively, masks login secrets, and adds only leaf
' messages to the caller's list. CompareTo orders items either by sequence then time or by time
' then sequence, depending on the log type the item came from.
Imports System.Xml
Imports DALLEDEX
Imports DALLEDEX.Messages
Imports System.Text

''' <summary>
''' Implementing IComparable lets a List(Of LogItem).Sort call CompareTo. The private LogType, set
''' by whichever Load built the item, decides which key sorts first.
''' </summary>
Public Class LogItem
    Implements IComparable

    'maintain seaquence number for unique sorting
    Private Shared mlSequence As Long = 0

    Public Time As DateTime
    Public DirThread As String
    Public TypeCategory As String
    ''' <summary>
    ''' Holds the text shown for the item. For unpacked messages it is finally set from
    ''' Message.ToXML. For chart data it is a single generated element, and for text and trace rows
    ''' it is the source text with line-break markers expanded.
    ''' </summary>
    Public XML As String
    ''' <summary>
    ''' Set only for MsgFIXRoot leaves in UnpackLogitems, to the raw bytes decoded as ASCII with
    ''' each SOH (Chr(1)) field delimiter shown as "^".
    ''' </summary>
    Public FIX As String
    ''' <summary>
    ''' Used as the first or second sort key in CompareTo, so equal-time rows keep their load order.
    ''' The chart Load takes it from the caller, the text Load counts on from the previous item, and
    ''' the XML Load reads it from the "s" attribute.
    ''' </summary>
    Public Sequence As Long = 0
    ''' <summary>
    ''' For XML trace rows this is the length of the XML text, and for unpacked messages it is
    ''' Message.Length. CompressedLength is set only on an item unpacked from a compressed wrapper,
    ''' where it holds the wrapper item's Length.
    ''' </summary>
    Public Length As Integer
    Public CompressedLength As Integer

    Public Message As Message
    ''' <summary>
    ''' Set only by the Load overloads in this class. CompareTo reads it to pick the sort key order.
    ''' </summary>
    Private LogType As Log.FileType

    ''' <summary>
    ''' These three hold the character position of a keyword inside XML, as returned by IndexOf. A
    ''' value of -1 means the keyword was absent or the item did not come from an XML trace element,
    ''' so a value &gt;= 0 means the keyword is present.
    ''' </summary>
    Public SocketConnect As Integer = -1
    Public Duration As Integer = -1
    Public SyncController As Integer = -1

    ''' <summary>
    ''' Builds an item from one line of plain text. Time and sequence are carried over from the
    ''' previous item because the text carries neither.
    ''' </summary>
    Public Shared Function Load(poLastLogItem As LogItem, psText As String, psCategory As String) As LogItem

        Dim loMain As New LogItem
        With loMain

            ' The first item gets tick 0 (DateTime.MinValue) and sequence 0. Each later item
            ' copies the previous time and adds 1 to its sequence, so after items 0, 1, 2 the next
            ' one is 3.
            If poLastLogItem Is Nothing Then
                .Time = New DateTime(0)
                .Sequence = 0
            Else
                .Time = poLastLogItem.Time
                .Sequence = poLastLogItem.Sequence + 1
            End If

            .TypeCategory = psCategory

            ' VB string literals have no escapes, so these calls replace the literal
            ' four-character sequences \n\r and /n/r with a real CR LF pair.
            .XML = psText.Replace("\n\r", vbCrLf).Replace("/n/r", vbCrLf)
            ' Unknown makes CompareTo sort text rows by Sequence first, which keeps them in file
            ' order.
            .LogType = Log.FileType.Unknown
        End With

        Return loMain
    End Function

    ''' <summary>
    ''' Builds an item from one trace-file element whose data sits in short attributes: d=time,
    ''' t=direction/thread, c=category, m=message text, s=sequence.
    ''' </summary>
    Public Shared Function Load(poNode As XmlNode, penLogType As Log.FileType) As LogItem

        Dim loMain As New LogItem
        With loMain

            ' An element with no attributes cannot be a trace row, so it is rejected with an
            ' exception rather than producing an empty item.
            If poNode.Attributes.Count = 0 Then Throw New Exception("Invalid xml")

            .LogType = penLogType

            ' Only XMLTrace fills any fields. Any other type returns an item that has just LogType
            ' set and keeps its default values.
            Select Case penLogType
                Case Log.FileType.XMLTrace
                    ' If the "d" text does not parse, TryParse leaves Time at DateTime.MinValue
                    ' and no exception is raised.
                    DateTime.TryParse(XMLUtil.GetAttribute(poNode, "d", ""), .Time)
                    .DirThread = XMLUtil.GetAttribute(poNode, "t", "")
                    .TypeCategory = XMLUtil.GetAttribute(poNode, "c", "")
                    .XML = XMLUtil.GetAttribute(poNode, "m", "").Replace("\n\r", vbCrLf).Replace("/n/r", vbCrLf)
                    ' A missing "s" attribute defaults to "0". A non-numeric value makes
                    ' Convert.ToInt64 throw a FormatException.
                    .Sequence = Convert.ToInt64(XMLUtil.GetAttribute(poNode, "s", "0"))
                    .Length = .XML.Length
                    ' For example, with XML "<a duration=5/>" IndexOf returns 3, so Duration is 3.
                    ' SocketConnect and SyncController stay -1 because those words do not occur.
                    .SocketConnect = .XML.IndexOf("socket_connect", StringComparison.InvariantCultureIgnoreCase)
                    .Duration = .XML.IndexOf("duration", StringComparison.InvariantCultureIgnoreCase)
                    .SyncController = .XML.IndexOf("SyncController", StringComparison.InvariantCultureIgnoreCase)

            End Select

        End With

        Return loMain
    End Function


    ''' <summary>
    ''' Flattens poMain's decoded Message into poList. Arrays and compressed wrappers are opened
    ''' recursively, and only leaf messages are added. Every item produced gets the same plSequence
    ''' and the parent's Time and DirThread.
    ''' </summary>
    Private Shared Sub UnpackLogitems(poMain As LogItem, plSequence As Long, poList As List(Of LogItem))

        ' Login secrets are replaced with "***" before the message reaches ToXML below, so they
        ' never show in the viewer text. Unprepared is then called on the changed message.
        If poMain.Message.MessageType = MessageType.FIXLogin Then
            Dim loLogin As MsgFIXLogin = poMain.Message
            If Not String.IsNullOrEmpty(loLogin.Password) Then
                loLogin.Password = "***"
            End If
            If Not String.IsNullOrEmpty(loLogin.NewPassword) Then
                loLogin.NewPassword = "***"
            End If
            If Not String.IsNullOrEmpty(loLogin.RawData) Then
                loLogin.RawData = "***"
            End If
            loLogin.Unprepared()
        End If

        Select Case poMain.Message.MessageType

            Case MessageType.Array

                ' Each child becomes its own item and is recursed into. The array item itself is
                ' never added to the list.
                For Each moMsg As Message In DirectCast(poMain.Message, MessageArray)
                    Dim loLogItem As New LogItem
                    With loLogItem

                        .Time = poMain.Time
                        .DirThread = poMain.DirThread
                        .Message = moMsg
                        ' For example, a FIXLogin child of version 3 gets the category "FIXLogin
                        ' v3".
                        .TypeCategory = String.Format("{0} v{1}", .Message.MessageType.ToString, .Message.MessageVersion)
                        .Length = .Message.Length
                        .XML = .Message.ToXML
                        ' Every child shares the parent's sequence, so CompareTo falls back on
                        ' Time, which is also shared. Their order then depends on how the sort
                        ' treats ties.
                        .Sequence = plSequence

                        'RECURSIVE - may contain compressed messages.
                        UnpackLogitems(loLogItem, plSequence, poList)

                    End With
                Next

            Case MessageType.Compressed

                Dim loLogItem As New LogItem
                With loLogItem
                    .Time = poMain.Time
                    .DirThread = poMain.DirThread
                    ' Replaces the wrapper with the message it contains. The wrapper item's Length
                    ' moves to CompressedLength, so the row can show both sizes.
                    .Message = DirectCast(poMain.Message, MsgCompressed).Message
                    .TypeCategory = String.Format("{0} v{1}", .Message.MessageType.ToString, .Message.MessageVersion)
                    .CompressedLength = poMain.Length
                    .Length = .Message.Length
                    .Sequence = plSequence

                    'RECURSIVE - may contain compressed messages.
                    UnpackLogitems(loLogItem, plSequence, poList)
                End With

            Case Else
                ' FIX messages get an extra readable form. For example, fields "8=FIX.4.2", SOH,
                ' "35=A", SOH become "8=FIX.4.2^35=A^".
                If TypeOf poMain.Message Is MsgFIXRoot Then
                    poMain.FIX = String.Join("^", (System.Text.Encoding.ASCII.GetString(poMain.Message.Bytes).Split(Chr(1))))
                End If

                ' This is the only branch that adds to the list, so every listed item is a leaf
                ' with its XML rebuilt from the message.
                poMain.XML = poMain.Message.ToXML
                poList.Add(poMain)

        End Select

    End Sub

    ''' <summary>
    ''' Builds an item from the chart-data reader's current record. It records the kind of change as
    ''' TypeCategory and writes the fields for that kind as attributes of one element.
    ''' </summary>
    Public Shared Function Load(poReader As ChartDataReader, plSeq As Long) As LogItem

        Dim loLogitem As New LogItem

        With loLogitem

            Dim loData As XmlNode
            Dim loXmlDoc As New XmlDocument

            .TypeCategory = poReader.Change.ToString
            .DirThread = ""
            .Sequence = plSeq
            ' Unknown makes CompareTo sort these items by the caller-supplied plSeq first.
            .LogType = Log.FileType.Unknown

            ' The element is named after the change kind, so a BidOffer change renders as
            ' <BidOffer BidPrice="..." ... />. This relies on each enum name being a valid XML
            ' name.
            loData = loXmlDoc.CreateNode(XmlNodeType.Element, .TypeCategory, "")
            loXmlDoc.AppendChild(loData)


            .Time = poReader.Time
            Select Case poReader.Change
                Case ChartDataChange.MarketID
                    XMLUtil.SaveAttribute(loData, "MarketID", poReader.MarketID)

                Case ChartDataChange.MarketMode
                    ' The "dd MMM yyyy HH:mm:ss.fffffff" format keeps seven fractional-second
                    ' digits, which is the full 100 ns tick precision of DateTime.
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "Mode", poReader.Mode.ToString)

                Case ChartDataChange.BidOffer
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "BidPrice", poReader.BidPrice)
                    XMLUtil.SaveAttribute(loData, "BidRealVolume", poReader.BidRealVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "BidImpliedVolume", poReader.BidImpliedVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "OfferPrice", poReader.OfferPrice)
                    XMLUtil.SaveAttribute(loData, "OfferRealVolume", poReader.OfferRealVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "OfferImpliedVolume", poReader.OfferImpliedVolume.ToString)


                Case ChartDataChange.ClosingPrice
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "SettlementPrice", poReader.SettlementPrice)
                    XMLUtil.SaveAttribute(loData, "SettlementHeldPrice", poReader.SettlementHeldPrice)
                    XMLUtil.SaveAttribute(loData, "ClearedVolume", poReader.ClearedVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "OpenInterest", poReader.OpenInterest.ToString)
                    XMLUtil.SaveAttribute(loData, "VWAPrice", poReader.VWAPrice)

                Case ChartDataChange.SettlementHeldPrice
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "SettlementHeldPrice", poReader.SettlementHeldPrice)


                Case ChartDataChange.OpenInterest
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "OpenInterest", poReader.OpenInterest.ToString)

                Case ChartDataChange.ClearedVolume
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "ClearedVolume", poReader.ClearedVolume.ToString)


                Case ChartDataChange.VWAPrice
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "VWAPrice", poReader.VWAPrice)


                Case ChartDataChange.TimePriceOpportunity
                    ' TPO, trade bar and trade-date records write their own time fields in place
                    ' of the reader's Time.
                    XMLUtil.SaveAttribute(loData, "TPOStartTime", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.TPOStartTime))
                    XMLUtil.SaveAttribute(loData, "TPOPrice", poReader.TPOPrice)
                    XMLUtil.SaveAttribute(loData, "TPOVolume", poReader.TPOVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "TPOVolumeAtBid", poReader.TPOVolumeAtBid.ToString)
                    XMLUtil.SaveAttribute(loData, "TPOVolumeAtOffer", poReader.TPOVolumeAtOffer.ToString)
                    XMLUtil.SaveAttribute(loData, "TPOIsOpening", poReader.TPOIsOpening.ToString)
                    XMLUtil.SaveAttribute(loData, "TPOIsClosing", poReader.TPOIsClosing.ToString)

                Case ChartDataChange.TradeVolume
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "TradeVolume", poReader.TradeVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "TradePrice", poReader.TradePrice)
                    XMLUtil.SaveAttribute(loData, "TotalTradedVolume", poReader.TotalTradedVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "DueToSpread", poReader.DueToSpread.ToString)
                    XMLUtil.SaveAttribute(loData, "AtBidOrOffer", poReader.AtBidOrOffer.ToString)
                    Dim lsVols As String = ""
                    ' Volumes are joined with ";", so {5, 3, 10} becomes "5;3;10". A null or empty
                    ' array writes an empty attribute, so the attribute is always present.
                    If Not poReader.OrderVolumes Is Nothing AndAlso poReader.OrderVolumes.Length > 0 Then
                        lsVols = String.Join(";", poReader.OrderVolumes)
                    End If
                    XMLUtil.SaveAttribute(loData, "OrderVolumes", lsVols)

                Case ChartDataChange.TradeBar
                    XMLUtil.SaveAttribute(loData, "BarStartTime", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.BarStartTime))
                    XMLUtil.SaveAttribute(loData, "BarCloseTime", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.BarCloseTime))
                    XMLUtil.SaveAttribute(loData, "BarOpenPrice", poReader.BarOpenPrice)
                    XMLUtil.SaveAttribute(loData, "BarHighPrice", poReader.BarHighPrice)
                    XMLUtil.SaveAttribute(loData, "BarLowPrice", poReader.BarLowPrice)
                    XMLUtil.SaveAttribute(loData, "BarClosePrice", poReader.BarClosePrice)
                    XMLUtil.SaveAttribute(loData, "BarVolume", poReader.BarVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "BarBidVolume", poReader.BarBidVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "BarOfferVolume", poReader.BarOfferVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "BarTradeCount", poReader.BarTradeCount.ToString)

                Case ChartDataChange.FinishTradeDate
                    XMLUtil.SaveAttribute(loData, "TradeDate", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.TradeDate))

                Case ChartDataChange.LastTradeBar
                    XMLUtil.SaveAttribute(loData, "BarStartTime", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.BarStartTime))
                    XMLUtil.SaveAttribute(loData, "BarCloseTime", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.BarCloseTime))
                    XMLUtil.SaveAttribute(loData, "BarClosePrice", poReader.BarClosePrice)
                    XMLUtil.SaveAttribute(loData, "BarVolume", poReader.BarVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "BarBidVolume", poReader.BarBidVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "BarOfferVolume", poReader.BarOfferVolume.ToString)
                    XMLUtil.SaveAttribute(loData, "BarTradeCount", poReader.BarTradeCount.ToString)

                Case ChartDataChange.OpenMoreInfo
                    XMLUtil.SaveAttribute(loData, "Time", String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff}", poReader.Time))
                    XMLUtil.SaveAttribute(loData, "BuySell", poReader.BuySell.ToString)
                    XMLUtil.SaveAttribute(loData, "Volume", poReader.Volume.ToString)

                ' MarketDefinition and Unknown share one layout, so an unrecognised change still
                ' shows the market definition fields.
                Case ChartDataChange.MarketDefinition, ChartDataChange.Unknown
                    XMLUtil.SaveAttribute(loData, "MinPriceIncrement", poReader.MinPriceIncrement.ToString)
                    XMLUtil.SaveAttribute(loData, "Decimals", poReader.Decimals.ToString)
                    XMLUtil.SaveAttribute(loData, "PriceCode", poReader.PriceCode)
                    XMLUtil.SaveAttribute(loData, "TickValue", poReader.TickValue.ToString)
                    XMLUtil.SaveAttribute(loData, "VTT", poReader.VTT)
                    XMLUtil.SaveAttribute(loData, "MinCabPrice", poReader.MinCabPrice)


            End Select

            ' loXMlDoc.InnerText will append the values together with no spaces. If you just want the innerxml then use loXmlDoc.innerxml
            .XML = loData.OuterXml
        End With

        Return loLogitem

    End Function


    ''' <summary>
    ''' obj must be a LogItem. DirectCast throws InvalidCastException for any other type. Only this
    ''' item's LogType picks the key order, so mixing log types in one list can give inconsistent
    ''' ordering.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo

        Dim loLI = DirectCast(obj, LogItem)
        Select Case Me.LogType

            ' Trace and text rows are sorted by Sequence and only then by Time, which keeps file
            ' order even when times repeat.
            Case Log.FileType.XMLTrace, Log.FileType.Unknown
                Dim liSeq As Integer = Me.Sequence.CompareTo(loLI.Sequence)
                If liSeq <> 0 Then
                    Return liSeq
                Else
                    Return Me.Time.CompareTo(loLI.Time)
                End If

            ' Other log types are sorted by Time first, and Sequence only breaks ties.
            Case Else
                Dim liSeq As Integer = Me.Time.CompareTo(loLI.Time)
                If liSeq <> 0 Then
                    Return liSeq
                Else
                    Return Me.Sequence.CompareTo(loLI.Sequence)
                End If

        End Select

    End Function

End Class
