' Defines two configurable objects for the strategy leg settings. AddSpreadLegMockConfig holds a
' single button, and the caller supplies what a click does. BackOutParamWrapper presents the
' reverse (back-out) strategy flags of a SpreadDefinition. Each of its properties reads and writes
' through BackoutStrategy() on every access and caches nothing. Both objects filter no properties
' and enable all of them, and each instance gets its own GUID as its ObjectId.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Spreader
Imports DALLEDEX.T4Spreader.Defintion

''' <summary>
''' Holds no state beyond the button and its id. Each click runs the action given to the
''' constructor.
''' </summary>
<ConfigurableAttribute("Leg Definition")> Public Class AddSpreadLegMockConfig : Implements IConfigurable

    Private ReadOnly mButtonValue As ButtonValue
    Private ReadOnly mConfigID As String = Guid.NewGuid.ToString

    Public Sub New(action As System.Action)
        ' The caption is looked up through ResourceManager, keyed by this type. The action is
        ' stored as given and runs on every click.
        mButtonValue = New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Add New Leg"), action)
    End Sub

    ''' <summary>
    ''' The display name is a single space, so the row shows just the button. Restorable False keeps
    ''' it out of restores.
    ''' </summary>
    <PropertyConfig(" ", "Click to add a new leg to the strategy.", Restorable:=False)> Public ReadOnly Property AddLeg As ButtonValue
        Get
            Return mButtonValue
        End Get
    End Property

    ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Legs"
        End Get
    End Property

    ''' <summary>
    ''' Filters nothing, and the next function enables every property, so the button is always shown
    ''' and active.
    ''' </summary>
    Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    ''' <summary>
    ''' This label differs from the "Leg Definition" name in the class attribute and from the "Legs"
    ''' category.
    ''' </summary>
    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Add Leg to Strategy"
        End Get
    End Property

End Class

''' <summary>
''' Adapter that turns the back-out settings of one SpreadDefinition into configurable Boolean
''' properties.
''' </summary>
<ConfigurableAttribute()> Class BackOutParamWrapper
    Implements IConfigurable

    ''' <summary>
    ''' The only state besides the id. Each property calls BackoutStrategy() on this definition
    ''' every time it is read or written.
    ''' </summary>
    Private ReadOnly moSpreadDefinition As SpreadDefinition
    Private ReadOnly msConfigID As String = Guid.NewGuid.ToString

    ''' <summary>
    ''' Only stores the reference. A Nothing definition would make the first property access throw
    ''' NullReferenceException.
    ''' </summary>
    <CLSCompliant(False)> Public Sub New(poSpreadDefinition As SpreadDefinition)
        moSpreadDefinition = poSpreadDefinition
    End Sub

    ''' <summary>
    ''' The description strings use paragraph tags to split the help text into paragraphs.
    ''' </summary>
    <PropertyConfig("Reverse Strategy Enable",
                    "Determines whether a balancing Reverse Strategy is executed if a leg is rejected.</p>" &
                    "A Reverse Strategy attempts to balance potential fills of non-rejected orders.</p>" &
                    " As the strategy market is executing client-side, " &
                    "some leg rejection scenarios may not be covered.</p>If Reverse Strategy is not Enabled, " &
                    "leg rejections may result in an Unbalanced Strategy. Such Unbalanced Strategy would have to be balanced " &
                    "*manually* by launching the constituent Leg Contracts.")>
    Public Property Enabled As Boolean
        Get
            Return moSpreadDefinition.BackoutStrategy().Enabled
        End Get
        Set(pnValue As Boolean)
            moSpreadDefinition.BackoutStrategy().Enabled = pnValue
        End Set
    End Property

    <PropertyConfig("Reverse Only To Open",
                    "Only execute the reverse strategy when opening a position (i.e. the strategy market is flat).")>
    Public Property OnlyWhenOpening As Boolean
        Get
            Return moSpreadDefinition.BackoutStrategy().OnlyWhenOpening
        End Get
        Set(pbValue As Boolean)
            moSpreadDefinition.BackoutStrategy().OnlyWhenOpening = pbValue
        End Set
    End Property

    <PropertyConfig("Pulls on Reverse",
                    "Determines if pulls are allowed while a Reverse Strategy is executing per a previous leg rejection.")>
    Public Property EnabledPulls() As Boolean
        Get
            Return moSpreadDefinition.BackoutStrategy().EnabledPulls
        End Get
        Set(pnValue As Boolean)
            moSpreadDefinition.BackoutStrategy().EnabledPulls = pnValue
        End Set
    End Property

    ''' <summary>
    ''' AtMarketPrice and AtTOBPrice are set independently, so nothing here stops both from being
    ''' True. With both False, the help text says orders go in at the fill prices.
    ''' </summary>
    <PropertyConfig("Reverse Fills At Market",
                    "Determines if the Reverse Strategy order is entered at market price instead of the filled price." &
                    "</p>" &
                    "If both Reverse Fills At Market and Reverse Fills At TOB are unchecked, " &
                    "the Reverse Strategy orders are submitted at the fill prices of the non-rejected " &
                    "orders. This default behavior attempts to reverse fills without a loss.")>
    Public Property AtMarketPrice As Boolean
        Get
            ' Calls BackoutStrategy without parentheses, which in VB is the same call as
            ' BackoutStrategy().
            Return moSpreadDefinition.BackoutStrategy.AtMarketPrice
        End Get
        Set(pnValue As Boolean)
            moSpreadDefinition.BackoutStrategy.AtMarketPrice = pnValue
        End Set
    End Property

    <PropertyConfig("Reverse Fills At TOB",
                    "Determines if the Reverse Strategy order is entered at the top-of-book (tob) price instead " &
                    "of the filled price.</p>" &
                    "If both Reverse Fills At Market and Reverse Fills At TOB are unchecked, the Reverse Strategy " &
                    "orders are submitted at the fill prices of the non-rejected orders. " &
                    "This default behavior attempts to reverse fills without a loss.")>
    Public Property AtTOBPrice As Boolean
        Get
            Return moSpreadDefinition.BackoutStrategy().AtTOBPrice
        End Get
        Set(pnValue As Boolean)
            moSpreadDefinition.BackoutStrategy().AtTOBPrice = pnValue
        End Set
    End Property

    <PropertyConfig("Dialog Display",
                    "Determines if the Strategy Manager's confirm dialog is displayed when a Reverse Strategy " &
                    "is launched upon a strategy leg rejection.")>
    Public Property DialogDisplay As Boolean
        Get
            Return moSpreadDefinition.BackoutStrategy().DialogDisplay
        End Get
        Set(pnValue As Boolean)
            moSpreadDefinition.BackoutStrategy().DialogDisplay = pnValue
        End Set
    End Property

    ''' <summary>
    ''' Category and ObjectName are both "Reverse", while the class attribute passes no name.
    ''' </summary>
    ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Reverse"
        End Get
    End Property

    Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Each wrapper has its own GUID, so two wrappers over the same definition report different
    ''' ids.
    ''' </summary>
    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Reverse"
        End Get
    End Property

End Class
