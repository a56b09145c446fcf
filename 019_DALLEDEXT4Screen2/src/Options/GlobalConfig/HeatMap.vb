Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.APIPlus

Namespace Options.GlobalConfig
    ''' <summary>
    ''' The class serves two interfaces. IConfigurable members (Category, FilterProperty, IsEnabled,
    ''' ObjectId, ObjectName) describe the options, and ISettings members (LoadSettings,
    ''' SaveSettings) move the values to and from an OptionsGlobalHeatMap XML element.
    ''' </summary>
    <Configurable("Global Options Heat Map Configurations"), SharedSettingsChanged(SharedSettingsChangedCategory.OptionsGlobalHeatMap)>
    Public Class HeatMap
        Implements IConfigurable, ISettings


        ''' <summary>
        ''' This is the only Boolean here with an explicit initializer, and it only restates the
        ''' Boolean default of False that the other disable flags get implicitly and that
        ''' DefaultValue declares.
        ''' </summary>
        <PropertyConfig("Disable on Price", "<h4>DISABLE HEAT MAP ON BID AND OFFER PRICE</h4><hr> Disable the heat map on bid and offer price.   ", CustomGroup:="Heat Map on Bid & Offer"), DefaultValue(False)>
        <ThemeDefaultValue("", False)>
        <ThemeDefaultValue("Dark", False)>
        Public Property DisableHeapMapOnPrice As Boolean = False

        ''' <summary>
        ''' This and DisableHeapMapOnPrice are never read by FilterProperty in this class, so they
        ''' hide none of the price or edge options.
        ''' </summary>
        <PropertyConfig("Disable on Size", "<h4>DISABLE HEAT MAP ON BID AND OFFER SIZE</h4><hr> Disable the heat map on bid and offer size.  ", CustomGroup:="Heat Map on Bid & Offer"), DefaultValue(False)>
        <ThemeDefaultValue("", False)>
        <ThemeDefaultValue("Dark", False)>
        Public Property DisableHeapMapOnSize As Boolean

        <PropertyConfig("Disable on Edge", "<h4>DISABLE HEAT MAP ON EDGE</h4><hr> Disable the heat map on edge.  " + _
   "<h5><u>Details:</u></h5>  " + _
   "<ul></ul>" + _
   "Enable the heat map on edge.", CustomGroup:="Heat Map on Bid & Offer"), DefaultValue(False)>
        <ThemeDefaultValue("", False)>
        <ThemeDefaultValue("Dark", False)>
        Public Property DisableHeapMapOnEdge As Boolean

        ''' <summary>
        ''' The default is written as a string of key=value pairs that DefaultValue converts to
        ''' StyleBgFcFszFsty. The theme-specific entries differ in back and font colour, but each
        ''' keeps FontSize=8 and FontStyle=Bold.
        ''' </summary>
        <PropertyConfig("Bid Over Theoretical", "<h4>FORMAT WHEN BID OVER THEORETICAL PRICE</h4><hr> " +
                                 "Choose formats when bid is over theoretical price.  " +
                                 "<h5><u>Details:</u></h5>" +
                                 "<ul></ul>", CustomGroup:="Heat Map on Bid & Offer"),
            DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=DodgerBlue, FontColor=Yellow, FontSize=8, FontStyle=Bold")>
        <ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=#6060ff, FontColor=Yellow, FontSize=8, FontStyle=Bold")>
        <ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#366092, FontColor=#d8d8d8, FontSize=8, FontStyle=Bold")>
        Public Property HeatMapPriceBidOver As StyleBgFcFszFsty

        ''' <summary>
        ''' This mirrors HeatMapPriceBidOver with its own per-theme colours and the same size and
        ''' style, so the two price formats differ only in colour.
        ''' </summary>
        <PropertyConfig("Offered Under Theoretical", "<h4>FORMAT WHEN OFFERED UNDER THEORETICAL PRICE</h4><hr>  " +
                                 "Choose formats when offer is under theoretical price.  " +
                                 "<h5><u>Details:</u></h5><ul></ul>", CustomGroup:="Heat Map on Bid & Offer"),
            DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=PaleVioletRed, FontColor=Yellow, FontSize=8, FontStyle=Bold")>
        <ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=#ff6060, FontColor=Yellow, FontSize=8, FontStyle=Bold")>
        <ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#953734, FontColor=#d8d8d8, FontSize=8, FontStyle=Bold")>
        Public Property HeatMapPriceOfferUnder As StyleBgFcFszFsty

        ''' <summary>
        ''' FilterProperty reads this flag. When it is True, FilterProperty hides
        ''' DisableLastTradeFade, the Display Time and both aggressor formats.
        ''' </summary>
        <PropertyConfig("Disable on Last Trade", "<h4>DISABLE HEAT MAP TO LAST TRADE</h4><hr> " +
                                 "Disable the heat map on the last trade.", CustomGroup:="Heat Map on Last Trade"), DefaultValue(False)>
        <ThemeDefaultValue("", False)>
        <ThemeDefaultValue("Dark", False)>
        Public Property DisableHeapMapOnLastTrade As Boolean

        ''' <summary>
        ''' FilterProperty also reads this flag. It hides only
        ''' LastTradeConditionalFormattingDelayAmount and leaves the aggressor formats visible.
        ''' </summary>
        <PropertyConfig("Disable Fading", "<h4>DISABLE COLOR FADING ON LAST TRADE</h4><hr>  " +
                                "Disable the last trade color format fades into the orginal background color. " + _
                                "<h5><u>Configure:</u></h5> " + _
                                "<ul><li> Amount of Time: in Display Time (property is listed below this one)</li></ul>", CustomGroup:="Heat Map on Last Trade"), DefaultValue(False)>
        <ThemeDefaultValue("", False)>
        <ThemeDefaultValue("Dark", False)>
        Public Property DisableLastTradeFade As Boolean

        ''' <summary>
        ''' Seconds, never below 1, stepped by 0.5 and shown to one decimal, e.g. 3.0 then 3.5.
        ''' </summary>
        <PropertyConfig("Display Time", "<h4>SET FADING TIME OF LAST TRADE</h4><hr> " +
                                "The last trade display time in seconds.", CustomGroup:="Heat Map on Last Trade", CustomEditor:="CommitOnlyNumSpin", DisplayDecimals:=1, MinValue:=1, ValueIncrement:=0.5), DefaultValue(3.0)>
        <ThemeDefaultValue("", 3.0)>
        <ThemeDefaultValue("Dark", 3.0)>
        Public Property LastTradeConditionalFormattingDelayAmount As Double = 3

        ''' <summary>
        ''' The buyer and seller formats carry identical defaults for every theme listed, unlike the
        ''' price formats above.
        ''' </summary>
        <PropertyConfig("When Buyer Initiates", "<h4>FORMAT WHEN BUYER INITIATES THE TRADE</h4><hr>  " +
                                 "Choose formats when the buyer initiates the trade.", CustomGroup:="Heat Map on Last Trade"),
            DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Blue, FontColor=White, FontSize=8, FontStyle=Regular")>
        <ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Blue, FontColor=White, FontSize=8, FontStyle=Regular")>
        <ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=Blue, FontColor=White, FontSize=8, FontStyle=Regular")>
        Public Property LastTradeBuyerAggressor As StyleBgFcFszFsty

        ''' <summary>
        ''' This is hidden together with the buyer format, and by the same rule in FilterProperty.
        ''' </summary>
        <PropertyConfig("When Seller Initiates", "<h4>FORMAT WHEN SELLER INITIATES THE TRADE</h4><hr>  " +
                                                 "Choose formats when the seller initiates the trade.", CustomGroup:="Heat Map on Last Trade"),
            DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Crimson, FontColor=White, FontSize=8, FontStyle=Regular")>
        <ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Crimson, FontColor=White, FontSize=8, FontStyle=Regular")>
        <ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=Crimson, FontColor=White, FontSize=8, FontStyle=Regular")>
        Public Property LastTradeSellerAggressor As StyleBgFcFszFsty


        ''' <summary>
        ''' The same constant is returned by every instance, regardless of its property values.
        ''' </summary>
        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.Heat Map"
            End Get
        End Property

        ''' <summary>
        ''' Worked example: if DisableHeapMapOnLastTrade is False and DisableLastTradeFade is True,
        ''' "LastTradeBuyerAggressor" returns False and stays shown.
        ''' "LastTradeConditionalFormattingDelayAmount" returns True and is hidden.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            ' Any name not listed below, including the price and edge options, falls through to
            ' this False and is never hidden.
            Dim blnDisable As Boolean = False

            ' These names are matched as literal strings, so renaming any of these four properties
            ' silently stops them being hidden. Returning True hides a property: all last-trade
            ' options go when the last-trade heat map is disabled.
            If propertyname = "DisableLastTradeFade" Or propertyname = "LastTradeConditionalFormattingDelayAmount" Or propertyname = "LastTradeBuyerAggressor" Or propertyname = "LastTradeSellerAggressor" Then
                ' The two checks only ever set the flag to True and never reset it, so either
                ' condition alone is enough to hide the Display Time.
                If DisableHeapMapOnLastTrade Then blnDisable = True
            End If

            ' Display Time is also hidden when fading is off, so it shows only when both the
            ' last-trade heat map and fading are enabled.
            If propertyname = "LastTradeConditionalFormattingDelayAmount" Then
                If DisableLastTradeFade Then blnDisable = True
            End If
            ' The result depends on the current flag values, so it can change whenever a disable
            ' flag is toggled.
            Return blnDisable
        End Function

        ''' <summary>
        ''' Always True; hiding options is left entirely to FilterProperty.
        ''' </summary>
        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        ''' <summary>
        ''' A new GUID per instance, so ObjectId differs between instances and between runs.
        ''' </summary>
        Private msConfigID As String = System.Guid.NewGuid().ToString()
        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                ' This is fixed at construction, so repeated reads on one instance return the same
                ' value.
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                ' Differs from the XML element name OptionsGlobalHeatMap used when loading and
                ' saving.
                Return "GlobalOptionsHeatMap"
            End Get
        End Property

        ''' <summary>
        ''' The values are not written into Me but into the host's shared OptionsGlobalHeatMap
        ''' object. Calling this on any other instance leaves that instance's own properties
        ''' unchanged.
        ''' </summary>
        Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
            Try
                ' With the optional argument omitted (Nothing), the call does nothing and raises
                ' nothing.
                If poNode IsNot Nothing Then
                    ' descendant-or-self lets the caller pass either the OptionsGlobalHeatMap
                    ' element itself or any ancestor of it.
                    Dim loNode As XmlNode = poNode.SelectSingleNode("descendant-or-self::OptionsGlobalHeatMap")
                    ' Only the first match in document order is used, so any later
                    ' OptionsGlobalHeatMap elements are ignored.
                    If loNode IsNot Nothing Then
                        ' Values are restored into the shared host's OptionsGlobalHeatMap
                        ' instance; with no matching element nothing changes.
                        ConfigUtil.RestoreConfigSettings(SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap, loNode, False, ConfigContext.Default)
                    End If
                End If


            Catch ex As Exception
                ' Any exception is logged at error level and swallowed, so the caller cannot tell
                ' a failed load from a successful one.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            Try
                If poNode IsNot Nothing Then
                    Dim loNodeList As XmlNodeList
                    ' Because of descendant-or-self, the list also contains poNode itself when
                    ' poNode is an OptionsGlobalHeatMap element. The loop below therefore has to
                    ' skip it.
                    loNodeList = poNode.SelectNodes("descendant-or-self::OptionsGlobalHeatMap")


                    ' Every existing OptionsGlobalHeatMap element below the node is removed before the new one is
                    ' built, so repeated saves leave one element rather than piling up duplicates.
                    For Each loNode As XmlNode In loNodeList
                        ' poNode is kept rather than detached from its parent, because the branch
                        ' below rewrites it in place.
                        If loNode IsNot poNode Then loNode.ParentNode.RemoveChild(loNode)
                    Next

                    ' The heat map element itself is saved into in place.
                    If poNode.Name = "OptionsGlobalHeatMap" Then
                        ' RemoveAll drops both the old children and the old attributes. Values no
                        ' longer written by SaveConfigSettings therefore cannot linger from an
                        ' earlier save.
                        poNode.RemoveAll()
                        ConfigUtil.SaveConfigSettings(Me, poNode, False, False, ConfigContext.Default, True)
                        ' The early return stops a second OptionsGlobalHeatMap from being created
                        ' and appended inside the one just written.
                        Return
                    End If

                    Dim loNodeOptions As XmlNode
                    ' OwnerDocument is Nothing when poNode is an XmlDocument, so the caller is
                    ' expected to pass an element. Otherwise this line throws and the catch below
                    ' handles it.
                    loNodeOptions = poNode.OwnerDocument.CreateElement("OptionsGlobalHeatMap")
                    ' Unlike LoadSettings, the save reads from Me, not from the shared host
                    ' instance.
                    ConfigUtil.SaveConfigSettings(Me, loNodeOptions, False, False, ConfigContext.Default, True)

                    ' An element with nothing written into it is not appended, so the caller's
                    ' node gains no empty OptionsGlobalHeatMap.
                    If Not loNodeOptions.IsEmptyXMLElement() Then
                        ' The new element always becomes a direct last child of poNode, even if
                        ' the removed one sat deeper. For example, saving into
                        ' <Settings><Display><OptionsGlobalHeatMap/></Display></Settings> leaves
                        ' the new element under Settings. LoadSettings still finds it through
                        ' descendant-or-self.
                        poNode.AppendChild(loNodeOptions)
                    End If

                End If

            Catch ex As Exception
                ' As in LoadSettings, failures are only traced. If the exception is raised after
                ' the removal loop, the old elements may already be gone without a replacement
                ' being appended.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
    End Class
End Namespace
