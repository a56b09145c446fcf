Namespace QuoteBoard
    ''' <summary>
    ''' The quote board window: a QuoteBoardGrid filling the window. Markets handed over at start
    ''' ("Quote Board From …") go to the board's first tab.
    ''' </summary>
    Public Class frmQuoteBoard

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.QuoteBoard, IcoResource.FastBoard)
            InitializeComponent()
            Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Quote Board")
            CombineText = True
            qbGrid.Dock = DockStyle.Fill
        End Sub

        ''' <summary>
        ''' Settings are restored before the markets are added, and any exception is only traced, so
        ''' the layout still resumes and the form is still reported as loaded.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            SuspendLayout()
            Try
                LoadSettings(StartupParams.Settings)

                If StartupParams.Markets IsNot Nothing AndAlso StartupParams.Markets.Count > 0 Then
                    Dim loTabs As List(Of QuoteboardTabInfo) = qbGrid.GetTabListInfo()
                    ' With no tab on the board, the handed-over markets are dropped without
                    ' notice.
                    If loTabs.Count > 0 Then
                        For Each loMarket As APIPlus.Market In StartupParams.Markets
                            ' The tab's AddMarketToTab delegate is invoked with the tab itself as
                            ' its first argument, once per market, in list order.
                            loTabs(0).AddMarketToTab.Invoke(loTabs(0), loMarket)
                        Next
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ResumeLayout(False)

            ' The form is registered only when a GlobalCore exists.
            If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub

        Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            MyBase.SaveSettings(poNode, pblnMinimum)
            ' The base settings are always written; the grid's settings go into the same node
            ' after them, and only when there is a node.
            If poNode IsNot Nothing Then qbGrid.SaveSettings(poNode, pblnMinimum)
        End Sub

        Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
            MyBase.LoadSettings(poNode)
            Try
                qbGrid.LoadSettings(poNode)
                ' Accounts are applied after the grid's settings; a failure in the grid's load
                ' skips this step.
                qbGrid.ApplyAccountsConfig()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class
End Namespace
