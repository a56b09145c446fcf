' Part of the Core class that restores a saved XML workspace and turns host, account and
' market-data events into Core's own events. ProcessUserSettings drives the restore: it loads the
' settings into moSettings, applies them through moSettings_SettingsChanged, ensures a main window
' exists, and preloads markets through PreLoadMarkets and PreLoadMarketList. It then hands each
' top-level element, by name, to a window factory, while a few nodes are only stored for use after
' every window exists. The event handlers raise Notification, ForceQuit, SpreaderNotification,
' CustomTrategiesNotification or SuggestActivationOrder, and most of them raise nothing once
' mbDisposed is set.
Imports System.Xml
Imports T4.Properties
Imports T4.RTD
Imports DALLEDEX.APIPlus
Imports T4.MiniMarket
Imports DALLEDEX.T4Screen2.StatusBar
Imports DALLEDEX.T4Screen2.NewsIndicators
Imports DALLEDEX.T4Screen2.AlertManager
Imports DALLEDEX.T4Screen2.FillBook
Imports DALLEDEX.T4Screen2.FirmBoard
Imports DALLEDEX.T4Screen2.OptionSheet
Imports DALLEDEX.T4Screen2.OrderBook
Imports DALLEDEX.T4Screen2.OptionStrategySolver
Imports DALLEDEX.T4Screen2.OrderTicket
Imports T4.AccountBoard
Imports T4.AccountContract
Imports T4.OptionBoard
Imports T4.FastBoard
Imports T4.AccountReport
Imports T4.SpreadMatrix
Imports T4.ForwardCurves
Imports T4.OptionHistory
Imports T4.AccountActivity
Imports T4.Chart
Imports T4.MarketProfile
Imports DALLEDEX.Messages
Imports T4.ModGlobal
Imports T4TraceListener
Imports T4.Spreader
Imports DALLEDEX.OptionsMath
Imports DALLEDEX.T4Screen2.PortfolioAnalyzer


Partial Public Class Core
  Implements IDisposable

