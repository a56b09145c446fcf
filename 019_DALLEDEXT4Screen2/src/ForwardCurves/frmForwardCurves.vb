Imports DALLEDEX.T4Controls.ForwardCurves
Imports DALLEDEX.T4Grid.Configuration

Namespace ForwardCurves
    ''' <summary>
    ''' The forward curves window: one contract's curve (grid, outright chart, spread chart) in a
    ''' ForwardCurveDisplay. The shared curve settings are saved with the window, the curve's own
    ''' settings in its "Curve" child element.
    ''' </summary>
    Public Class frmForwardCurves

        ''' <summary>
        ''' Name of the child element that holds the curve's own settings under the window's node.
        ''' SaveSettings creates it and LoadSettings finds it again with SelectSingleNode.
        ''' </summary>
        Private Const cstrCurve As String = "Curve"

        ''' <summary>
        ''' One context serves the window's settings save and restore and is also handed to the
        ''' display, so both use the same context.
        ''' </summary>
        Private ReadOnly moContext As New ConfigContext
        ''' <summary>
        ''' The shared curve settings are written straight onto the window's node by ConfigUtil, and
        ''' the display reaches them through a CurveLink.
        ''' </summary>
        Private ReadOnly moCurveSettings As New ForwardCurvesSettings
        ''' <summary>
        ''' Created only in OnLoad, once a contract is found. When there is none it stays Nothing,
        ''' and every use below checks for that.
        ''' </summary>
        Private WithEvents moDisplay As ForwardCurveDisplay

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.ForwardCurves, IcoResource.Chart)
            InitializeComponent()
            Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Forward Curves")
            CombineText = True
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            ' The display is created and added before LoadSettings so that the "Curve" element can
            ' reach it. InitializeOnLoad runs only after the settings have been applied.
            SuspendLayout()
            Try
                ' A window restored from the workspace finds its contract in its settings.
                Dim loContract As APIPlus.Contract = StartupParams.Contract
                ' A contract passed at startup wins. A restored window falls back to the
                ' ExchangeID and ContractID attributes that SaveSettings writes.
                If loContract Is Nothing AndAlso StartupParams.Settings IsNot Nothing Then
                    loContract = GlobalCore.Host.MarketData.GetContract(GetAttribute(StartupParams.Settings, "ExchangeID"), GetAttribute(StartupParams.Settings, "ContractID"))
                End If
                If loContract IsNot Nothing Then
                    moDisplay = New ForwardCurveDisplay(loContract, New CurveLink(moCurveSettings), moContext)
                    moDisplay.Dock = DockStyle.Fill
                    Controls.Add(moDisplay)
                    Me.CustomText = loContract.Display.Description(True)
                End If
                LoadSettings(StartupParams.Settings)
                If moDisplay IsNot Nothing Then moDisplay.InitializeOnLoad()
            Catch ex As Exception
                ' A failure is traced, and the window still resumes layout and reports itself
                ' loaded, with or without a display.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ResumeLayout(False)

            If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub

        Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            MyBase.SaveSettings(poNode, pblnMinimum)
            ' The base class saves first. A Nothing node ends the save before anything is written
            ' to it.
            If poNode Is Nothing Then Return
            ' The shared settings go onto poNode itself, not into the child element.
            ConfigUtil.SaveConfigSettings(moCurveSettings, poNode, pblnMinimum, True, moContext, True)
            If moDisplay IsNot Nothing Then
                ' These two attributes are the ones OnLoad reads back to find the contract again.
                SaveAttribute(poNode, "ExchangeID", moDisplay.Contract.ExchangeID)
                SaveAttribute(poNode, "ContractID", moDisplay.Contract.ContractID)
                Dim loCurve As System.Xml.XmlNode = poNode.OwnerDocument.CreateElement(cstrCurve)
                poNode.AppendChild(loCurve)
                moDisplay.SaveSettings(loCurve, pblnMinimum)
            End If
        End Sub

        Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
            MyBase.LoadSettings(poNode)
            ' A Nothing node, as for a new window, restores nothing beyond the base settings.
            If poNode Is Nothing Then Return
            Try
                ConfigUtil.RestoreConfigSettings(moCurveSettings, poNode, True, moContext)
                If moDisplay IsNot Nothing Then
                    Dim loCurve As System.Xml.XmlNode = poNode.SelectSingleNode(cstrCurve)
                    ' With no "Curve" element the display keeps its own defaults.
                    If loCurve IsNot Nothing Then moDisplay.LoadSettings(loCurve)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub moDisplay_CloseCurve(ByVal poDisplay As ForwardCurveDisplay) Handles moDisplay.CloseCurve
            ' The window holds a single curve, so closing that curve closes the window.
            Close()
        End Sub

    End Class
End Namespace
