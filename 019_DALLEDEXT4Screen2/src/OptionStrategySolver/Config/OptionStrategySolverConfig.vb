' Holds the solver window's user-adjustable settings: layout sizes, template behaviour, and which
' market and greek figures are shown. Each setting is a property backed by a private field, and
' each field's initial value matches its property's DefaultValue. PropertyConfig attributes give
' each property a caption, HTML help text and a custom group for the configuration framework to
' read through the IConfigurable members. FilterProperty and IsEnabled answer per-property
' questions by name. Persistence goes through ISettings: LoadSettings locates an
' OptionStrategySolverConfig element and passes it to ConfigUtil to restore the properties, and
' SaveSettings leaves exactly one such element holding the current values.
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.Globalization
Imports DALLEDEX.APIPlus

Namespace OptionStrategySolver.Config
    ''' <summary>
    ''' Every property setter stores its value as given, with no validation or change notification.
    ''' Any Integer is accepted for the sizes, including zero or negative values, and so is any enum
    ''' value, even one with no named member.
    ''' </summary>
    <DALLEDEX.T4Grid.Configuration.Configurable("Strategy Solver")> Public Class OptionStrategySolverConfig
        Implements IConfigurable
        Implements ISettings

        'Local config settings.

        Private mblnSellSideBiased As Boolean = False
        ''' <summary>
        ''' Each initializer equals the DefaultValue declared on its property. For example,
        ''' mintOrginalHeight starts at 110 and OrginalHeight declares DefaultValue(110), so a fresh
        ''' instance already reports every property at its declared default.
        ''' </summary>
        Private mblnStartVisible As Boolean = False
        Private mintOrginalHeight As Integer = 110
        Private mintOrginalWidth As Integer = 510
        Private mintOrginalSplitterDistance As Integer = 55
        Private mintOrginalPanel1MinSize As Integer = 55
        ''' <summary>
        ''' Vertical is member 1 of SolverLayout, which matches the string "1" in the Layout
        ''' property's DefaultValue.
        ''' </summary>
        Private menLayout As SolverLayout = SolverLayout.Vertical
        ''' <summary>
        ''' The current scope and the default scope are separate fields behind separate properties,
        ''' so setting one never changes the other.
        ''' </summary>
        Private menFuturesPriceCalculationScope As FuturesPriceCalculationScopeType = FuturesPriceCalculationScopeType.UseStrategyUnderlyingPrice
        Private menDefaultFuturesPriceCalculationScope As FuturesPriceCalculationScopeType = FuturesPriceCalculationScopeType.UseStrategyUnderlyingPrice
        ''' <summary>
        ''' StrategyTemplate1 is member 1 of DefaultStrategyTemplateButton, which matches the "1" in
        ''' AutoApplyTemplateButton's DefaultValue.
        ''' </summary>
        Private menAutoApplyTemplateButton As DefaultStrategyTemplateButton = DefaultStrategyTemplateButton.StrategyTemplate1
        Private mblnApplyABS As Boolean = False
        Private mblnShowTooltips As Boolean = True
        Private mblnClearAllConfirm As Boolean = True
        Private mblnShowBidAskPrice As Boolean = True
        Private mblnShowBidAskSize As Boolean = True
        Private mblnShowBidAskEdge As Boolean = False
        Private mblnShowLabels As Boolean = True
        Private mblnDisableConfirms As Boolean = False
        Private mblnShowShowDrCR As Boolean = True
        Private mblnShowStrategyDelta As Boolean = True
        Private mblnShowStrategyWeightedDelta As Boolean = False
        Private mblnShowStrategyVega As Boolean = False
        Private mblnShowStrategyVegaDollars As Boolean = True
        Private mblnShowStrategyOEV As Boolean = True
        Private mblnShowStrategyGamma As Boolean = True
        Private mblnShowStrategyOEG As Boolean = False
        Private mblnShowStrategyTheta As Boolean = False
        Private mblnShowStrategyThetaDollars As Boolean = True
        Private mblnShowStrategyOET As Boolean = False


        ''' <summary>
        ''' A new GUID string is generated for each instance, so two instances never share an
        ''' ObjectId. Nothing in this class restores it from saved settings.
        ''' </summary>
        Private msConfigID As String = System.Guid.NewGuid.ToString

        ''' <summary>
        ''' The members take the implicit values 0 (Horizontal) and 1 (Vertical). The Description
        ''' texts are the display names offered to component-model aware UIs.
        ''' </summary>
        Enum SolverLayout
            <Description("Side by side")> Horizontal
            <Description("Stacked")> Vertical
        End Enum

        ''' <summary>
        ''' Implicit values are Undefined = 0, StrategyTemplate1 = 1 and StrategyTemplate2 = 2.
        ''' Undefined is described as "(none)", which lets the auto-apply choice be switched off.
        ''' </summary>
        Enum DefaultStrategyTemplateButton
            <Description("(none)")> Undefined
            <Description("1st Strategy")> StrategyTemplate1
            <Description("2nd Strategy")> StrategyTemplate2
        End Enum

