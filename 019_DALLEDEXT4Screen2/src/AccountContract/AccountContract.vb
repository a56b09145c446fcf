' Shows one account's positions in one contract as a grid, with a row for each expiry month and a
' final Total row. Init or LoadSettings picks the contract and account. InitPositions then clears
' the grid and calls LoadPositions, which walks the account's positions, splits spread positions
' into their legs and adds the counts into Month accumulators in moMonths through UpdateMonth.
' DisplayMonths turns those accumulators into grid rows, adds the total and drops rows whose month
' no longer exists. Account events reload the data, and SaveSettings/LoadSettings persist the
' layout, the contract and any explicitly chosen account.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Analytics
Imports DALLEDEX.T4Screen2.Panels.QuickTrade.LimitOrderLite


Namespace AccountContract
    Public Class AccountContract
        Inherits ctlCoreBase
        Implements ISettings

        ''' <summary>
        ''' Raised by InitPositions and LoadSettings with a title built from the contract
        ''' description, the account number and resource strings; how it is shown is left to whoever
        ''' handles it.
        ''' </summary>
        Public Event ViewDescription(ByVal pstrDescription As String)

        Private mstrDefColumnOrder As String
        Private mstrDefColumnWidths As String
        Private mintTotalTradedVolume As Integer

        ''' <summary>
        ''' Default gridline colour; only the GridCellBorder setter pushes a new value onto the
        ''' grid.
        ''' </summary>
        Private moGridCellBorder As System.Drawing.Color = System.Drawing.SystemColors.Control

        ''' <summary>
        ''' Contract whose months are listed; while it is Nothing, LoadPositions skips the position
        ''' loop and the grid shows just a zero Total row.
        ''' </summary>
        Private moContract As Contract
        ''' <summary>
        ''' Declared WithEvents so the AccountComplete and PositionUpdate handlers follow whichever
        ''' account object is currently assigned here.
        ''' </summary>
        Private WithEvents moAccount As Account
        ''' <summary>
        ''' Month accumulators keyed by Month.Key; cleared and rebuilt on every LoadPositions call,
        ''' so they never carry counts from an earlier pass.
        ''' </summary>
        Private moMonths As New HashArrayList
        ''' <summary>
        ''' True when the account was chosen explicitly (Init argument or saved AccountID); False
        ''' means the view follows GlobalCore.Account, which InitPositions reapplies on every call.
        ''' </summary>
        Private mblnLocalAccount As Boolean

        ''' <summary>
        ''' Guards LoadPositions so the clear-accumulate-display sequence over moMonths runs as one
        ''' unit.
        ''' </summary>
        Private ReadOnly moSyncCtl As New SyncController("AccountContract")

        ''' <summary>
        ''' Display options saved and restored through ConfigUtil and edited in the properties popup
        ''' opened from tsbProperties.
        ''' </summary>
        Private moDisplayConfig As Properties.Config.DisplayConfig = New Properties.Config.DisplayConfig(Me)
        Private moColumnConfig As New DALLEDEX.T4Screen2.AccountContract.Config.ColumnConfig

        ''' <summary>
        ''' Sets up grid styles, toolbar and columns while layout is suspended; any failure is
        ''' traced rather than thrown, so the control is still created. No contract or account
        ''' exists yet, and Init or LoadSettings must supply them before data appears.
        ''' </summary>
        Public Sub New()

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            Me.SuspendLayout()

            ' Add any initialization after the InitializeComponent() call
            Try

                InitGrid()
                InitTools()

                CreateColumns()
                tsbProperties.ImageResource = PngResource.Properties

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Me.ResumeLayout(False)
        End Sub

        ''' <summary>
        ''' Set up our default grid styles
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InitGrid()
            ' Failures here are traced and swallowed, leaving the grid with whatever styles were
            ' applied before the error.
            Try

                With pgAC
                    .AsyncMode = DALLEDEX.T4Grid.AsyncMode.Disabled
                    .SelectionMode = DALLEDEX.T4Grid.SelectionMode.One
                    ' Rows are looked up by the Key column, which holds Month.Key values and
                    ' "99999999" for the Total row.
                    .SetFindDataIndex(ACColDataIndex.Key)

                    ' Xor flips only the ForeColor bit of the selected-row flags and leaves the
                    ' other flags as they were.
                    .DefaultGridStyles.SelectedRow.StyleFlags = .DefaultGridStyles.SelectedRow.StyleFlags Xor StyleFlags.ForeColor
                    .DefaultGridStyles.SelectedRow.BackColor = System.Drawing.Color.LightGray
                    .AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.Proportional
                    .DefaultGridStyles.Grid.AllMargins = 2
                    .BestFitMaxRows = 10

                    .GroupMode = DALLEDEX.T4Grid.GroupMode.Disabled
                    .EditMode = DALLEDEX.T4Grid.EditMode.Default
                    .FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
                    .WrapRowFocus = True
                    ' Row order comes only from the Key sort set up in CreateColumns, not from
                    ' header clicks.
                    .AllowUserSorting = False

                    .UpdateStyle()
                End With

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Also called from the constructor, at which point moContract is still Nothing.
        ''' </summary>
        Public Sub InitTools()
            Try

                tsbProperties.ImageAlign = ContentAlignment.MiddleCenter
                tsbProperties.ImageResource = PngResource.Properties
                tsTools.Renderer = StandardRenderer.DefaultRenderer

                ' The flags are added together to choose which window types the split button
                ' offers; the contract passed is whatever moContract holds at call time.
                wsbNew.ShowWindowMenus(T4ClientWindow.Contract + T4ClientWindow.Chart + T4ClientWindow.AccountContract + T4ClientWindow.MarketHistory + T4ClientWindow.ForwardCurves, moContract, Nothing)
                wsbNew.DefaultWindowMenu = T4ClientWindow.Contract

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType)
            MyBase.OnCoreSettingsChanged(SettingType)

            ' Only display setting changes re-theme the tooltips; other setting types just reach
            ' the base class.
            If SettingType = DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.Display Then
                DALLEDEX.APIPlus.ThemeController.ApplyThemeToTip(ttTips)
            End If
        End Sub

        ''' <summary>
        ''' A non-null account pins the view to that account; Nothing makes it follow
        ''' GlobalCore.Account. Either way the grid is rebuilt right away.
        ''' </summary>
        Public Sub Init(ByVal poContract As Contract, ByVal poAccount As Account)

            If Not poAccount Is Nothing Then
                moAccount = poAccount
                mblnLocalAccount = True
            Else
                moAccount = GlobalCore.Account
                mblnLocalAccount = False
            End If

            moContract = poContract

            InitPositions()
        End Sub


        Private Sub InitPositions()

            ' A view with no explicit account, or whose account has gone to Nothing, falls back to
            ' the core account and becomes non-local.
            If mblnLocalAccount = False OrElse moAccount Is Nothing Then

                moAccount = GlobalCore.Account
                mblnLocalAccount = False

            End If

            ' Clearing first means DisplayMonths starts from an empty grid, so rows from a
            ' previous contract or account cannot survive.
            pgAC.ClearRows()
            LoadPositions()

            If Not moAccount Is Nothing AndAlso Not moContract Is Nothing Then
                Dim strDescription As String = ""
                Dim strFormat As String

                ' Options contracts get the extra "Options" word, so the format has one more
                ' placeholder than the outright case.
                If moContract.ContractType = ContractType.Options Then
                    strFormat = "{0} {1} - {2} - {3}"
                    strDescription = String.Format(strFormat, moContract.Display.Description(True), ResourceManager.GetResourceString(Me.GetType(), "Options"), moAccount.AccountNumber, ResourceManager.GetResourceString(Me.GetType(), "Account Contract"))
                Else
                    strFormat = "{0} - {1} - {2}"
                    strDescription = String.Format(strFormat, moContract.Display.Description(True), moAccount.AccountNumber, ResourceManager.GetResourceString(Me.GetType(), "Account Contract"))
                End If

                RaiseEvent ViewDescription(strDescription)
            End If

        End Sub

        Private Sub LoadPositions()

            ' Without an account nothing is drawn, not even the Total row.
            If moAccount Is Nothing Then Exit Sub

            moSyncCtl.EnterLock("AccountContract::LoadPositions")
            Try

                ' The accumulators are emptied each time because UpdateMonth only adds to them.
                moMonths.Clear()

                If Not moContract Is Nothing Then

                    Dim objPos As Position

                    For Each objPos In moAccount.Positions
                        ' Positions without data are ignored entirely and add nothing to any
                        ' month.
                        If objPos.HasData = False Then Continue For
                        ' A position counts when its market belongs to this contract, or when it
                        ' is a non-implied strategy on another contract that has a leg here.
                        If objPos.Market.Contract Is moContract OrElse CheckOtherContractSpread(objPos.Market) Then
                            If objPos.Market.StrategyType = StrategyType.None Then
                                ' Spreader positions are cast to SpreaderPosition and every leg's
                                ' own buys and sells are added unscaled, one month per leg,
                                ' whatever contract the leg is in.
                                If objPos.Market.ContractType = ContractType.Spreader AndAlso objPos.Market.Legs.Count > 0 Then
                                    Dim objLeg As MarketLeg
                                    For iIndex As Integer = 0 To objPos.Market.Legs.Count - 1
                                        objLeg = objPos.Market.Legs(iIndex)

                                        Dim objSpreaderPosItem As T4Spreader.Position.SpreaderPosition = CType(objPos, T4Spreader.Position.SpreaderPosition)

                                        UpdateMonth(objLeg.Market.ExpiryDate, objLeg.Market.LastTradingDate, objLeg.Market.ContractType, objLeg.Market.Details, objLeg.Market.Display.ShortDescription(False), objSpreaderPosItem.Legs(iIndex).Buys, objSpreaderPosItem.Legs(iIndex).Sells, objSpreaderPosItem.Legs(iIndex).DayBuys, objSpreaderPosItem.Legs(iIndex).DaySells)
                                    Next
                                Else
                                    ' Outright markets add the position's counts directly to their
                                    ' own month.
                                    UpdateMonth(objPos.Market.ExpiryDate, objPos.Market.LastTradingDate, objPos.Market.ContractType, objPos.Market.Details, objPos.Market.Display.ShortDescription(False), objPos.Buys, objPos.Sells, objPos.DayBuys, objPos.DaySells)
                                End If
                            Else
                                ' Strategy positions are split into legs unless the market lacks
                                ' implied orders while the ImpliedSpreadPositions setting is on;
                                ' demo accounts are always split.
                                If Not (Not objPos.Market.IsOrderTypeSupported(OrderType.Implied) AndAlso GlobalCore.Host.Settings.ImpliedSpreadPositions) OrElse objPos.Account.Mode = AccountMode.Demo Then
                                    Dim objLeg As MarketLeg
                                    For iIndex As Integer = 0 To objPos.Market.Legs.Count - 1
                                        objLeg = objPos.Market.Legs(iIndex)
                                        ' Only legs in this contract are added, so a
                                        ' cross-contract spread adds just its matching legs.
                                        If objLeg.Market.Contract Is moContract Then
                                            Dim intBuys As Integer
                                            Dim intSells As Integer
                                            Dim intDayBuys As Integer
                                            Dim intDaySells As Integer

                                            ' Leg volume scales the counts and its sign decides
                                            ' direction: with volume -2, a position of 3 buys and
                                            ' 1 sell adds 2 buys and 6 sells to the leg's month.
                                            If objLeg.Volume > 0 Then
                                                intBuys = objPos.Buys * Math.Abs(objLeg.Volume)
                                                intSells = objPos.Sells * Math.Abs(objLeg.Volume)
                                                intDayBuys = objPos.DayBuys * Math.Abs(objLeg.Volume)
                                                intDaySells = objPos.DaySells * Math.Abs(objLeg.Volume)
                                            Else
                                                intBuys = objPos.Sells * Math.Abs(objLeg.Volume)
                                                intSells = objPos.Buys * Math.Abs(objLeg.Volume)
                                                intDayBuys = objPos.DaySells * Math.Abs(objLeg.Volume)
                                                intDaySells = objPos.DayBuys * Math.Abs(objLeg.Volume)
                                            End If
                                            UpdateMonth(objLeg.Market.ExpiryDate, objLeg.Market.LastTradingDate, objLeg.Market.ContractType, objLeg.Market.Details, objLeg.Market.Display.ShortDescription(False), intBuys, intSells, intDayBuys, intDaySells)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next

                End If

                ' Called inside the lock so the grid is built from a fully accumulated moMonths.
                DisplayMonths()

            Catch ex As Exception
                Trace.WriteLine("AccountContract::LoadPositions Error: " & ex.ToString, "Error")
            Finally
                ' Finally releases the lock even when accumulation or display throws, so later
                ' calls are not blocked.
                moSyncCtl.ExitLock("AccountContract::LoadPositions")
            End Try
        End Sub

        Private Sub UpdateMonth(ByVal piExpiryDate As Integer, ByVal pdLastTradingDate As Date, ByVal penContractType As ContractType, ByVal psDetails As String, ByVal psMonthName As String, ByVal piAddBuys As Integer, ByVal piAddSells As Integer, ByVal piAddDayBuys As Integer, ByVal piAddDaySells As Integer)
            ' Months are identified by expiry, details and contract type, so two markets sharing
            ' all three merge into one row.
            Dim strKey As String = Month.Key(piExpiryDate, penContractType, psDetails)
            Dim objMonth As Month = moMonths(strKey)

            ' The first hit creates the Month with zero counts; later hits only add to it.
            If objMonth Is Nothing Then
                objMonth = New Month(piExpiryDate, pdLastTradingDate, penContractType, psDetails, psMonthName)
                moMonths.Add(objMonth, strKey)
            End If

            objMonth.UpdatePositions(piAddBuys, piAddSells, piAddDayBuys, piAddDaySells)
        End Sub

        ''' <summary>
        ''' Updates the grid in place: it collects the existing month rows, feeds every accumulator
        ''' through AddRow, appends the Total row, then removes rows whose key no longer has an
        ''' accumulator.
        ''' </summary>
        Private Sub DisplayMonths()
            Try
                pgAC.SuspendLayout()

                Dim intBuys As Integer = 0
                Dim intSells As Integer = 0
                Dim intDayBuys As Integer = 0
                Dim intDaySells As Integer = 0

                ' Maps key to row for every current month row; whatever is left after the loop
                ' below is stale.
                Dim objCurrent As New Hashtable
                Dim objGridRow As GridRow
                For Each objGridRow In pgAC.Rows
                    ' The Total row is left out so it is never queued for removal.
                    If CInt(objGridRow(ACColDataIndex.ExpiryDate)) = 99999999 Then Continue For
                    objCurrent.Add(CStr(objGridRow(ACColDataIndex.Key)), objGridRow)
                Next

                Dim objItem As Month
                For Each objItem In moMonths
                    ' Removing a key that is absent leaves the Hashtable unchanged.
                    objCurrent.Remove(objItem.Key)
                    AddRow(objItem.Key, objItem.ExpiryDate, objItem.LastTradingDate, objItem.MonthName, objItem.Net, objItem.Buys, objItem.Sells, objItem.DayNet, objItem.DayBuys, objItem.DaySells)
                    ' Totals add every accumulator, including any with expiry 0 that AddRow does
                    ' not display.
                    intBuys += objItem.Buys
                    intSells += objItem.Sells
                    intDayBuys += objItem.DayBuys
                    intDaySells += objItem.DaySells
                Next

                ' Net is buys minus sells over all months: 5 buys and 8 sells give -3.
                Dim intNet As Integer = intBuys - intSells
                Dim intDayNet As Integer = intDayBuys - intDaySells

                ' Sentinel expiry 99999999 and key "99999999" mark the Total row; the default Date
                ' passed has zero ticks, so its last trading date shows blank.
                AddRow("99999999", 99999999, Nothing, "Total", intNet, intBuys, intSells, intDayNet, intDayBuys, intDaySells)

                ' Rows still in the table had no matching accumulator this pass and are dropped.
                For Each objGridRow In objCurrent.Values
                    pgAC.RemoveRow(objGridRow, False)
                Next

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                pgAC.ResumeLayout()
            End Try
        End Sub


        ''' <summary>
        ''' Writes one grid row; the array order must follow ACColDataIndex, because each value
        ''' lands in the column with that data index.
        ''' </summary>
        Private Sub AddRow(ByVal psKey As String, ByVal piExpiryDate As Integer, ByVal pdLastTradingDate As Date, ByVal psMonthName As String, ByVal piNet As Integer, ByVal piBuys As Integer, ByVal piSells As Integer, ByVal piDayNet As Integer, ByVal piDayBuys As Integer, ByVal piDaySells As Integer)
            ' An expiry of 0 produces no row.
            If piExpiryDate = 0 Then Exit Sub
            Dim strLong As String = ""
            Dim strShort As String = ""
            ' Signed format: 5 gives "+5", -3 gives "-3", 0 gives "0".
            Dim strNet As String = String.Format("{0:+0;-0;0}", piNet)
            Dim strDayNet As String = String.Format("{0:+0;-0;0}", piDayNet)

            ' Only one of Long and Short is filled: net 4 puts "4" in Long, net -4 puts "-4" in
            ' Short, and net 0 leaves both blank.
            If piNet > 0 Then
                strLong = piNet
            ElseIf piNet < 0 Then
                strShort = piNet
            End If
            Dim poValues() As Object = {piExpiryDate, pdLastTradingDate, strLong, psMonthName, strShort, CStr(piBuys), CStr(piSells), strNet, psKey, CStr(piDayBuys), CStr(piDaySells), strDayNet}
            pgAC.AddRow(poValues)
        End Sub

        ''' <summary>
        ''' True only for a strategy market without implied-order support that has at least one leg
        ''' in moContract; outright markets always give False.
        ''' </summary>
        Private Function CheckOtherContractSpread(ByVal poMarket As Market) As Boolean
            CheckOtherContractSpread = False
            If poMarket.StrategyType = StrategyType.None Then Exit Function

            ' Implied-capable strategies are not matched here, so their positions reach this view
            ' only when the market itself belongs to this contract.
            If poMarket.IsOrderTypeSupported(OrderType.Implied) = False Then
                For iIndex As Integer = 0 To poMarket.Legs.Count - 1
                    Dim objLeg As MarketLeg = poMarket.Legs(iIndex)
                    If objLeg.Market.Contract Is moContract Then
                        CheckOtherContractSpread = True
                        Exit Function
                    End If
                Next

            End If
        End Function

