' Holds one on/off flag per option strategy type and lets a configuration screen show them and the
' XML settings store keep them. Each flag starts True and is exposed as a property carrying a
' label, HTML help text and a group name for the configuration framework. The IConfigurable
' members answer False to every FilterProperty query and True to every IsEnabled query, and give a
' fixed category and name plus a per-instance id. SaveSettings replaces any earlier
' OptionSavedStrategyViewConfig element under the given node with a freshly filled one.
' LoadSettings finds that element and restores the flags from it, so a load reads back what a save
' wrote.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace OptionSavedStrategy.Config
    ''' <summary>
    ''' The class only stores and persists the flags; no member here reads them to decide what to
    ''' show, so anything that filters strategies has to query the Show properties itself.
    ''' </summary>
    <Configurable("Strategy Filter Configurations")>
    Public Class StrategyFilterConfig
        Implements IConfigurable
        Implements APIPlus.ISettings

        ''' <summary>
        ''' Every field starts True, so a new instance lets all 21 strategy types through. The
        ''' DefaultValue(True) attribute on each property only declares a default and does not set
        ''' the field, so if one of these initializers changes, the matching attribute must change
        ''' with it.
        ''' </summary>
        Private mblnShowCall As Boolean = True
        Private mblnShowCallSpread As Boolean = True
        Private mblnShowCallStupid As Boolean = True
        Private mblnShowCallTree As Boolean = True
        Private mblnShowCallFly As Boolean = True
        Private mblnShowCallCondor As Boolean = True
        Private mblnShowPut As Boolean = True
        Private mblnShowPutSpread As Boolean = True
        Private mblnShowPutStupid As Boolean = True
        Private mblnShowPutTree As Boolean = True
        Private mblnShowPutFly As Boolean = True
        Private mblnShowPutCondor As Boolean = True
        Private mblnShowRiskRev As Boolean = True
        Private mblnShowStraddle As Boolean = True
        Private mblnShowStrangle As Boolean = True
        Private mblnShowThreeWay As Boolean = True
        Private mblnShowStraddleSwap As Boolean = True
        Private mblnShowIronFly As Boolean = True
        Private mblnShowIronCondor As Boolean = True
        Private mblnShowBox As Boolean = True
        Private mblnShowCustom As Boolean = True
        ''' <summary>
        ''' A new GUID is generated for each instance and nothing in this class assigns it again.
        ''' Two instances loaded from the same XML therefore still report different ObjectId values.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid.ToString

        ''' <summary>
        ''' The string arguments give the label and the HTML help text shown for the flag.
        ''' CustomGroup sorts the flags into three groups: six under "Call Type", six under "Put
        ''' Type" and nine under "Other".
        ''' </summary>
        <PropertyConfig("Call Outright", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the call outright type strategies.",
                        CustomGroup:="Call Type")>
        <DefaultValue(True)>
        Public Property ShowCall() As Boolean

            Get
                Return mblnShowCall
            End Get
            Set(ByVal blnNewValue As Boolean)
                ' Setters store the value with no validation and raise no change event, so code
                ' that already read a flag sees the new value only when it reads the property
                ' again.
                mblnShowCall = blnNewValue
            End Set

        End Property

        <PropertyConfig("Call Spread", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the call spread type strategies.",
                        CustomGroup:="Call Type")>
        <DefaultValue(True)>
        Public Property ShowCallSpread() As Boolean

            Get
                Return mblnShowCallSpread
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowCallSpread = blnNewValue
            End Set

        End Property

        ''' <summary>
        ''' "Stupid" is kept as written in the label, the help text and the property name; renaming
        ''' the property may affect how stored settings are matched, since they are saved from this
        ''' object's properties.
        ''' </summary>
        <PropertyConfig("Call Stupid", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the call stupid type strategies.",
                        CustomGroup:="Call Type")>
        <DefaultValue(True)>
        Public Property ShowCallStupid() As Boolean

            Get
                Return mblnShowCallStupid
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowCallStupid = blnNewValue
            End Set

        End Property

        <PropertyConfig("Call Tree", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the call tree type strategies.",
                        CustomGroup:="Call Type")>
        <DefaultValue(True)>
        Public Property ShowCallTree() As Boolean

            Get
                Return mblnShowCallTree
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowCallTree = blnNewValue
            End Set

        End Property

        <PropertyConfig("Call Fly", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the call butterfly type strategies.",
                        CustomGroup:="Call Type")>
        <DefaultValue(True)>
        Public Property ShowCallFly() As Boolean

            Get
                Return mblnShowCallFly
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowCallFly = blnNewValue
            End Set

        End Property

        <PropertyConfig("Call Condor", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the call condor type strategies.",
                        CustomGroup:="Call Type")>
        <DefaultValue(True)>
        Public Property ShowCallCondor() As Boolean

            Get
                Return mblnShowCallCondor
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowCallCondor = blnNewValue
            End Set

        End Property

        ''' <summary>
        ''' The put flags follow the same pattern as the call flags, with one flag for each of the
        ''' six call types under "Put Type".
        ''' </summary>
        <PropertyConfig("Put Outright", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the put outright type strategies.",
                       CustomGroup:="Put Type")>
        <DefaultValue(True)>
        Public Property ShowPut() As Boolean

            Get
                Return mblnShowPut
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowPut = blnNewValue
            End Set

        End Property

        <PropertyConfig("Put Spread", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the put spread type strategies.",
                        CustomGroup:="Put Type")>
        <DefaultValue(True)>
        Public Property ShowPutSpread() As Boolean

            Get
                Return mblnShowPutSpread
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowPutSpread = blnNewValue
            End Set

        End Property

        <PropertyConfig("Put Stupid", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the put stupid type strategies.",
                        CustomGroup:="Put Type")>
        <DefaultValue(True)>
        Public Property ShowPutStupid() As Boolean

            Get
                Return mblnShowPutStupid
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowPutStupid = blnNewValue
            End Set

        End Property

        <PropertyConfig("Put Tree", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the Put tree type strategies.",
                        CustomGroup:="Put Type")>
        <DefaultValue(True)>
        Public Property ShowPutTree() As Boolean

            Get
                Return mblnShowPutTree
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowPutTree = blnNewValue
            End Set

        End Property

        <PropertyConfig("Put Fly", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the Put butterfly type strategies.",
                        CustomGroup:="Put Type")>
        <DefaultValue(True)>
        Public Property ShowPutFly() As Boolean

            Get
                Return mblnShowPutFly
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowPutFly = blnNewValue
            End Set

        End Property

        <PropertyConfig("Put Condor", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the Put condor type strategies.",
                        CustomGroup:="Put Type")>
        <DefaultValue(True)>
        Public Property ShowPutCondor() As Boolean

            Get
                Return mblnShowPutCondor
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowPutCondor = blnNewValue
            End Set

        End Property

        ''' <summary>
        ''' The remaining types share the "Other" group, which is the same text that ObjectName
        ''' returns, though the two are separate literals.
        ''' </summary>
        <PropertyConfig("Risk Reversal", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the risk reversal type strategies.",
                       CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowRiskRev() As Boolean

            Get
                Return mblnShowRiskRev
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowRiskRev = blnNewValue
            End Set

        End Property

        <PropertyConfig("Straddle", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the straddle type strategies.",
                      CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowStraddle() As Boolean

            Get
                Return mblnShowStraddle
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowStraddle = blnNewValue
            End Set

        End Property

        <PropertyConfig("Strangle", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the strangle type strategies.",
                      CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowStrangle() As Boolean

            Get
                Return mblnShowStrangle
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowStrangle = blnNewValue
            End Set

        End Property

        <PropertyConfig("Three Way", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the three way type strategies",
                      CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowThreeWay() As Boolean

            Get
                Return mblnShowThreeWay
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowThreeWay = blnNewValue
            End Set

        End Property

        <PropertyConfig("Straddle Swap", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the straddle swap type strategies.",
                      CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowStraddleSwap() As Boolean

            Get
                Return mblnShowStraddleSwap
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowStraddleSwap = blnNewValue
            End Set

        End Property

        <PropertyConfig("Iron Fly", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the iron fly type strategies.",
                      CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowIronFly() As Boolean

            Get
                Return mblnShowIronFly
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowIronFly = blnNewValue
            End Set

        End Property

        <PropertyConfig("Iron Condor", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the iron condor type strategies.",
                      CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowIronCondor() As Boolean

            Get
                Return mblnShowIronCondor
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowIronCondor = blnNewValue
            End Set

        End Property

        <PropertyConfig("Box", "<h4> SHOW STRATEGY TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the box type strategies.",
                      CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowBox() As Boolean

            Get
                Return mblnShowBox
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowBox = blnNewValue
            End Set

        End Property

        ''' <summary>
        ''' The help heading here reads "SHOW CUSTOM TYPE" rather than "SHOW STRATEGY TYPE", but the
        ''' flag behaves exactly like the others.
        ''' </summary>
        <PropertyConfig("Custom", "<h4> SHOW CUSTOM TYPE WHEN FILTERED </h4><hr> <h5><u>Details:</u></h5>When the filter is applied, show the custom type strategies.",
                      CustomGroup:="Other")>
        <DefaultValue(True)>
        Public Property ShowCustom() As Boolean

            Get
                Return mblnShowCustom
            End Get
            Set(ByVal blnNewValue As Boolean)
                mblnShowCustom = blnNewValue
            End Set

        End Property


#Region "IConfigurable implementation"
        ''' <summary>
        ''' Returns False for every name, including names that match no property, so the answer
        ''' never depends on the property asked about.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' Every property is reported enabled whatever the name; no flag is made conditional on the
        ''' value of another.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                ' A fixed category string that is the same for every instance.
                Return "Filter"
            End Get
        End Property

        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                ' Returns the per-instance GUID created when the object was constructed.
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                ' A fixed name for every instance, so instances can be told apart only by
                ' ObjectId.
                Return "Other"
            End Get
        End Property

#End Region

#Region "ISettings Implementation"
        Public Sub LoadSettings(Optional ByVal poNode As Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings

            Try

                ' With no node, loading does nothing and every flag keeps its current value, True
                ' on a fresh instance.
                If Not poNode Is Nothing Then
                    ' descendant-or-self lets the caller pass the element itself or any ancestor
                    ' of it. SelectSingleNode takes the first match in document order, so if
                    ' poNode is a view root with the element two levels down, that element is
                    ' still found.
                    Dim oNode As Xml.XmlNode = poNode.SelectSingleNode("descendant-or-self::OptionSavedStrategyViewConfig")
                    If Not oNode Is Nothing Then
                        ' Flags are restored only from the element found above. If no such element
                        ' exists, the object is left as it was.
                        ConfigUtil.RestoreConfigSettings(Me, oNode, False, ConfigContext.Default)
                    End If
                End If

            Catch Ex As Exception
                ' Errors are traced and swallowed, so the caller gets no error. The object keeps
                ' whatever values it holds at the point of failure.
                TraceException(TraceLevel.Error, Ex, "", "")
            End Try

        End Sub

        Public Sub SaveSettings(ByVal poNode As Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings

            Try

                ' With no node, nothing is written and the object is unchanged.
                If Not poNode Is Nothing Then

                    ' Every matching element at or below poNode is gathered so that copies left by
                    ' earlier saves can be cleared. Calling SaveSettings twice on the same node
                    ' therefore leaves one element, not two.
                    Dim oNodes As Xml.XmlNodeList = poNode.SelectNodes("descendant-or-self::OptionSavedStrategyViewConfig")
                    For Each oNode As Xml.XmlNode In oNodes
                        ' The identity check stops poNode from being detached from its own parent
                        ' when poNode itself has the element name. Any other match is a
                        ' descendant, so its ParentNode is set.
                        If Not oNode Is poNode Then oNode.ParentNode.RemoveChild(oNode)
                    Next

                    ' Nodes must be created by the XmlDocument that will contain them, because
                    ' appending a node from another document throws. That is why the element comes
                    ' from poNode.OwnerDocument.
                    Dim oChildNode As Xml.XmlNode = poNode.OwnerDocument.CreateElement("OptionSavedStrategyViewConfig")
                    ' The empty element is attached before it is filled. If the next call fails,
                    ' an empty OptionSavedStrategyViewConfig stays under poNode, and a later
                    ' LoadSettings will find that one.
                    poNode.AppendChild(oChildNode)

                    ' The flags are written into the new child only. Because it starts empty, the
                    ' saved element holds nothing but what this call writes.
                    ConfigUtil.SaveConfigSettings(Me, oChildNode, False, False, ConfigContext.Default, True)
                End If

            Catch Ex As Exception
                ' Save failures are traced and swallowed like load failures, so the caller cannot
                ' tell whether the XML now holds the current flags.
                TraceException(TraceLevel.Error, Ex, "", "")
            End Try

        End Sub
#End Region

    End Class


End Namespace
