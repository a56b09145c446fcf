' Plays Windows wave sounds when order book or market events match a configured alert. Alerts
' builds a fixed set of AlertView objects in its constructor. Each view pairs an AlertConfig
' (enabled flag, sound, user scope) with a FilterList from CreateStandardFilter, and is stored
' both in an ordered list and in a dictionary keyed by the enum name. The fill, add, update and
' RFQ handlers walk that list in creation order, play the sound of the first enabled view that
' accepts the event, and then stop. LoadSettings and SaveSettings move each view's config to and
' from XML, and Init then applies the host user ID to views scoped to "My". Sound resolves a
' chosen wave name against Audio_Path, and AlertsRFQWrapper gives the RFQ event arguments
' properties that a filter list can test.
Imports System.Runtime.InteropServices
Imports DALLEDEX.T4Grid.Configuration
Imports System.Xml
Imports System.IO
Imports DALLEDEX.T4Grid

Public Class Alerts
    Implements APIPlus.ISettings


    ''' <summary>
    ''' Resolves a user-chosen sound name to an existing file. If no file can be found, the object
    ''' keeps the "[None]" values and reports IsEmpty.
    ''' </summary>
    Public Class Sound

        ''' <summary>
        ''' Marks "no sound". The constructor compares it case-insensitively, so "[none]" also
        ''' counts as no sound.
        ''' </summary>
        Public Const DEF_NONE As String = "[None]"

        Private mstrFullName As String = DEF_NONE
        Private mblnIsEmpty As Boolean = True
        Private mstrName As String = DEF_NONE

        Public ReadOnly Property FileName As String
            Get
                Return mstrName
            End Get
        End Property

        Public ReadOnly Property FullFileName As String
            Get
                Return mstrFullName
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return mblnIsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Leaves the sound empty: both names stay DEF_NONE and IsEmpty stays True.
        ''' </summary>
        Public Sub New()


        End Sub

        ''' <summary>
        ''' Tries three candidates and keeps the first that exists: the name as given, then
        ''' Audio_Path &amp; name, then Audio_Path &amp; name &amp; ".wav". For "Bell" that means
        ''' "Bell", then Audio_Path &amp; "Bell", then Audio_Path &amp; "Bell.wav". Audio_Path is
        ''' joined with no separator, so it must already end in one.
        ''' </summary>
        Public Sub New(file As String)

            Dim userWav As String = file

            If file.ToUpper <> DEF_NONE.ToUpper Then
                Dim fi As New System.IO.FileInfo(file)

                If Not fi.Exists Then
                    fi = New System.IO.FileInfo(String.Format("{0}{1}", Audio_Path, file))
                End If

                If Not fi.Exists Then
                    fi = New System.IO.FileInfo(String.Format("{0}{1}.wav", Audio_Path, file))
                End If

                If fi.Exists Then
                    ' FileName is only the bare file name, while FullFileName is the absolute path
                    ' that playback uses.
                    mstrName = fi.Name
                    mstrFullName = fi.FullName
                    mblnIsEmpty = False
                End If
            End If

        End Sub
    End Class

    ''' <summary>
    ''' These flags are combined with Or before being passed to PlaySound. For example, SND_FILENAME
    ''' Or SND_ASYNC gives &amp;H20001.
    ''' </summary>
    Public Const SND_SYNC As Integer = &H0            ' play synchronously (default) 
    Public Const SND_ASYNC As Integer = &H1         ' play asynchronously 
    Public Const SND_NODEFAULT As Integer = &H2         ' don't use default sound 
    Public Const SND_MEMORY As Integer = &H4         ' play from memory 
    Public Const SND_FILENAME As Integer = &H20000     ' name is file name 
    Public Const SND_RESOURCE As Integer = &H40004     ' name is resource name or atom 


    ''' <summary>
    ''' Both Declares bind the same winmm PlaySound entry point, so the first argument can be
    ''' marshalled either as a byte buffer or as a path string. Every call in this class passes 0
    ''' for hMod.
    ''' </summary>
    Private Declare Function PlaySoundData Lib "winmm.dll" Alias "PlaySound" (ByVal data As Byte(), ByVal hMod As Int32, ByVal dwFlags As Int32) As Boolean
    Private Declare Function PlaySoundFile Lib "winmm.dll" Alias "PlaySound" (ByVal psFilename As String, ByVal hMod As Int32, ByVal dwFlags As Int32) As Boolean

    ' Keeps the buffer of the sound now playing from memory fixed in place until the next one starts.
    Private mhSoundData As GCHandle

    ''' <summary>
    ''' Builds the default path from the enum name: Alert_OnFill becomes Audio_Path &amp;
    ''' "Alert_OnFill.wav". SND_ASYNC makes the call return at once, and the PlaySound result is not
    ''' checked.
    ''' </summary>
    Public Shared Sub PlayWavResource(peAlertViewType As AlertViewType)

        Dim strFullWavName As String = Audio_Path() & peAlertViewType.ToString & ".wav"
        Try
            PlaySoundFile(strFullWavName, 0, SND_FILENAME Or SND_ASYNC)
        Catch ex As Exception
            Trace.WriteLine("Alerts::PlayWavResource Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to the per-type default file when the configured path does not exist. An empty
    ''' Sound's FullFileName is the literal "[None]", which File.Exists rejects unless a file with
    ''' that name exists, so it also gets the default.
    ''' </summary>
    Public Shared Sub PlayWavResource(pstrFullWavName As String, peAlertViewType As AlertViewType)

        Dim psSource As String = "T4.API.Utilities"

        Try
            If File.Exists(pstrFullWavName) Then
                PlaySoundFile(pstrFullWavName, 0, SND_FILENAME Or SND_ASYNC)
            Else
                PlayWavResource(peAlertViewType)
            End If
        Catch ex As Exception
            Trace.WriteLine("Alerts::PlayWavResource Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Never falls back to a default file. It returns True once the file exists and PlaySound has
    ''' been called, so the result reports the attempt, not PlaySound's own result.
    ''' </summary>
    Public Shared Function PlayWavResource(pstrFullWavName As String) As Boolean

        Dim psSource As String = "T4.API.Utilities"
        Dim pblnPlayed As Boolean = False
        Try
            If File.Exists(pstrFullWavName) Then
                PlaySoundFile(pstrFullWavName, 0, SND_FILENAME Or SND_ASYNC)
                pblnPlayed = True
            End If
        Catch ex As Exception
            Trace.WriteLine("Alerts::PlayWavResource Error: " & ex.ToString, "Error")
        End Try
        Return pblnPlayed
    End Function

    ''' <summary>
    ''' Reads the whole stream into memory and plays it asynchronously from that buffer. The Finally
    ''' block closes the stream on every path, including when it cannot be read or an error occurs,
    ''' so callers must not reuse it.
    ''' </summary>
    Public Sub PlayAudioStream(poStream As Stream)
        Try
            If poStream IsNot Nothing Then
                If poStream.CanRead Then
                    Dim bData(poStream.Length) As Byte
                    poStream.Read(bData, 0, poStream.Length)
                    ' The previous handle is captured before the field is overwritten. It is freed
                    ' only after PlaySound has taken the new buffer, so the sound still playing
                    ' keeps its memory pinned until it has been replaced.
                    Dim hOld As GCHandle = mhSoundData
                    mhSoundData = GCHandle.Alloc(bData, GCHandleType.Pinned)
                    PlaySoundData(bData, 0, SND_ASYNC Or SND_MEMORY)
                    If hOld.IsAllocated Then hOld.Free()
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("Alerts::PlayAudioStream Error: " & ex.ToString, "Error")
        Finally
            If poStream IsNot Nothing Then
                poStream.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' At most one sound plays per fill. The first enabled view that accepts the order wins, so the
    ''' CreateView order in New sets priority. A stop or stop-limit order still ends the loop but
    ''' plays nothing unless the view is OnPitFill, so later views are never tried.
    ''' </summary>
    Private Sub moOrderbook_OrderFill(ByVal poPosition As DALLEDEX.APIPlus.Position, ByVal poOrder As DALLEDEX.APIPlus.Order, ByVal poTrade As DALLEDEX.APIPlus.Trade) Handles moOrderBook.OrderFill
        Dim oview As AlertView
        For Each oview In moAlertViews
            If oview.Config.Enabled AndAlso oview.UserValid(poOrder) Then
                ' For Fill-type orders only the four fill view types qualify, and the filter list
                ' is not consulted. OnPitFill is first in the list but not among them, so the
                ' first enabled, user-valid view of OnOptionFill, OnOptionPartialFill, OnFill or
                ' OnPartialFill wins. For example, if OnOptionFill is enabled, it sounds for a
                ' futures fill as well.
                If (poOrder.Type = APIPlus.Order.OrderType.Fill) Then
                    If oview.Config.AlertViewType = AlertViewType.Alert_OnFill OrElse _
                    oview.Config.AlertViewType = AlertViewType.Alert_OnOptionFill OrElse _
                    oview.Config.AlertViewType = AlertViewType.Alert_OnPartialFill OrElse _
                    oview.Config.AlertViewType = AlertViewType.Alert_OnOptionPartialFill Then
                        Select Case poOrder.PriceType
                            ' An empty case: stop and stop-limit orders play nothing here. The
                            ' Return below still ends the search.
                            Case PriceType.StopLimitOrder, PriceType.StopOrder
                            Case Else
                                PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                        End Select
                        Return
                    End If
                Else
                    ' For any other order type, a view must accept the order's Display record
                    ' through its filter list. That is how OnPitFill, OnFill and the others are
                    ' told apart.
                    If oview.OrderFilterList.RecordBelongs(poOrder.Display) Then
                        Select Case poOrder.PriceType
                            Case PriceType.StopLimitOrder, PriceType.StopOrder
                                If oview.Config.AlertViewType = AlertViewType.Alert_OnPitFill Then
                                    PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                                End If
                            Case Else
                                PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                        End Select
                        Return
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives at most one sound per batch. The Return leaves the whole handler, so once an order
    ''' matches, the remaining orders in the batch are not checked. If the first of three new orders
    ''' matches OnSubmission, only that sound plays. All five fill view types are excluded here,
    ''' leaving OnPulled, OnWorking, OnRejected, OnSubmission and OnRFQ in that order.
    ''' </summary>
    Private Sub moOrderbook_Added(ByVal poPosition As DALLEDEX.APIPlus.Position, ByVal poOrders As DALLEDEX.APIPlus.OrderList.UpdateList) Handles moOrderBook.OrderAdded
        If Not poOrders.Historical Then
            If poOrders IsNot Nothing Then
                If poOrders.Count > 0 Then
                    For Each oOrder As APIPlus.Order In poOrders
                        Dim oview As AlertView
                        For Each oview In moAlertViews
                            If oview.Config.Enabled AndAlso ((oview.Config.AlertViewType <> AlertViewType.Alert_OnFill AndAlso oview.Config.AlertViewType <> AlertViewType.Alert_OnOptionFill AndAlso oview.Config.AlertViewType <> AlertViewType.Alert_OnPartialFill AndAlso oview.Config.AlertViewType <> AlertViewType.Alert_OnPitFill) AndAlso oview.Config.AlertViewType <> AlertViewType.Alert_OnOptionPartialFill) AndAlso oview.UserValid(oOrder) Then
                                ' For a Fill-type order, OnSubmission and OnWorking play without a
                                ' filter test, while the other remaining views still need their
                                ' filters to match.
                                If (oOrder.Type = APIPlus.Order.OrderType.Fill) Then
                                    If oview.Config.AlertViewType = AlertViewType.Alert_OnSubmission Or oview.Config.AlertViewType = AlertViewType.Alert_OnWorking Then
                                        PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                                        Return
                                    Else
                                        If oview.OrderFilterList.RecordBelongs(oOrder.Display) Then
                                            PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                                            Return
                                        End If
                                    End If
                                Else
                                    If oview.OrderFilterList.RecordBelongs(oOrder.Display) Then
                                        PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                                        Return
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same view selection as moOrderbook_Added. The only extra condition is that silent
    ''' updates play nothing.
    ''' </summary>
    Private Sub moOrderbook_Update(ByVal sender As Object, ByVal e As APIPlus.OrderUpdateEventArgs) Handles moOrderBook.OrderUpdate
        If Not e.Silent Then
            If Not e.UpdateList.Historical Then
                If e.UpdateList IsNot Nothing Then
                    If e.UpdateList.Count > 0 Then
                        For Each oOrder As APIPlus.Order In e.UpdateList
                            Dim oview As AlertView
                            For Each oview In moAlertViews
                                If oview.Config.Enabled AndAlso ((oview.Config.AlertViewType <> AlertViewType.Alert_OnFill AndAlso oview.Config.AlertViewType <> AlertViewType.Alert_OnOptionFill AndAlso oview.Config.AlertViewType <> AlertViewType.Alert_OnPartialFill AndAlso oview.Config.AlertViewType <> AlertViewType.Alert_OnOptionPartialFill) AndAlso oview.Config.AlertViewType <> AlertViewType.Alert_OnPitFill) AndAlso oview.UserValid(oOrder) Then
                                    If (oOrder.Type = APIPlus.Order.OrderType.Fill) Then
                                        If oview.Config.AlertViewType = AlertViewType.Alert_OnSubmission Or oview.Config.AlertViewType = AlertViewType.Alert_OnWorking Then
                                            PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                                            Return
                                        Else
                                            If oview.OrderFilterList.RecordBelongs(oOrder.Display) Then
                                                PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                                                Return
                                            End If
                                        End If
                                    Else
                                        If oview.OrderFilterList.RecordBelongs(oOrder.Display) Then
                                            PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                                            Return
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Holds the host user's ID, captured in New. It stays Nothing when there is no host. Init
    ''' copies it into views whose user type is "My".
    ''' </summary>
    Private mstrUserID As String

    ''' <summary>
    ''' Wraps the event arguments so that filter lists can test them. UserValid is not checked here.
    ''' Every enabled view, not only OnRFQ, is offered the wrapper in creation order, and the first
    ''' whose filter accepts it plays its sound.
    ''' </summary>
    Private Sub moMarketData_MarketRFQ(ByVal poMarket As APIPlus.Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String, ByVal pdTime As Date) Handles moMarketData.MarketRFQ
        Dim oWrapper As AlertsRFQWrapper = New AlertsRFQWrapper(poMarket, penBuySell, piVolume, psID, pdTime)
        Dim oview As AlertView
        For Each oview In moAlertViews
            If oview.Config.Enabled Then
                If oview.OrderFilterList.RecordBelongs(oWrapper) Then
                    PlayWavResource(oview.Config.Sound.FullFileName, oview.Config.AlertViewType)
                    Return
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' These event sources are connected only when the host provides them in New. Otherwise they
    ''' stay Nothing, and the Handles methods never run.
    ''' </summary>
    Private WithEvents moOrderBook As APIPlus.Orderbook
    Private WithEvents moMarketData As APIPlus.MarketData
    ''' <summary>
    ''' The list keeps creation order, which sets the priority for every handler and the order used
    ''' by SaveSettings. The dictionary finds a view by its AlertViewType name. CreateView fills
    ''' both.
    ''' </summary>
    Private moAlertViews As New List(Of AlertView)
    Private moAlertViewByKey As New Dictionary(Of String, AlertView)
    ''' <summary>
    ''' The creation order is the matching priority because each handler stops at the first match.
    ''' OnWorking comes before OnSubmission, and both filters need Change = NewStatus and NewVolume
    ''' &gt; 0. So an added order with working volume 5 sounds OnWorking's sound, not
    ''' OnSubmission's.
    ''' </summary>
    Public Sub New()

        CreateView(AlertViewType.Alert_OnPitFill)
        CreateView(AlertViewType.Alert_OnOptionFill)
        CreateView(AlertViewType.Alert_OnOptionPartialFill)
        CreateView(AlertViewType.Alert_OnFill)
        CreateView(AlertViewType.Alert_OnPartialFill)
        CreateView(AlertViewType.Alert_OnPulled)
        CreateView(AlertViewType.Alert_OnWorking)
        CreateView(AlertViewType.Alert_OnRejected)
        CreateView(AlertViewType.Alert_OnSubmission)
        CreateView(AlertViewType.Alert_OnRFQ)

        If GlobalCore.Host IsNot Nothing Then
            moMarketData = GlobalCore.Host.MarketData
        End If

        If GlobalCore.Host IsNot Nothing AndAlso GlobalCore.Host.AccountData IsNot Nothing Then
            moOrderBook = GlobalCore.Host.AccountData.Orderbook
        End If

        ''Used in initialization for Blank views to set to current user for this instance
        If GlobalCore.Host IsNot Nothing Then
            mstrUserID = GlobalCore.Host.UserData.UserID
        End If

    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy, so a caller that adds or removes entries changes which
    ''' views the events consult.
    ''' </summary>
    Public ReadOnly Property Views As List(Of AlertView)
        Get
            Return moAlertViews
        End Get
    End Property

    ''' <summary>
    ''' Uses a fixed display order that differs from the matching priority in New. The dictionary
    ''' indexer throws KeyNotFoundException if one of these types was never created.
    ''' </summary>
    Public Function GetViewDisplay() As List(Of AlertView)
        Dim lst As New List(Of AlertView)
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnFill.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnPartialFill.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnOptionFill.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnOptionPartialFill.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnSubmission.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnWorking.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnPulled.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnRejected.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnPitFill.ToString))
        lst.Add(moAlertViewByKey(AlertViewType.Alert_OnRFQ.ToString))
        Return lst
    End Function
    ''' <summary>
    ''' Returns Nothing for a type that was never registered, such as Undefined, which CreateView
    ''' refuses to create.
    ''' </summary>
    Public Function GetView(view As AlertViewType) As AlertView
        Dim oview As AlertView = Nothing
        If moAlertViewByKey.TryGetValue(view.ToString, oview) Then
            Return oview
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A view whose user type is "My" keeps it only when a user ID is known, and then receives that
    ''' ID. Every other view becomes All. VB treats Nothing as equal to "" in this comparison, so
    ''' with no host (mstrUserID Nothing) a "My" view is switched to All. Call this after
    ''' LoadSettings so that loaded user types are the ones applied.
    ''' </summary>
    Public Sub Init()
        For Each vw As AlertView In moAlertViews
            If vw.Config.AlertUserType = AlertUserType.My And mstrUserID <> "" Then
                vw.UserID = mstrUserID
                vw.Config.AlertUserType = AlertUserType.My
            Else
                vw.Config.AlertUserType = AlertUserType.All
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads every SoundAlerts element at or below poNode and hands each one to the matching view's
    ''' config.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        Try
            If poNode IsNot Nothing Then
                'Load Views
                Dim olist As XmlNodeList = poNode.SelectNodes(String.Format("descendant-or-self::{0}", Settings.DefaultSettings.SettingType.SoundAlerts.ToString))
                Dim vtype As AlertViewType
                For Each onode As XmlNode In olist
                    Try
                        ' The view type comes from the AlertViewType attribute, or from the
                        ' OrderViewType attribute when that yields Undefined. Enum.Parse accepts
                        ' either a member name or a numeric string.
                        vtype = [Enum].Parse(vtype.GetType, GetAttribute(onode, "AlertViewType", CInt(AlertViewType.Undefined)))
                        If vtype = AlertViewType.Undefined Then
                            vtype = [Enum].Parse(vtype.GetType, GetAttribute(onode, "OrderViewType", CInt(AlertViewType.Undefined)))
                        End If
                        Dim view As AlertView = Nothing
                        ' Types that parse but are not registered, such as Undefined, are skipped
                        ' quietly. A parse failure is caught just below, so only that element is
                        ' lost and the loop goes on.
                        If moAlertViewByKey.TryGetValue(vtype.ToString, view) Then
                            view.Config.LoadSettings(onode)
                        End If
                    Catch ex As Exception
                        vtype = AlertViewType.Undefined
                    End Try
                Next
            End If

        Catch ex As Exception
            Trace.WriteLine("SoundList::LoadSettings Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Each view's config writes its own settings under poNode in list order. pblnMinimum is passed
    ''' through unchanged.
    ''' </summary>
    Public Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        For Each view As AlertView In moAlertViews
            view.Config.SaveSettings(poNode, pblnMinimum)
        Next
    End Sub
    ''' <summary>
    ''' Returns Nothing without registering anything for Undefined. The standard filter is attached
    ''' before the view is stored. Any exception is traced and gives Nothing, or a view that is only
    ''' partly registered.
    ''' </summary>
    Public Function CreateView(StandardView As AlertViewType) As AlertView
        Dim vw As AlertView = Nothing
        Try
            If StandardView <> AlertViewType.Undefined Then
                vw = New AlertView(StandardView)
                vw.OrderFilterList = CreateStandardFilter(StandardView)
                moAlertViews.Add(vw)
                moAlertViewByKey.Add(StandardView.ToString, vw)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return vw
    End Function

    ''' <summary>
    ''' Builds the fixed filters for each view type. Undefined, or any type without a case, gets an
    ''' empty list.
    ''' </summary>
    Private Function CreateStandardFilter(pStandardView As AlertViewType) As FilterList
        Dim lst As New FilterList

        Select Case pStandardView
            ' OnFill and OnPitFill differ only in the PriceType test: not equal to StopLimitOrder
            ' versus equal to it. An order with TotalFillVolume 4 and WorkingVolume 6 fails
            ' OnFill's WorkingVolume-equals-0 filter but passes OnPartialFill's not-equal-0
            ' filter.
            Case AlertViewType.Alert_OnFill
                lst.Add(New Filter("PriceType", "PriceType", RelationalOperatorType.NotEqual, False, PriceType.StopLimitOrder.ToString))
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.FullyFilled.ToString, OrderChange.PartialFill.ToString))
                lst.Add(New Filter("TotalFillVolume", "TotalFillVolume", RelationalOperatorType.GreaterThen, False, 0))
                lst.Add(New Filter("WorkingVolume", "WorkingVolume", RelationalOperatorType.Equal, False, 0))
            ' Repeats OnFill's four filters and adds a ContractType filter listing Call, Put and
            ' FutureOption.
            Case AlertViewType.Alert_OnOptionFill
                lst.Add(New Filter("PriceType", "PriceType", RelationalOperatorType.NotEqual, False, PriceType.StopLimitOrder.ToString))
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.FullyFilled.ToString, OrderChange.PartialFill.ToString))
                lst.Add(New Filter("TotalFillVolume", "TotalFillVolume", RelationalOperatorType.GreaterThen, False, 0))
                lst.Add(New Filter("WorkingVolume", "WorkingVolume", RelationalOperatorType.Equal, False, 0))
                lst.Add(New Filter("ContractType", "ContractType", RelationalOperatorType.Equal, False, ContractType.Call, ContractType.Put, ContractType.FutureOption))
            ' Matches the partial-fill filters plus the option ContractType filter. Unlike
            ' OnOptionFill, it has no PriceType filter.
            Case AlertViewType.Alert_OnOptionPartialFill
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.FullyFilled.ToString, OrderChange.PartialFill.ToString))
                lst.Add(New Filter("TotalFillVolume", "TotalFillVolume", RelationalOperatorType.GreaterThen, False, 0))
                lst.Add(New Filter("WorkingVolume", "WorkingVolume", RelationalOperatorType.NotEqual, False, 0))
                lst.Add(New Filter("ContractType", "ContractType", RelationalOperatorType.Equal, False, ContractType.Call, ContractType.Put, ContractType.FutureOption))
            Case AlertViewType.Alert_OnPitFill 'Pit Fill
                lst.Add(New Filter("PriceType", "PriceType", RelationalOperatorType.Equal, False, PriceType.StopLimitOrder.ToString))
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.FullyFilled.ToString, OrderChange.PartialFill.ToString))
                lst.Add(New Filter("TotalFillVolume", "TotalFillVolume", RelationalOperatorType.GreaterThen, False, 0))
                lst.Add(New Filter("WorkingVolume", "WorkingVolume", RelationalOperatorType.Equal, False, 0))
            Case AlertViewType.Alert_OnWorking
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.NewStatus.ToString))
                lst.Add(New Filter("WorkingVolume", "WorkingVolume", RelationalOperatorType.GreaterThen, False, 0))
                lst.Add(New Filter("NewVolume", "NewVolume", RelationalOperatorType.GreaterThen, False, 0))
            Case AlertViewType.Alert_OnSubmission
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.NewStatus.ToString))
                lst.Add(New Filter("NewVolume", "NewVolume", RelationalOperatorType.GreaterThen, False, 0))
            ' Lists every Change value that this alert treats as a reject.
            Case AlertViewType.Alert_OnRejected
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.Recover.ToString,
                                                                                                           OrderChange.NoFill.ToString,
                                                                                                           OrderChange.SecurityExpired.ToString,
                                                                                                           OrderChange.NoService.ToString,
                                                                                                           OrderChange.SystemReject.ToString,
                                                                                                           OrderChange.Violation.ToString,
                                                                                                           OrderChange.SecurityLocked.ToString,
                                                                                                           OrderChange.Uncertain.ToString,
                                                                                                           OrderChange.ExchangeReject.ToString))
            Case AlertViewType.Alert_OnPulled
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.Restated.ToString))
            Case AlertViewType.Alert_OnPartialFill
                lst.Add(New Filter("Change", "Change", RelationalOperatorType.Equal, False, OrderChange.FullyFilled.ToString, OrderChange.PartialFill.ToString))
                lst.Add(New Filter("TotalFillVolume", "TotalFillVolume", RelationalOperatorType.GreaterThen, False, 0))
                lst.Add(New Filter("WorkingVolume", "WorkingVolume", RelationalOperatorType.NotEqual, False, 0))
            ' The only filter for RFQ alerts tests the RFQID property, which AlertsRFQWrapper
            ' exposes.
            Case AlertViewType.Alert_OnRFQ
                lst.Add(New Filter("RFQID", "RFQID", RelationalOperatorType.NotEqual, False, ""))

        End Select
        Return lst
    End Function