#Region "Properties"

        ' Gets/sets the color used for grid outline
        Public Property GridCellBorder() As System.Drawing.Color
            Get

                Return moGridCellBorder
            End Get
            Set(ByVal patColor As System.Drawing.Color)

                moGridCellBorder = patColor
                ' The new colour is applied to the grid immediately, not on the next redraw.
                pgAC.GridlineColor = moGridCellBorder
            End Set
        End Property

        ''' <summary>
        ''' Returns an empty string when no contract is set; SaveSettings writes this value as an
        ''' attribute.
        ''' </summary>
        Public ReadOnly Property ExchangeID() As String
            Get
                If Not moContract Is Nothing Then Return moContract.ExchangeID
                Return ""
            End Get
        End Property

        Public ReadOnly Property ContractID() As String
            Get
                If Not moContract Is Nothing Then Return moContract.ContractID
                Return ""
            End Get
        End Property

        Public ReadOnly Property AccountID() As String
            Get
                If Not moAccount Is Nothing Then Return moAccount.AccountID
                Return ""
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Core account changes rebuild the view; InitPositions moves only non-local views onto the
        ''' new core account.
        ''' </summary>
        Protected Overrides Sub OnCoreAccountChanged()
            GUIInvoke(Me, AddressOf InitPositions, Nothing, True)
        End Sub


