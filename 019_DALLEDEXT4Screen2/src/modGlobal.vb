Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Helpers the front-end's files call unqualified or as modGlobal.X: running a call on a control's
''' GUI thread, blank user settings documents, enum descriptions and the XML attribute helpers.
''' </summary>
Public Module modGlobal

    ''' <summary>The root element of a user settings (workspace) document.</summary>
    Public Const UserSettingsElement As String = "UserSettings"

    ''' <summary>
    ''' Runs the method on the control's GUI thread: at once when already on it, otherwise through
    ''' Invoke (pbWait True, the caller waits) or BeginInvoke. A control whose window is not made yet,
    ''' or is still being made (Mono marks the window's thread only once the window and its children
    ''' are made), answers InvokeRequired False on any thread, so it goes through the main window (same thread).
    ''' A disposed control is skipped.
    ''' </summary>
    Public Sub GUIInvoke(ByVal poControl As Control, ByVal poMethod As [Delegate], ByVal poArgs() As Object, ByVal pbWait As Boolean)
        If poControl Is Nothing OrElse poMethod Is Nothing Then Exit Sub
        Try
            If poControl.IsDisposed OrElse poControl.Disposing Then Exit Sub
            Dim loTarget As Control = poControl
            If Not poControl.InvokeRequired AndAlso GlobalCore IsNot Nothing AndAlso GlobalCore.Forms.MainForm IsNot Nothing AndAlso GlobalCore.Forms.MainForm.IsHandleCreated Then loTarget = GlobalCore.Forms.MainForm
            If loTarget.InvokeRequired Then
                If pbWait Then
                    loTarget.Invoke(poMethod, poArgs)
                Else
                    loTarget.BeginInvoke(poMethod, poArgs)
                End If
            Else
                poMethod.DynamicInvoke(poArgs)
            End If
        Catch ex As ObjectDisposedException
            ' The control went away between the check and the call.
        Catch ex As Exception
            Trace.WriteLine("modGlobal Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Public Sub GUIInvoke(ByVal poControl As Control, ByVal poMethod As MethodInvoker, ByVal poArgs() As Object, ByVal pbWait As Boolean)
        GUIInvoke(poControl, CType(poMethod, [Delegate]), poArgs, pbWait)
    End Sub

    ''' <summary>An empty user settings document (root element "UserSettings").</summary>
    Public Function CreateBlankUserSettingsDoc() As XmlDocument
        Dim loDoc As New XmlDocument
        loDoc.AppendChild(loDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
        loDoc.AppendChild(loDoc.CreateElement(UserSettingsElement))
        Return loDoc
    End Function

    ''' <summary>The root element of a new empty user settings document.</summary>
    Public Function CreateBlankUserSettingsNode() As XmlNode
        Return CreateBlankUserSettingsDoc().DocumentElement
    End Function

    ''' <summary>True when the element has neither attributes nor child nodes.</summary>
    Public Function IsEmptyXMLElement(ByVal poNode As XmlNode) As Boolean
        If poNode Is Nothing Then Return True
        Return (poNode.Attributes Is Nothing OrElse poNode.Attributes.Count = 0) AndAlso Not poNode.HasChildNodes
    End Function

    ''' <summary>
    ''' The Description attribute of the named member of T4ClientWindow (or of the enum given),
    ''' else the name split at its capitals: "OrderBook" gives "Order Book".
    ''' </summary>
    Public Function GetEnumDescription(ByVal psName As String, Optional ByVal poEnumType As Type = Nothing) As String
        If poEnumType Is Nothing Then poEnumType = GetType(T4ClientWindow)
        Try
            Dim loField As FieldInfo = poEnumType.GetField(psName)
            If loField IsNot Nothing Then
                Dim loAttr As DescriptionAttribute = CType(Attribute.GetCustomAttribute(loField, GetType(DescriptionAttribute)), DescriptionAttribute)
                If loAttr IsNot Nothing Then Return loAttr.Description
            End If
        Catch ex As Exception
            Trace.WriteLine("modGlobal Error: " & ex.ToString, "Error")
        End Try
        Return Text.RegularExpressions.Regex.Replace(psName, "(?<=[a-z])(?=[A-Z])", " ")
    End Function

    Public Function GetEnumDescription(ByVal poValue As [Enum]) As String
        Return GetEnumDescription(poValue.ToString, poValue.GetType)
    End Function

    ''' <summary>The folder of the alert sounds shipped with the program, ending in a separator.</summary>
    Public Function Audio_Path() As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Audio") & IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>The folder of the alarm sounds of the alert manager, ending in a separator.</summary>
    Public Function Alarm_Audio_Path() As String
        Return IO.Path.Combine(Audio_Path(), "Alarms") & IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>An expiry (yyyymm or yyyymmdd) as the user chose to see expiries (code or date).</summary>
    Public Function GetExpiryDateDisplay(ByVal piExpiry As Integer) As String
        Return MarketUtil.GetExpiryDate(piExpiry, APIPlus.Settings.ExpiryDisplay)
    End Function

    ''' <summary>The coloured circle of a market mode (open, closed, pre-open ...).</summary>
    Public Function GetMarketModeImage(ByVal peMode As MarketMode) As Image
        Return APIPlus.Resources.GetImage(Draw.GetMarketModeImageResource(peMode))
    End Function

    ''' <summary>The text without the characters an XML attribute cannot hold.</summary>
    Public Function GetSafeXMLAttributeValue(ByVal psValue As String) As String
        If String.IsNullOrEmpty(psValue) Then Return ""
        Dim loText As New Text.StringBuilder(psValue.Length)
        For Each lcChar As Char In psValue
            If XmlConvert.IsXmlChar(lcChar) Then loText.Append(lcChar)
        Next
        Return loText.ToString()
    End Function

    ''' <summary>
    ''' The trail distance of a trailing order placed at the price: its distance from the side of
    ''' the book the order follows (a buy limit or sell stop follows the bid, a sell limit or buy
    ''' stop the offer; the last trade when that side is empty). Nothing without a price.
    ''' </summary>
    Public Function GetTrailingPrice(ByVal poMarket As Market, ByVal peBuySell As BuySell, ByVal pePriceType As PriceType, ByVal poPrice As Price?) As Price?
        If poMarket Is Nothing OrElse Not poPrice.HasValue Then Return Nothing
        Dim loDepth As MarketDepth = poMarket.GetDepth()
        Dim lbFollowsBid As Boolean = (peBuySell = BuySell.Buy) = (pePriceType = PriceType.Limit)
        Dim loRef As Price? = If(lbFollowsBid, loDepth.BestBid.Price, loDepth.BestOffer.Price)
        If Not loRef.HasValue Then loRef = poMarket.GetTrade().LastTrade.Price
        If Not loRef.HasValue Then Return Nothing
        Return Price.Abs(poPrice.Value - loRef.Value)
    End Function

    ''' <summary>Splits a tool tip into lines of at most the given length, at spaces.</summary>
    Public Function SplitToolTip(ByVal psText As String, ByVal piCharactersPerLine As Integer) As String
        If String.IsNullOrEmpty(psText) OrElse piCharactersPerLine <= 0 Then Return psText
        Dim loLines As New List(Of String)
        For Each lsParagraph As String In psText.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
            Dim loLine As New Text.StringBuilder
            For Each lsWord As String In lsParagraph.Split(" "c)
                If loLine.Length > 0 AndAlso loLine.Length + 1 + lsWord.Length > piCharactersPerLine Then
                    loLines.Add(loLine.ToString())
                    loLine.Clear()
                End If
                If loLine.Length > 0 Then loLine.Append(" "c)
                loLine.Append(lsWord)
            Next
            loLines.Add(loLine.ToString())
        Next
        Return String.Join(vbCrLf, loLines)
    End Function

    Public Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, Optional ByVal psDefault As String = "") As String
        Return XMLUtil.GetAttribute(poNode, psName, psDefault)
    End Function

    Public Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal poValue As Object, Optional ByVal pbAlwaysAdd As Boolean = True)
        XMLUtil.SaveAttribute(poNode, psName, poValue, pbAlwaysAdd)
    End Sub

End Module