#Region "Splitter Distance "

        ''' <summary>
        ''' Gets or sets the original splitter distance
        ''' </summary>
        <PropertyConfig("Splitter", "Orginal splitter distance"), System.ComponentModel.DefaultValue(55)> Public Property OrginalSplitterDistance() As Integer
            Get
                Return mintOrginalSplitterDistance
            End Get
            Set(ByVal value As Integer)
                mintOrginalSplitterDistance = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the original minimum size of panel 1
        ''' </summary>
        <PropertyConfig("Panel 1 min size", "Panel 1 min size"), System.ComponentModel.DefaultValue(55)> Public Property OrginalPanel1MinSize() As Integer
            Get
                Return mintOrginalPanel1MinSize
            End Get
            Set(ByVal value As Integer)
                mintOrginalPanel1MinSize = value
            End Set
        End Property

#End Region

        ' Solver Layout
#Region "Default .. right left top bottom "

        ''' <summary>
        ''' Gets or sets Orginal Height
        ''' </summary>
        <PropertyConfig("Height", "Orginal height on solver"), System.ComponentModel.DefaultValue(110)> Public Property OrginalHeight() As Integer
            Get
                Return mintOrginalHeight
            End Get
            Set(ByVal value As Integer)
                mintOrginalHeight = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets Orginal Width
        ''' </summary>
        <PropertyConfig("Width", "Orginal width on solver"), System.ComponentModel.DefaultValue(510)> Public Property OrginalWidth() As Integer
            Get
                Return mintOrginalWidth
            End Get
            Set(ByVal value As Integer)
                mintOrginalWidth = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the solver is visible on startup
        ''' </summary>
        <PropertyConfig("StartVisible", "Solver visible on startup"), System.ComponentModel.DefaultValue(False)> Public Property StartVisible() As Boolean
            Get
                Return mblnStartVisible
            End Get
            Set(ByVal value As Boolean)
                mblnStartVisible = value
            End Set
        End Property

#End Region

#Region "Settings"

        ''' <summary>
        ''' Gets or sets SellSideBiased
        ''' </summary>
        <PropertyConfig("Sell Side Bias", "<h4> SELL SIDE BIAS </h4><hr><h5><u>Details:</u>By default templates are applied with a buy side bias.  Check this box if sell side bias is desired.</h5>.", CustomGroup:="Settings"), System.ComponentModel.DefaultValue(False)> Public Property SellSideBiased() As Boolean
            Get
                Return mblnSellSideBiased
            End Get
            Set(ByVal value As Boolean)
                mblnSellSideBiased = value
            End Set
        End Property

        ''' <summary>
        ''' DefaultValue(Type, String) converts its string through the enum's type converter, so "1"
        ''' becomes SolverLayout.Vertical. Reordering the enum members would silently change which
        ''' layout counts as the default.
        ''' </summary>
        <PropertyConfig("Layout", "<h4> SOLVER LAYOUT</h4><hr> <h5><u>Details:</u></h5>Choose the layout of the sovler window.", CustomGroup:="Settings"), System.ComponentModel.DefaultValue(GetType(SolverLayout), "1")> Public Property Layout() As SolverLayout
            Get
                Return menLayout
            End Get
            Set(ByVal value As SolverLayout)
                ' The comparison only skips a redundant store. Since the setter raises nothing,
                ' assigning an equal value behaves the same as assigning a new one.
                If value <> menLayout Then
                    menLayout = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets DefaultFuturesPriceScope
        ''' </summary>
        <PropertyConfig("Default Strategy Futures Price Scope", "<h4>DEFAULT STRATEGY FUTURES PRICE SCOPE</h4><hr> <h5><u>Details:</u></h5> Choose the deafult for the strategy.", CustomGroup:="Settings"), System.ComponentModel.DefaultValue(GetType(FuturesPriceCalculationScopeType), "3")> Public Property DefaultFuturesPriceScope() As FuturesPriceCalculationScopeType
            Get
                Return menDefaultFuturesPriceCalculationScope
            End Get
            Set(ByVal value As FuturesPriceCalculationScopeType)
                menDefaultFuturesPriceCalculationScope = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets FuturesPriceCalculationScope
        ''' </summary>
        <PropertyConfig("Strategy Futures Price Scope", "<h4> STRATEGY FUTURES PRICE CALCULATION SCOPE</h4><hr> <h5><u>Details:</u></h5> Choose how to control the underlying for the strategy.", CustomGroup:="Settings"), System.ComponentModel.DefaultValue(GetType(FuturesPriceCalculationScopeType), "3")> Public Property FuturesPriceCalculationScope() As FuturesPriceCalculationScopeType
            Get
                Return menFuturesPriceCalculationScope
            End Get
            Set(ByVal value As FuturesPriceCalculationScopeType)
                menFuturesPriceCalculationScope = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets AutoApplyTemplateButton
        ''' </summary>
        <PropertyConfig("Auto Apply Strategy", "<h4> AUTO APPLY STRATEGY TEMPLATE </h4><hr> <h5><u>Details:</u></h5> Choose which strategy button to auto apply when a new leg is added.", CustomGroup:="Settings"), System.ComponentModel.DefaultValue(GetType(DefaultStrategyTemplateButton), "1")> Public Property AutoApplyTemplateButton() As DefaultStrategyTemplateButton
            Get
                Return menAutoApplyTemplateButton
            End Get
            Set(ByVal value As DefaultStrategyTemplateButton)
                menAutoApplyTemplateButton = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets show the confirm windows
        ''' </summary>
        <PropertyConfig("Disable Confirms", "<h4>DISABLE CONFIRMS</h4><hr> <h5><u>Details:</u></h5> Disable all the confirmations.", CustomGroup:="Settings"), System.ComponentModel.DefaultValue(False)> Public Property DisableConfirms() As Boolean
            Get
                Return mblnDisableConfirms
            End Get
            Set(ByVal value As Boolean)
                mblnDisableConfirms = value
            End Set
        End Property

        ''' <summary>
        ''' The attribute sits on its own line with an implicit line continuation, but it applies to
        ''' ApplyABS exactly as the same-line attributes apply to the other properties.
        ''' </summary>
        <PropertyConfig("Apply ABS", "<h4> APPLY ABSOLUTE VALUE TO ALL RESULTS </h4><hr> <h5><u>Details:</u></h5> Show results in absolute value.", CustomGroup:="Settings"), System.ComponentModel.DefaultValue(False)>
        Public Property ApplyABS() As Boolean
            Get
                Return mblnApplyABS
            End Get
            Set(ByVal value As Boolean)
                mblnApplyABS = value
            End Set
        End Property

#End Region

#Region "Show Markets"
        ''' <summary>
        ''' Gets or sets Show BIDOFFER PRICE
        ''' </summary>
        <PropertyConfig("Price", "<h4>SHOW BID ASK PRICE</h4><hr> <h5><u>Details:</u></h5> Show the bid and offer price of the strategy.", CustomGroup:="Show Market"), DefaultValue(True)> Public Property ShowBidAskPrice() As Boolean
            Get
                Return mblnShowBidAskPrice
            End Get
            Set(ByVal value As Boolean)
                mblnShowBidAskPrice = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets Show BIDOFFER SIZE
        ''' </summary>
        <PropertyConfig("Size", "<h4>SHOW BID ASK SIZE</h4><hr> <h5><u>Details:</u></h5> Show the bid and offer size of the strategy.", CustomGroup:="Show Market"), DefaultValue(True)> Public Property ShowBidAskSize() As Boolean
            Get
                Return mblnShowBidAskSize
            End Get
            Set(ByVal value As Boolean)
                mblnShowBidAskSize = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets Show BIDOFFER Edge
        ''' </summary>
        <PropertyConfig("Edge", "<h4>SHOW BID ASK EDGE</h4><hr> <h5><u>Details:</u></h5> Show the bid and offer edge of the strategy.", CustomGroup:="Show Market"), DefaultValue(False)> Public Property ShowBidAskEdge() As Boolean
            Get
                Return mblnShowBidAskEdge
            End Get
            Set(ByVal value As Boolean)
                mblnShowBidAskEdge = value
            End Set
        End Property