#Region " Save/Load Settings "

        ''' <summary>
        ''' The AccountID attribute is written only for a local account, so views that follow the
        ''' core account keep doing so after a reload.
        ''' </summary>
        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            pgAC.SaveSettings(poNode, False)
            ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode, False, False, ConfigContext.Default, True)
            wsbNew.SaveSettings(poNode, False)
            SaveAttribute(poNode, "ExchangeID", Me.ExchangeID)
            SaveAttribute(poNode, "ContractID", Me.ContractID)
            If mblnLocalAccount Then SaveAttribute(poNode, "AccountID", AccountID)

        End Sub

        ''' <summary>
        ''' Grid, display and toolbar settings come first and the layout is chosen, then the account
        ''' and contract are resolved from their saved attributes.
        ''' </summary>
        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
            pgAC.LoadSettings(poNode)
            ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, ConfigContext.Default)

            wsbNew.LoadSettings(poNode)

            SetView()

            ' An account ID that no longer resolves is ignored, and the view stays on its current
            ' account.
            Dim strAccountID As String = GetAttribute(poNode, "AccountID", "")
            If strAccountID <> "" Then
                Dim objAccount As Account = GlobalCore.Accounts.Item(strAccountID)
                If Not objAccount Is Nothing Then
                    moAccount = objAccount
                    mblnLocalAccount = True
                End If
            End If

            Dim strExchangeID As String = GetAttribute(poNode, "ExchangeID", "")
            Dim strContractID As String = GetAttribute(poNode, "ContractID", "")

            ' Without both IDs the contract is left unchanged and no reload is queued.
            If strExchangeID <> "" AndAlso strContractID <> "" Then
                moContract = GlobalCore.Host.MarketData.GetContract(strExchangeID, strContractID)

                If Not moContract Is Nothing Then
                    ' Rebuilds the grid only once the contract resolves.
                    GUIInvoke(Me, AddressOf InitPositions, Nothing, True)
                Else
                    ' An unknown contract disables the control and reports it as unavailable,
                    ' using the saved IDs since no contract object exists.
                    Me.Enabled = False
                    Dim strBase As String = ResourceManager.GetResourceString(Me.GetType(), "Account Contract")
                    Dim strUnavailable As String = ResourceManager.GetResourceString(Me.GetType(), "Is Unavailable")

                    If Not moContract Is Nothing Then
                        RaiseEvent ViewDescription(String.Format("{0} - {1} - {2}", moAccount.AccountNumber, strBase, strUnavailable))
                    Else
                        RaiseEvent ViewDescription(String.Format("{0} - {1} - {2} - {3} - {4}", strExchangeID, strContractID, If(moAccount Is Nothing, "", moAccount.AccountNumber), strBase, strUnavailable))
                    End If
                End If
            End If

        End Sub