End Class
''' <summary>
''' Config used only for the Alert_OnRFQ view, as chosen in AlertView.New.
''' </summary>
Public Class AlertRFQConfig
    Inherits AlertConfig

    Public Sub New(view As AlertViewType, catagory As String)
        MyBase.New(view, catagory)
    End Sub


    ''' <summary>
    ''' Returns True for exactly one property name, "AlertUserType", and False for every other name.
    ''' </summary>
    Public Overrides Function FilterProperty(propertyname As String) As Boolean
        Select Case propertyname
            Case "AlertUserType"
                Return True
        End Select
        Return False
    End Function

End Class

''' <summary>
''' Holds the MarketRFQ event arguments unchanged and exposes them as read-only properties, so a
''' view's filter list can test the RFQ event as a record.
''' </summary>
Public Class AlertsRFQWrapper

    Private moMarket As APIPlus.Market

    Private meBuySell As BuySell

    Private msID As String

    Private mdtTime As DateTime

    Private miVolume As Integer

    Sub New(poMarket As APIPlus.Market, penBuySell As BuySell, piVolume As Integer, psID As String, pdTime As DateTime)
        moMarket = poMarket
        meBuySell = penBuySell
        miVolume = piVolume
        msID = psID
        mdtTime = pdTime
    End Sub

    Public ReadOnly Property Market As APIPlus.Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property BuySell As BuySell
        Get
            Return meBuySell
        End Get
    End Property

    Public ReadOnly Property Volume As Integer
        Get
            Return miVolume
        End Get
    End Property

    Public ReadOnly Property RFQID As String
        Get
            Return msID
        End Get
    End Property

    Public ReadOnly Property Time As DateTime
        Get
            Return mdtTime
        End Get
    End Property