#End Region

#Region "Show Greeks"


        ''' <summary>
        ''' Gets or sets Show Labels
        ''' </summary>
        <PropertyConfig("Labels", "<h4>SHOW LABELS</h4><hr> <h5><u>Details:</u></h5> Show the Dr (debit) or Cr (credit) in the results.", CustomGroup:="Show Greeks"), DefaultValue(True)> Public Property ShowLabels() As Boolean
            Get
                Return mblnShowLabels
            End Get
            Set(ByVal value As Boolean)
                mblnShowLabels = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets Show DR / CR in the total values of the strategy
        ''' </summary>
        <PropertyConfig("Debit / Credit", "<h4> SHOW DEBIT / CREDIT</h4><hr> <h5><u>Details:</u></h5> Show the Dr (debit) or Cr (credit) in the results.", CustomGroup:="Show Greeks"), DefaultValue(True)> Public Property ShowDrCR() As Boolean
            Get
                Return mblnShowShowDrCR
            End Get
            Set(ByVal value As Boolean)
                mblnShowShowDrCR = value
            End Set
        End Property

        ''' <summary>
        ''' Each greek has its own flag, so related pairs can be on together or both off. With the
        ''' defaults, Vega is off while Vega Dollars is on, and Theta is off while Theta Dollars is
        ''' on.
        ''' </summary>
        <PropertyConfig("Delta", "<h4> SHOW DELTA </h4><hr> <h5><u>Details:</u></h5> Show the delta the results.", CustomGroup:="Show Greeks"), DefaultValue(True)> Public Property ShowStrategyDelta() As Boolean
            Get
                Return mblnShowStrategyDelta
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyDelta = value
            End Set
        End Property

        <PropertyConfig("Weighted Delta", "<h4> SHOW WEIGHTED DELTA </h4><hr> <h5><u>Details:</u></h5> Show the weighted delta the results.", CustomGroup:="Show Greeks"), DefaultValue(False)> Public Property ShowStrategyWeightedDelta() As Boolean
            Get
                Return mblnShowStrategyWeightedDelta
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyWeightedDelta = value
            End Set
        End Property

        <PropertyConfig("Vega", "<h4> SHOW VEGA </h4><hr> <h5><u>Details:</u></h5> Show the vega the results.", CustomGroup:="Show Greeks"), DefaultValue(False)> Public Property ShowStrategyVega() As Boolean
            Get
                Return mblnShowStrategyVega
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyVega = value
            End Set
        End Property

        ''' <summary>
        ''' Vega Dollars defaults to True while plain Vega defaults to False, so a fresh
        ''' configuration shows only the dollar form of vega.
        ''' </summary>
        <PropertyConfig("Vega Dollars", "<h4> SHOW VEGA IN DOLLARS </h4><hr> <h5><u>Details:</u></h5> Show the vega in dollars the results.", CustomGroup:="Show Greeks"), DefaultValue(True)> Public Property ShowStrategyVegaDollars() As Boolean
            Get
                Return mblnShowStrategyVegaDollars
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyVegaDollars = value
            End Set
        End Property

        <PropertyConfig("OEV", "<h4> SHOW OEV </h4><hr> <h5><u>Details:</u></h5> Show the OEV the results.", CustomGroup:="Show Greeks"), DefaultValue(True)> Public Property ShowStrategyOEV() As Boolean
            Get
                Return mblnShowStrategyOEV
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyOEV = value
            End Set
        End Property

        <PropertyConfig("Gamma", "<h4> SHOW GAMMA </h4><hr> <h5><u>Details:</u></h5> Show the gamma the results.", CustomGroup:="Show Greeks"), DefaultValue(True)> Public Property ShowStrategyGamma() As Boolean
            Get
                Return mblnShowStrategyGamma
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyGamma = value
            End Set
        End Property

        <PropertyConfig("OEG", "<h4> SHOW OEG </h4><hr> <h5><u>Details:</u></h5> Show the OEG the results.", CustomGroup:="Show Greeks"), DefaultValue(False)> Public Property ShowStrategyOEG() As Boolean
            Get
                Return mblnShowStrategyOEG
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyOEG = value
            End Set
        End Property

        ''' <summary>
        ''' Theta and Theta Dollars follow the same pattern as the vega pair: theta defaults off and
        ''' theta dollars defaults on.
        ''' </summary>
        <PropertyConfig("Theta", "<h4> SHOW THETA </h4><hr> <h5><u>Details:</u></h5> Show the theta the results.", CustomGroup:="Show Greeks"), DefaultValue(False)> Public Property ShowStrategyTheta() As Boolean
            Get
                Return mblnShowStrategyTheta
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyTheta = value
            End Set
        End Property

        <PropertyConfig("Theta Dollars", "<h4> SHOW THETA IN DOLLARS </h4><hr> <h5><u>Details:</u></h5> Show the theta in dollars the results.", CustomGroup:="Show Greeks"), DefaultValue(True)> Public Property ShowStrategyThetaDollars() As Boolean
            Get
                Return mblnShowStrategyThetaDollars
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyThetaDollars = value
            End Set
        End Property

        <PropertyConfig("OET", "<h4> SHOW OET </h4><hr> <h5><u>Details:</u></h5> Show the OET the results.", CustomGroup:="Show Greeks"), DefaultValue(False)> Public Property ShowStrategyOET() As Boolean
            Get
                Return mblnShowStrategyOET
            End Get
            Set(ByVal value As Boolean)
                mblnShowStrategyOET = value
            End Set
        End Property


#End Region

        ''' <summary>
        ''' Category returns the same text as ObjectName.
        ''' </summary>
        Public ReadOnly Property Category() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
            Get
                ' Category and ObjectName are both the constant "Main", so every instance reports
                ' the same category and name. Only ObjectId tells instances apart.
                Return "Main"
            End Get
        End Property

        ''' <summary>
        ''' Names are matched exactly against the listed strings. True comes back for StartVisible
        ''' and the four size properties, and every other name gets False, including all properties
        ''' in the Settings, Show Market and Show Greeks groups. The calling framework decides what
        ''' True means.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
            Select Case propertyname
                ' "FuturesFeedType" is listed alongside the size names, although this class
                ' declares no property by that name.
                Case "FuturesFeedType", "StartVisible", "OrginalHeight", "OrginalWidth", "OrginalSplitterDistance", "OrginalPanel1MinSize"
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Every property name gets True, so no property's enabled state depends on another setting
        ''' here.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
            Return True
        End Function

        ''' <summary>
        ''' Gets a unique object ID
        ''' </summary>
        <Browsable(False)> Public ReadOnly Property ObjectId() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        ''' <summary>
        ''' Gets the name of this object (for display in UIs)
        ''' </summary>
        <Browsable(False)> Public ReadOnly Property ObjectName() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
            Get
                Return "Main"
            End Get
        End Property

        ''' <summary>
        ''' Restore solver configuration settings
        ''' </summary>
        ''' <param name="poNode">XmlNode to restore from</param>
        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            ' Any exception from the XPath query or from ConfigUtil is traced and swallowed. The
            ' caller cannot tell a failed load from a successful one, and the instance keeps
            ' whatever values it holds at that point.
            Try
                ' A missing node is not an error. The method returns without touching any field,
                ' so the current values, initially the declared defaults, stay in place.
                If Not poNode Is Nothing Then

                    ' descendant-or-self lets the caller pass either the solver element itself or
                    ' any ancestor of it. SelectSingleNode returns the first match in document
                    ' order, so with nested or repeated elements only the first is read.
                    Dim loNode As XmlNode = poNode.SelectSingleNode("descendant-or-self::OptionStrategySolverConfig")
                    If (Not loNode Is Nothing) Then
                        ' If no matching element exists, nothing is restored.
                        ConfigUtil.RestoreConfigSettings(Me, loNode, False, ConfigContext.Default)
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Saves solver configuration settings
        ''' </summary>
        ''' <param name="poNode">XmlNode to save to</param>
        ''' <param name="pblnMinimum">save only minimum/essential settings</param>
        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
            ' As in LoadSettings, failures are traced and not rethrown. A failure after some nodes
            ' have been removed can leave the XML without a solver element.
            Try
                If Not poNode Is Nothing Then
                    ' Collects poNode itself, if it is a solver element, and every solver element
                    ' beneath it. This lets the save leave a single up-to-date copy instead of
                    ' stacking a new element next to old ones.
                    Dim loNodeList As XmlNodeList = poNode.SelectNodes("descendant-or-self::OptionStrategySolverConfig")
                    Dim loNode As XmlNode

                    Dim lblnSelf As Boolean = False
                    ' Every match other than poNode is detached from its parent. For example, if
                    ' poNode is a settings root with two older OptionStrategySolverConfig
                    ' children, both are removed before the new element is built.
                    For Each loNode In loNodeList
                        ' Reference comparison detects when the caller passed the solver element
                        ' itself, which must be reused rather than removed.
                        If loNode Is poNode Then
                            lblnSelf = True
                        Else
                            loNode.ParentNode.RemoveChild(loNode)
                        End If
                    Next

                    ' When poNode is itself the solver element, its content is replaced in place.
                    If lblnSelf Then
                        ' RemoveAll on an element clears both its child nodes and its attributes,
                        ' so ConfigUtil writes into an empty element and no stale values survive.
                        poNode.RemoveAll()
                        ConfigUtil.SaveConfigSettings(Me, poNode, False, False, ConfigContext.Default, True)
                        ' Returning here skips creating a second element, which would otherwise
                        ' nest a solver element inside the solver element.
                        Return
                    End If

                    ' The new element is created through the owning document, so poNode has to
                    ' belong to a document for this call to succeed.
                    loNode = poNode.OwnerDocument.CreateElement("OptionStrategySolverConfig")
                    ConfigUtil.SaveConfigSettings(Me, loNode, False, False, ConfigContext.Default, True)

                    ' If the helper reports the element empty, nothing is appended, so the parent
                    ' does not receive a bare solver element. Any older elements removed above
                    ' stay removed.
                    If Not IsEmptyXMLElement(loNode) Then
                        poNode.AppendChild(loNode)
                    End If

                End If
            Catch ex As Exception
                ' The exception is traced with empty extra text, so only the exception itself
                ' identifies where the save failed.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class
End Namespace