#End Region

        ''' <summary>
        ''' The account reported as complete replaces the field, then the whole view is rebuilt.
        ''' </summary>
        Private Sub moAccount_AccountComplete(ByVal poAccount As Account) Handles moAccount.AccountComplete
            moAccount = poAccount
            GUIInvoke(Me, AddressOf InitPositions, Nothing, True)
        End Sub

        ''' <summary>
        ''' Ignores every update until a contract is set, and reloads only for positions that
        ''' LoadPositions would count.
        ''' </summary>
        Private Sub moAccount_PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position) Handles moAccount.PositionUpdate
            If moContract Is Nothing Then Exit Sub

            If poPosition.Market.Contract Is moContract OrElse CheckOtherContractSpread(poPosition.Market) Then
                ' Reloads every month rather than patching one row, since a single spread position
                ' can touch several months.
                GUIInvoke(Me, AddressOf LoadPositions, Nothing, False)
            End If
        End Sub

        ''' <summary>
        ''' Grid data indices for the columns; the values are the positions used in CreateColumns
        ''' and in the AddRow array, so all three must change together.
        ''' </summary>
        Public Enum ACColDataIndex
            ExpiryDate
            LastTradingDate
            [Long]
            Month
            [Short]
            Buys
            Sells
            Net
            Key
            DayBuys
            DaySells
            DayNet

        End Enum


        ''' <summary>
        ''' Running totals for one expiry month: the identity fields are fixed at construction and
        ''' the four counts only grow through UpdatePositions.
        ''' </summary>
        Private Class Month
            Public ReadOnly ExpiryDate As Integer
            Public ReadOnly LastTradingDate As Date
            Public ReadOnly ContractType As ContractType
            Public ReadOnly Details As String
            Public ReadOnly MonthName As String

            Private miBuys As Integer = 0
            Private miSells As Integer = 0
            Private miDayBuys As Integer = 0
            Private miDaySells As Integer = 0

            Public Sub New(ByVal piExpiryDate As Integer, ByVal pdLastTradingDate As Date, ByVal penContractType As ContractType, ByVal psDetails As String, ByVal psMonthName As String)
                ExpiryDate = piExpiryDate
                LastTradingDate = pdLastTradingDate
                MonthName = psMonthName
                ContractType = penContractType
                Details = psDetails
            End Sub

            ''' <summary>
            ''' Counts are added, never replaced, so the caller must start from a fresh Month each
            ''' pass, as LoadPositions does.
            ''' </summary>
            Public Sub UpdatePositions(ByVal piAddBuys As Integer, ByVal piAddSells As Integer, ByVal piAddDayBuys As Integer, ByVal piAddDaySells As Integer)
                miBuys += piAddBuys
                miSells += piAddSells
                miDayBuys += piAddDayBuys
                miDaySells += piAddDaySells
            End Sub

            Public ReadOnly Property Net() As Integer
                Get
                    Return miBuys - miSells
                End Get
            End Property

            Public ReadOnly Property Buys() As Integer
                Get
                    Return miBuys
                End Get
            End Property

            Public ReadOnly Property Sells() As Integer
                Get
                    Return miSells
                End Get
            End Property

            Public ReadOnly Property DayNet() As Integer
                Get
                    Return miDayBuys - miDaySells
                End Get
            End Property

            Public ReadOnly Property DayBuys() As Integer
                Get
                    Return miDayBuys
                End Get
            End Property

            Public ReadOnly Property DaySells() As Integer
                Get
                    Return miDaySells
                End Get
            End Property

            ''' <summary>
            ''' Builds the lookup key before a Month exists; it uses the same format as the instance
            ''' Key below so grid rows and accumulators match, e.g. "{expiry}_{details}_{type
            ''' number}".
            ''' </summary>
            Public Shared Function Key(ByVal piExpiryDate As Integer, ByVal penContractType As ContractType, ByVal psDetails As String) As String
                Return String.Format("{0}_{1}_{2}", piExpiryDate, psDetails, CInt(penContractType))
            End Function

            Public Function Key() As String
                Return String.Format("{0}_{1}_{2}", ExpiryDate, Details, CInt(ContractType))
            End Function
        End Class