#Region "Process Settings"
	''' <summary>
	''' Restores a saved workspace in two passes over the top-level nodes: the first preloads every
	''' referenced market, the second builds the windows. Exceptions are traced and swallowed, so a
	''' bad node is skipped and the restore carries on without the error reaching the caller.
	''' </summary>
	Private Sub ProcessUserSettings(ByVal poUserSettings As XmlNode)
    Trace.WriteLineIf(goSwitchTrace.TraceVerbose, "Core::ProcessUserSettings", mcsAppName)
    Cursor.Current = Cursors.WaitCursor
    Try
      ' The flag stays True for the whole restore and is cleared in the Finally block, even when
      ' the restore throws.
      mblnProcessingUserSettings = True
      Dim loAlertOCOOrderTicketNode As XmlNode = Nothing
      Dim loAlertOptionStrategySolverNode As XmlNode = Nothing

      Forms.BeginAutoMove() ' Used to disable auto moving of windows so they don't jump in all directions
      ' Opens the window-creation phase that WaitForCreateCompletion(0) and EndCreate close after
      ' the loop; every window factory called below runs inside it.
      Forms.StartCreate()

      If Not poUserSettings Is Nothing Then
        moSettings.LoadSettings(poUserSettings)
        ' Feeds the freshly loaded settings through the change handler. That handler acts only on
        ' the SoundAlerts, Global and Contract_Global bits of the value it receives.
        moSettings_SettingsChanged(T4Screen2.Settings.DefaultSettings.SettingType.GridLayout)
        ' The descendant-or-self axis matches the first Main element anywhere in the tree,
        ' including poUserSettings itself; with no match the node is Nothing.
        Dim loMainSettingsNode As XmlNode = poUserSettings.SelectSingleNode("descendant-or-self::Main")
        ' A main window is created only when none exists, so the cstrMAIN case below always has a
        ' form to call LoadNewSettings on.
        If GlobalCore.Forms.MainForm Is Nothing Then
          NewMainWindow(loMainSettingsNode)
        End If
        ' With no accounts, both passes are skipped and no saved window is built, but creation is
        ' still ended and the forms are displayed below.
        If GlobalCore.Accounts.Count > 0 Then
          Trace.WriteLine("Core::ProcessUserSettings PreLoadingMarkets Start", mcsAppName)

          ' Preloading finishes for every top-level node before any window is built, so market
          ' lists are already requested when the windows ask for them.
          For Each loChildNode As XmlNode In poUserSettings.ChildNodes
            PreLoadMarkets(loChildNode)
          Next loChildNode

          Trace.WriteLine("Core::ProcessUserSettings PreLoading Markets Complete", mcsAppName)

          For Each loChildNode As XmlNode In poUserSettings.ChildNodes
            ' Waits on outstanding window creation before each node is handled.
            Forms.WaitForCreateCompletion(4)
            ' The per-node Try traces a failing node and lets the loop continue with the next one.
            Try
            If loChildNode.NodeType = XmlNodeType.Element Then
              Select Case loChildNode.Name
                Case cstrMAIN
                  GlobalCore.Forms.MainForm.LoadNewSettings(loChildNode)
                Case cstrCONTRACT
                  NewContractWindow(loChildNode, Nothing, "", "", Nothing, "")
                Case cstrORDERBOOK
                  NewOrderbookWindow(loChildNode, "", OrderBookGrid.OrderViewType.Undefined)
                Case cstrALERTMANAGER
                  NewAlertManagerWindow(loChildNode)
                Case cstrFILLBOOK
                  NewFillbookWindow(loChildNode, "")
                Case cstrALERTS
                  ' Alert settings are applied only if the alerts object exists, and they are
                  ' loaded before Init so Init sees them.
                  If Not moAlerts Is Nothing Then
                    moAlerts.LoadSettings(loChildNode)
                    moAlerts.Init()
                  End If
                ' Two or three element names can map to one factory, as here and for the firm
                ' board, quote board and advanced option board cases.
                Case cstrACCOUNTBOARD, cstrACCOUNTBOARD2
                  NewAccountBoardWindow(loChildNode, AccountBoard.Definitions.AccountViewType.Undefined)
                Case cstrFIRMBOARD, cstrFIRMBOARD2
                  NewFirmBoardWindow(loChildNode, FirmViewType.Undefined)
                Case cstrMARKETHISTORY
                  NewMarketHistoryWindow(loChildNode, Nothing, "")
                Case cstrOPTIONHISTORY
                  NewOptionHistoryWindow(loChildNode)
                Case cstrQUOTEBOARD, cstrCONTRACTS
                  NewQuoteBoardWindow(loChildNode)
                Case cstrOPTIONBOARD
                  NewOptionBoardWindow(loChildNode, Nothing)
                Case cstrADVOPTIONBOARD, cstrADVOPTIONBOARD2, cstrOPTIONBOARDCALLPUT
                  NewAdvancedOptionBoardWindow(loChildNode, Nothing, "", "")
                Case cstrOPTIONSHEET
                  NewOptionSheetWindow(loChildNode)
                Case cstrOPTIONSTRATEGYSOLVER
                  ' The solver node is only remembered here and is used at the end of the restore,
                  ' once all windows exist. If several such nodes appear, the last one wins.
                  loAlertOptionStrategySolverNode = loChildNode
                Case cstrOPTIONSAVEDSTRATEGY
                  NewOptionSavedStrategyWindow(loChildNode)
                Case cstrOPTIONSTRATEGYSOLVER2
                  NewOptionStrategySolver2(loChildNode)
                Case cstrORDERTICKET
                  ' Invoke runs the controller's LoadSettings on the main form's thread and blocks
                  ' until it returns.
                  Forms.MainForm.Invoke(New APIPlus.ISettings.LoadSettingsDelgate(AddressOf moOrderTicketControler.LoadSettings), loChildNode)
                Case cstrOCOORDERTICKET
                  ' Like the solver node, the OCO ticket node is stored and applied after the
                  ' loop; a later node of this name replaces an earlier one.
                  loAlertOCOOrderTicketNode = loChildNode
                Case cstrACCOUNTCONTRACT
                  NewAccountContractWindow(loChildNode, Nothing, Nothing)
                Case cstrACCOUNTACTIVITY
                  NewAccountActivityWindow(loChildNode, Nothing, AccountActivity.AccountActivityGrid.ActivityViewType.Undefined)
                Case cstrCHART
                  NewChartWindow(loChildNode, Nothing, "")
                Case cstrMARKETPROFILE
                  NewMarketProfileWindow(loChildNode, Nothing, "")
                Case cstrNews
                  NewNewsWindow(loChildNode)
                Case cstrNewsIndicatorCalendar
                  NewNewsIndicatorCalendarWindow(loChildNode)
                Case cstrWindowManagement
                  NewWindowManager(loChildNode)
                Case cstrSPREADERMANAGER
                  NewSpreaderManager(loChildNode)
                Case cstrSPREADMATRIX
                  NewSpreadMatrixWindow(loChildNode, Nothing, "")
                Case cstrFORWARDCURVES
                  NewForwardCurvesWindow(loChildNode, Nothing, "")
                Case cstrACCOUNTREPORT
                  NewAccountReport(loChildNode, Nothing)
                Case cstrOPTIONSANALYZER
                  NewPortfolioAnalyzerWindow(loChildNode, Nothing)
                Case cstrFASTBOARD
                  NewFastBoardWindow(loChildNode, Nothing)
                Case cstrMODELBUILDER
                  ' The model builder and order details nodes are only kept in fields; nothing in
                  ' this method builds those windows.
                  mnodeInitBuilderSettings = loChildNode
                Case cstrOrderDetails
                  mnodeOrderDetailsSettings = loChildNode

              End Select
            End If
            Catch loNodeEx As Exception
              Trace.WriteLine("Core::ProcessUserSettings Node Error: " & loNodeEx.ToString(), "Error")
            End Try
          Next loChildNode
        Else
          Trace.WriteLine("Core::ProcessUserSettings No Accounts so ignoring settings", "Error")
        End If
      End If

      ' The final wait and EndCreate close the creation phase opened by StartCreate, after which
      ' automatic moving is re-enabled and the forms are shown.
      Forms.WaitForCreateCompletion(0)
      Forms.EndCreate()


      Tracing.InfoTrace("Core.ProcessUserSettings(), @@@ All constructors complete, continuing processing. @@@")

      Forms.EndAutoMove() ' Enables the auto movement of windows
      Forms.DisplayForms()
      ' Menu items become usable only after every restored window has been displayed.
      GlobalCore.Forms.MainForm.EnableTools = True ' Enable menu items

      ' Initialize Print Screen Facility
      InitPrintScreen()

      ' Called even when no OCO node was found, in which case the settings argument is Nothing.
      InitOCOOrderTicket(OrderTicketMode.NewOrders, OrderLink.Undefined, False, loAlertOCOOrderTicketNode)

      ' Likewise runs with Nothing when the workspace held no strategy solver node.
      InitOptionStrategySolver(False, loAlertOptionStrategySolverNode)

    Catch loEx As Exception
      ' Ignore any exceptions
      Trace.WriteLine("Core::ProcessUserSettings Error: " & loEx.ToString(), "Error")
    Finally
      ' Clearing the flag here guarantees it is reset on every exit path. The cursor reset below
      ' sits after the Try, so it still runs when the Catch has handled an error.
      mblnProcessingUserSettings = False
    End Try
    Cursor.Current = Cursors.Default
	End Sub

	''' <summary>
	''' Collects exchange and contract pairs from one settings node in three shapes. The first is
	''' the node's own ExchangeID/ContractID attributes. The second is comma-separated Exchange and
	''' Contract lists. The third is the Market children of Tab children, plus Sheet children. Each
	''' shape after the first has its own Try, so a failure in one still lets the others run, and
	''' the trace includes the node's inner XML.
	''' </summary>
	Private Sub PreLoadMarkets(ByVal poNode As XmlNode)
    Trace.WriteLine(String.Format("Core::PreLoadMarkets [{0}]", poNode.Name))
    ' This lookup sits outside the Try blocks below, so an exception from it leaves the method.
    PreLoadMarketList(GetAttribute(poNode, "ExchangeID", ""), GetAttribute(poNode, "ContractID", ""))
    Try
      ' Load Contract node X markets.
      Dim lsExchanges As String = GetAttribute(poNode, "Exchange", "")
      Dim lsContract As String = GetAttribute(poNode, cstrCONTRACT, "")
      If Not String.IsNullOrWhiteSpace(lsExchanges) AndAlso Not String.IsNullOrWhiteSpace(lsContract) Then
        ' The two lists are paired by position: Exchange="A,B" with Contract="X,Y" preloads A/X,
        ' then B/Y. A shorter contract list raises an index error, which is traced below and skips
        ' the remaining pairs.
        Dim lasExchanges() As String = lsExchanges.Split(","c)
        Dim lasContracts() As String = lsContract.Split(","c)
        For lintIndex As Integer = 0 To lasExchanges.Length - 1
          PreLoadMarketList(lasExchanges(lintIndex), lasContracts(lintIndex))
        Next lintIndex
      End If

    Catch loEx As Exception
      Trace.WriteLine(String.Format("Core::PreLoadMarkets 1 Error: {0}{1}{2}", loEx.ToString(), Environment.NewLine, poNode.InnerXml))
    End Try
    Try
      ' Load all order book settings.
      For Each loTempTabNode As XmlNode In poNode.SelectNodes("Tab")
        For Each loTempMarketNode As XmlNode In loTempTabNode.SelectNodes("Market")
          PreLoadMarketList(GetAttribute(loTempMarketNode, "ExchangeID", ""), GetAttribute(loTempMarketNode, "ContractID", ""))
        Next loTempMarketNode
      Next loTempTabNode

    Catch loEx As Exception
      Trace.WriteLine(String.Format("Core::PreLoadMarkets 2 Error: {0}{1}{2}", loEx.ToString(), Environment.NewLine, poNode.InnerXml))
    End Try
    Try
      For Each loTempMarketNode As XmlNode In poNode.SelectNodes("Sheet")
        PreLoadMarketList(GetAttribute(loTempMarketNode, "ExchangeID", ""), GetAttribute(loTempMarketNode, "ContractID", ""))
      Next loTempMarketNode

    Catch loEx As Exception
      Trace.WriteLine(String.Format("Core::PreLoadMarkets 3 Error: {0}{1}{2}", loEx.ToString(), Environment.NewLine, poNode.InnerXml))
    End Try
	End Sub

	''' <summary>
	''' Blank or whitespace IDs are ignored. For a known contract, reading Markets is the preload
	''' step, and an incomplete list gets a single 10 ms pause; the method does not wait for the
	''' list to become complete.
	''' </summary>
	Private Sub PreLoadMarketList(ByVal psExchangeID As String, ByVal psContractID As String)
    If Not String.IsNullOrWhiteSpace(psExchangeID) AndAlso Not String.IsNullOrWhiteSpace(psContractID) Then
      Dim loContract As Contract = GlobalCore.Host.MarketData.GetContract(psExchangeID, psContractID)
      If Not loContract Is Nothing Then
        Trace.WriteLine(String.Format("Core::PreLoadMarketList [{0}\{1}]", psExchangeID, psContractID))
        Dim loMarkets As MarketList = loContract.Markets
        If Not loMarkets.Complete Then
          Threading.Thread.Sleep(10)
        End If
      Else
        Trace.WriteLine(String.Format("Core::PreLoadMarketList [{0}\{1}] Contract Not Found", psExchangeID, psContractID))
      End If
    End If
	End Sub

	''' <summary>
	''' SettingType is tested bit by bit with And, so a combined value runs every matching block.
	''' For example, Global Or SoundAlerts re-initializes alerts and also pushes the global settings
	''' to the host.
	''' </summary>
	Private Sub moSettings_SettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
    If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.SoundAlerts) = T4Screen2.Settings.DefaultSettings.SettingType.SoundAlerts Then
      If Not moAlerts Is Nothing Then
        moAlerts.Init()
      End If
    End If
    If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.Global) = T4Screen2.Settings.DefaultSettings.SettingType.Global Then
      ' Depth is refreshed only when the implied-price display actually changes and the RTD host
      ' is connected.
      If moHost.Settings.ImpliedPriceDisplay <> moSettings.GlobalSettings.ImpliedPriceDisplay Then
        moHost.Settings.ImpliedPriceDisplay = moSettings.GlobalSettings.ImpliedPriceDisplay
        If GlobalCore.Host.RTDHost.IsConnected Then
          Dim loRTD As RTDHost = GlobalCore.Host.RTDHost
          loRTD.RefreshDepth()
        End If
      End If
      moHost.Settings.ImpliedSpreadPositions = moSettings.GlobalSettings.ImpliedSpreadPositions
      moHost.Settings.LastTradeSpd = moSettings.GlobalSettings.LastTradeSPD
      ' PLDisplay True selects best bid/offer for unrealized P&L, and False selects last trade.
      If moSettings.GlobalSettings.PLDisplay Then
        moHost.Settings.UPLCalculation = APIPlus.Settings.UPLCalculationType.BestBidOffer
      Else
        moHost.Settings.UPLCalculation = APIPlus.Settings.UPLCalculationType.LastTrade
      End If
    End If
    If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.Contract_Global) = T4Screen2.Settings.DefaultSettings.SettingType.Contract_Global Then
      moHost.Settings.LastTradeTotalVolume = moSettings.ContractSettings.LastTradeTotalVolume
    End If
	End Sub

  Private Sub moAccounts_AccountDetails(ByVal poAccount As APIPlus.Account)
    Trace.WriteLineIf(goSwitchTrace.TraceVerbose, "Core::moAccounts_AccountDetails " & poAccount.Display.Name(), mcsAppName)
    ' UpdateAccountItems runs before AccountDetails is raised, so subscribers are notified only
    ' after it returns.
    UpdateAccountItems(poAccount)

    ' Raise account event
    RaiseEvent AccountDetails(poAccount)
  End Sub

  Private Sub moAccounts_AccountNotify(ByVal poAccount As APIPlus.Account, ByVal psText As String, ByVal pbImportant As Boolean)
    Trace.WriteLineIf(goSwitchTrace.TraceVerbose, "Core::moAccounts_AccountNotify", mcsAppName)
    If Not mbDisposed Then
      ' The text is built as account number, display name, then the host text; for example,
      ' account 123 named Main with text Filled gives "123 - Main: Filled".
      RaiseEvent Notification(String.Format("{0} - {1}: {2}", poAccount.AccountNumber, poAccount.Display.Name, psText), pbImportant)
    End If
  End Sub

  ''' <summary>
  ''' Raises SuggestActivationOrder for a rejection whose status detail contains the send-failure
  ''' text, compared without regard to case. The rejection must be live, not historical, must arrive
  ''' while connected, and must be on a market in normal mode.
  ''' </summary>
  Private Sub moAccounts_OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)
    For Each loOrder As APIPlus.Order In e.UpdateList
      Dim loDepth As APIPlus.MarketDepth = loOrder.Market.GetDepth
      If GlobalCore.Host.IsConnected AndAlso Not e.UpdateList.Historical AndAlso loOrder.Status = OrderStatus.Rejected AndAlso InStr(UCase(loOrder.StatusDetail), UCase("Failed to send to any executing group login")) > 0 AndAlso loDepth.Mode = MarketMode.Normal Then
        ' Throttled to one suggestion per 3 seconds. If the last suggestion was at t=0 s, a
        ' matching rejection at t=2 s is ignored and one at t=4 s raises the event. Exit For
        ' limits each update list to one suggestion.
        If mdtSuggestedActivationOrder.AddSeconds(3) < HighResolutionDateTime.Now() Then
          mdtSuggestedActivationOrder = HighResolutionDateTime.Now
          RaiseEvent SuggestActivationOrder(loOrder.Market)
          Exit For
        End If
      End If
    Next loOrder
  End Sub
#End Region

#Region "Form Event Handlers"
  ''' <summary>
  ''' Maps each failure reason to a localized message and raises ForceQuit. OnssOnline is the
  ''' exception: it only reports the disconnection, and the application keeps running.
  ''' </summary>
  Private Sub moHost_LoginFailure(penReason As LoginResult)
    Trace.WriteLine("Core::moHost_LoginFailure penReason: " & penReason.ToString(), "Error")
    Dim lsMessage As String = ""
    Dim lblnQuit As Boolean = True
    Select Case penReason
      Case LoginResult.BadApp
        lsMessage = ResourceManager.GetResourceString(GetType(Core), "The current application is not valid.  Please call your system administrator.")
      Case LoginResult.BadLogin
        lsMessage = ResourceManager.GetResourceString(GetType(Core), "Login failed.  If this problem continues please call your system administrator.")
      Case LoginResult.FirmDisabled
        lsMessage = ResourceManager.GetResourceString(GetType(Core), "The current firm has been disabled from trading this application.  Please call your system administrator.")
      Case LoginResult.InvalidVersion
        lsMessage = ResourceManager.GetResourceString(GetType(Core), "Please download and install the latest version of the application.")
      Case LoginResult.UserDisabled
        lsMessage = ResourceManager.GetResourceString(GetType(Core), "The current user has been disabled from trading this application.  Please call your system administrator.")
      Case LoginResult.DoubleLogin
        lsMessage = ResourceManager.GetResourceString(GetType(Core), "You have logged in at another location. You may only be logged in to once at a time. If you have a Live and Simulator login, or a 3rd party application, then you can only login to these simultaneously from the same computer.")
      Case LoginResult.BadPasswordLockedOut
        lsMessage = ResourceManager.GetResourceString(GetType(Core), "You have been locked out because of too many failed login attempts. Please contact your administrator to have them reset your user.")
      Case LoginResult.OnssOnline
        lblnQuit = False
        RaiseEvent Notification("Disconnected from the server", False)
      Case Else
        lsMessage = ResourceManager.GetResourceString(GetType(Core), String.Format("You have been logged off: [{0}]", penReason.ToString()), True)
    End Select

    ' ForceQuit is raised only while Core is not disposed; an OnssOnline reason never reaches this
    ' point with lblnQuit True.
    If lblnQuit Then
      If Not mbDisposed Then
        RaiseEvent ForceQuit(lsMessage)
      End If
    End If
  End Sub

  Private Sub moHost_Notification(ByVal psText As String, pbImportant As Boolean, psExchangeID As String, psMarketID As String)
    HostNotification(psText, pbImportant, psExchangeID, psMarketID)
  End Sub

  Friend Sub HostNotification(ByVal psText As String, pbImportant As Boolean, psExchangeID As String, psMarketID As String)
    Trace.WriteLineIf(goSwitchTrace.TraceVerbose, "Core::moHost_Notification", mcsAppName)
    If Not mbDisposed Then
      ' Prefixed texts are routed to their own events with everything after the first colon. For
      ' example, "SPREADER: Leg filled" becomes " Leg filled", keeping the leading space. All
      ' other texts go to Notification unchanged.
      If psText.StartsWith("SPREADER:") Then
        RaiseEvent SpreaderNotification(psText.Substring(psText.IndexOf(":") + 1), pbImportant)
      ElseIf psText.StartsWith("Custom Strategies:") Then
        RaiseEvent CustomTrategiesNotification(psText.Substring(psText.IndexOf(":") + 1), pbImportant)
      Else
        RaiseEvent Notification(psText, pbImportant)
      End If
    End If
  End Sub

  Private Sub moHost_LoginSuccess()
    Trace.WriteLineIf(goSwitchTrace.TraceVerbose, "Core::moHost_Connected", mcsAppName)
    If Not mbDisposed Then
      RaiseEvent Notification("Connected to the server", False)
    End If
  End Sub

  ''' <summary>
  ''' Formats an RFQ as "RFQ &lt;description&gt;: &lt;side&gt; &lt;volume&gt;", for example "RFQ
  ''' &lt;description&gt;: Buy 5". Errors are traced and not passed back to the market-data source.
  ''' </summary>
  Private Sub moMarketData_MarketRFQ(ByVal poMarket As APIPlus.Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String, ByVal pdTime As System.DateTime)
    Try
      Dim lsBuySell As String = ""
      Dim lsVolume As String = ""
      ' An undefined side and a non-positive volume are left blank. With both blank the message is "RFQ
      ' desc:  ".
      If penBuySell <> BuySell.Undefined Then
        lsBuySell = penBuySell.ToString()
      End If
      If piVolume > 0 Then
        lsVolume = piVolume.ToString()
      End If
      Dim lsMessage As String = String.Format("RFQ {0}: {1} {2}", poMarket.Display.Description(), lsBuySell, lsVolume)

      If Not mbDisposed Then
        RaiseEvent Notification(lsMessage, False)
      End If
    Catch ex As Exception
      TraceException(TraceLevel.Error, ex)
    End Try
  End Sub

#End Region

End Class