End Class
''' <summary>
''' Ties one alert type's config to its filter list and to the user ID that "My"-scoped matching
''' compares against.
''' </summary>
Public Class AlertView
    Public Const DEF_USERTYPE As AlertUserType = AlertUserType.All
    Public Const DEF_ENABLED As Boolean = False
    Private moOrderFilterList As New FilterList
    Private mstrUserID As String
    Private moConfig As AlertConfig
    ''' <summary>
    ''' Button labelled from the "Play" resource string. Its callback plays the configured sound so
    ''' the user can preview it.
    ''' </summary>
    Dim moPlaySoundButton As DALLEDEX.T4Grid.Configuration.ButtonValue
    ''' <summary>
    ''' Does nothing when the sound is empty. Otherwise the two-argument PlayWavResource falls back
    ''' to the type's default file if the configured path is missing.
    ''' </summary>
    Private Sub OnPlaySound()
        Try
            If moConfig.Sound IsNot Nothing AndAlso Not moConfig.Sound.IsEmpty Then
                Alerts.PlayWavResource(moConfig.Sound.FullFileName, moConfig.AlertViewType)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' RFQ views get an AlertRFQConfig and all other types a plain AlertConfig. Both use the
    ''' "Sounds" category.
    ''' </summary>
    Public Sub New(view As AlertViewType)
        moPlaySoundButton = New DALLEDEX.T4Grid.Configuration.ButtonValue(ResourceManager.GetResourceString(Me.GetType, "Play"), AddressOf OnPlaySound)
        If view = AlertViewType.Alert_OnRFQ Then
            moConfig = New AlertRFQConfig(view, "Sounds")
        Else
            moConfig = New AlertConfig(view, "Sounds")
        End If
    End Sub

    Public ReadOnly Property Config As AlertConfig
        Get
            Return moConfig
        End Get
    End Property

    Public Property UserID As String
        Get
            Return mstrUserID
        End Get
        Set(value As String)
            mstrUserID = value
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores Nothing and the current instance, so the list never becomes Nothing. It
    ''' starts as an empty FilterList and is replaced by CreateView.
    ''' </summary>
    Public Property OrderFilterList As FilterList
        Get
            Return moOrderFilterList
        End Get
        Set(value As FilterList)
            If value IsNot Nothing Then
                If value IsNot moOrderFilterList Then
                    moOrderFilterList = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only views scoped to "My" restrict by user: they accept an order only when its UserID equals
    ''' the UserID that Init set. Views scoped to All accept every order.
    ''' </summary>
    Public Function UserValid(ByVal poOrder As APIPlus.Order) As Boolean
        Dim pblnUserValid As Boolean = True
        If moConfig.AlertUserType = AlertUserType.My Then

            If mstrUserID <> poOrder.UserID Then
                pblnUserValid = False
            End If

        End If

        Return pblnUserValid
    End Function

End Class