#Region " Actions "
        ''' <summary>
        ''' Columns are added in the same order as ACColDataIndex; the Key column is given a forward
        ''' sort and registered as the layout's sorted column, so rows are ordered by key text.
        ''' </summary>
        Private Sub CreateColumns()
            Try
                With pgAC

                    Dim acolItem As PerfGridColumn
                    Dim aOrderIDCol As PerfGridColumn

                    Dim acolLong As PerfGridColumn
                    Dim acolShort As PerfGridColumn

                    acolItem = .AddColumn("AccountContract", ACColDataIndex.ExpiryDate.ToString, 0, ResourceManager.GetResourceString(Me.GetType(), "Expiry Date"), False, TextAlignment.GeneralCenter, FormatType.Custom, "", 60, False, False, "", Nothing, "")
                    .AddColumn("AccountContract", ACColDataIndex.LastTradingDate.ToString, 1, ResourceManager.GetResourceString(Me.GetType(), "Last Trading Date"), False, TextAlignment.GeneralCenter, FormatType.DateShort, "", 60, False, False, "", Nothing, "")

                    acolLong = .AddColumn("AccountContract", ACColDataIndex.Long.ToString, 2, ResourceManager.GetResourceString(Me.GetType(), "Long"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")
                    acolLong.Style.ForeColor = System.Drawing.Color.Blue
                    .AddColumn("AccountContract", ACColDataIndex.Month.ToString, 3, ResourceManager.GetResourceString(Me.GetType(), "Month"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")
                    acolShort = .AddColumn("AccountContract", ACColDataIndex.Short.ToString, 4, ResourceManager.GetResourceString(Me.GetType(), "Short"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")
                    acolShort.Style.ForeColor = System.Drawing.Color.Red
                    .AddColumn("AccountContract", ACColDataIndex.Buys.ToString, 5, ResourceManager.GetResourceString(Me.GetType(), "Buys"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")
                    .AddColumn("AccountContract", ACColDataIndex.Sells.ToString, 6, ResourceManager.GetResourceString(Me.GetType(), "Sells"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")

                    .AddColumn("AccountContract", ACColDataIndex.Net.ToString, 7, ResourceManager.GetResourceString(Me.GetType(), "Net"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")

                    aOrderIDCol = .AddColumn("AccountContract", ACColDataIndex.Key.ToString, 8, ResourceManager.GetResourceString(Me.GetType(), "Key"), False, TextAlignment.GeneralCenter, FormatType.Custom, "", 60, False, True, "", Nothing, "")
                    aOrderIDCol.SortDirection = SortDirection.Forward

                    .AddColumn("AccountContract", ACColDataIndex.DayBuys.ToString, 9, ResourceManager.GetResourceString(Me.GetType(), "Day Buys"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")
                    .AddColumn("AccountContract", ACColDataIndex.DaySells.ToString, 10, ResourceManager.GetResourceString(Me.GetType(), "Day Sells"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")


                    .AddColumn("AccountContract", ACColDataIndex.DayNet.ToString, 11, ResourceManager.GetResourceString(Me.GetType(), "Day Net"), True, TextAlignment.GeneralRight, FormatType.Custom, "", 60, False, False, "", Nothing, "")

                    ' The layout named "AccountContract" is the one SetView selects later.
                    Dim acolLayout As PerfGridLayout = .Item("AccountContract")

                    acolLayout.SortedColumns.Add(aOrderIDCol)
                End With
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Selects the saved layout and hands its columns to moColumnConfig; BeginUpdate and
        ''' EndUpdate in Finally pair up even if this throws.
        ''' </summary>
        Private Sub SetView()
            Me.SuspendLayout()
            pgAC.BeginUpdate()
            Try
                pgAC.SetGridLayout("AccountContract")
                ' Falls back to the "History" layout when "AccountContract" cannot be selected.
                If pgAC.SelectedGridLayout Is Nothing Then pgAC.SetGridLayout("History")
                moColumnConfig.SetLayoutColumns(pgAC.SelectedGridLayout.Columns)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                pgAC.EndUpdate()
                Me.ResumeLayout()
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Colours cells by column: buy-side columns take the theme's buy colour, sell-side columns
        ''' the sell colour, and the net columns a colour chosen from the sign of their value.
        ''' </summary>
        Private Sub pgAC_CustomDrawGridCell(ByVal sender As Object, ByVal e As CustomDrawGridCellEventArgs) Handles pgAC.CustomDrawGridCell

            Select Case e.Column.DataIndex
                Case ACColDataIndex.Net
                    ' Val reads the signed text back as a number: "+5" gives 5 and "-3" gives -3.
                    e.Style.ForeColor = GetPNZColor(Val(e.Row.Item(ACColDataIndex.Net)))
                Case ACColDataIndex.Buys
                    e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                Case ACColDataIndex.Sells
                    e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                Case ACColDataIndex.Long
                    e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                Case ACColDataIndex.Short
                    e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                Case ACColDataIndex.DayNet
                    e.Style.ForeColor = GetPNZColor(Val(e.Row.Item(ACColDataIndex.DayNet)))
                Case ACColDataIndex.DayBuys
                    e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                Case ACColDataIndex.DaySells
                    e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
            End Select


            If e.Column.DataIndex = ACColDataIndex.Net Then
                e.Style.ForeColor = GetPNZColor(Val(e.Row.Item(ACColDataIndex.Net)))
            End If


        End Sub

        ''' <summary>
        ''' Opens the properties popup under the button in screen coordinates, and only when the
        ''' control sits on a frmCore.
        ''' </summary>
        Private Sub tsbProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbProperties.Click
            Dim objFrm As frmCore = TryCast(Me.ParentForm, frmCore)
            If Not objFrm Is Nothing Then
                objFrm.DisplayProperties(tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Bounds.Size, pgAC, moDisplayConfig, moColumnConfig)
            End If
        End Sub

        ''' <summary>
        ''' Only the two date columns are reformatted; every other column keeps its default text.
        ''' </summary>
        Private Sub pgAC_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As T4Grid.CustomFormatTextEventArgs) Handles pgAC.CustomFormatCellDisplayText
            Try

                If e.Column.DataIndex = ACColDataIndex.ExpiryDate Then
                    ' The expiry is an integer whose digits hold year, month and day in that
                    ' order.
                    Dim iDate As Integer = DirectCast(e.Value, Integer)
                    If iDate <> 99999999 Then
                        ' Year is the value divided by 10000, month is the next two digits, and
                        ' day is the last two with a minimum of 1; a value ending in "00" shows
                        ' month and year only.
                        Dim objDate As Date = New Date(CInt(Int(iDate / 10000)), CInt(Int((iDate - Int(iDate / 10000) * 10000) / 100)), Math.Max(1, iDate Mod 100))
                        If iDate.ToString.EndsWith("00") Then
                            e.FormattedValue = String.Format("{0:MMM yyyy}", objDate)
                        Else
                            e.FormattedValue = String.Format("{0:d MMM yyyy}", objDate)
                        End If
                    Else
                        ' The Total row's sentinel expiry is shown blank.
                        e.FormattedValue = ""
                    End If
                ElseIf e.Column.DataIndex = ACColDataIndex.LastTradingDate Then
                    Dim dDate As Date = DirectCast(e.Value, Date)
                    ' Zero ticks is the default Date, which the Total row carries, so it is
                    ' blanked.
                    If dDate.Ticks = 0 Then
                        e.FormattedValue = ""
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


        ''' <summary>
        ''' Any mouse action repaints the whole grid.
        ''' </summary>
        Private Sub pgAC_MouseAction(ByVal poRow As T4Grid.GridRow, ByVal poCol As T4Grid.GridColumn, ByVal pblnMouseUp As Boolean, ByVal pMouseButton As System.Windows.Forms.MouseButtons, ByVal poHitInfo As T4Grid.HitInfo) Handles pgAC.MouseAction
            pgAC.Refresh()
        End Sub

        ''' <summary>
        ''' Opens the chosen window for this view's contract; the account and market IDs stay empty
        ''' when there is no account or no market in the event.
        ''' </summary>
        Private Sub wsbNew_WindowClick(ByVal sender As Object, ByVal e As WindowSplitButtonEventArgs) Handles wsbNew.WindowClick
            If moContract Is Nothing Then Exit Sub
            Dim strAccountID As String = ""
            Dim strMarketID As String = ""

            If Not moAccount Is Nothing Then strAccountID = moAccount.AccountID
            If Not e.Market Is Nothing Then strMarketID = e.Market.MarketID
            Select Case e.Window
                Case T4ClientWindow.Contract
                    GlobalCore.NewContractWindow(Nothing, moContract, strMarketID, strAccountID, Nothing, "")
                Case T4ClientWindow.Chart
                    GlobalCore.NewChartWindow(Nothing, moContract, strMarketID)
                Case T4ClientWindow.MarketHistory
                    GlobalCore.NewMarketHistoryWindow(Nothing, moContract, strMarketID)
                Case T4ClientWindow.AccountContract
                    If moAccount Is Nothing Then
                        GlobalCore.NewAccountContractWindow(Nothing, moContract, Nothing)
                    Else
                        GlobalCore.NewAccountContractWindow(Nothing, moContract, moAccount)
                    End If
                Case T4ClientWindow.SpreadMatrix
                    GlobalCore.NewSpreadMatrixWindow(Nothing, moContract, Nothing)
                Case T4ClientWindow.ForwardCurves
                    GlobalCore.NewForwardCurvesWindow(Nothing, moContract, Nothing)
            End Select
        End Sub

        ''' <summary>
        ''' Saves a copy of the hosting window only when it is a frmCore; otherwise nothing happens.
        ''' </summary>
        Public Sub SaveCopy()
            If TypeOf Me.ParentForm Is frmCore Then GlobalCore.Settings.SavedWindows.AddSaved(DirectCast(Me.ParentForm, frmCore), "", Nothing)
        End Sub

        ''' <summary>
        ''' Stores the hosting window as a quick default, again only for a frmCore parent.
        ''' </summary>
        Public Sub SetAsDefault()
            If TypeOf Me.ParentForm Is frmCore Then GlobalCore.Settings.SavedWindows.AddQuick(DirectCast(Me.ParentForm, frmCore), "")
        End Sub


    End Class

End Namespace
