Imports System.ComponentModel

Namespace News.Config

''' <summary>
''' One Boolean per news grid column. There is no constructor, so every property starts False, which
''' matches its DefaultValue(False). DefaultValue itself never assigns a value; it only marks what
''' designers and serializers treat as the default.
''' </summary>
Public Class ColumnConfig : Inherits Properties.Config.ColumnConfigBase

#Region "Properties"
    ''' <summary>
    ''' Every flag in this class repeats one pattern. It has DefaultValue(False), a
    ''' PropertyConfigAttribute whose first argument is the property's own name and whose second is
    ''' an empty string, and UserLevel Advanced. A new column flag should copy all three to match
    ''' the rest.
    ''' </summary>
    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("ActualRelease", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property ActualRelease As Boolean

    ''' <summary>
    ''' The string given to PropertyConfigAttribute spells the property name exactly, as
    ''' "Categories" does here. Renaming the property alone would leave the two out of step.
    ''' </summary>
    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Categories", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property Categories As Boolean

    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("ConsensusNet", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property ConsensusNet As Boolean

    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Country", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property Country As Boolean

    ''' <summary>
    ''' DateCreated is a Boolean column flag, so it holds no date value itself.
    ''' </summary>
    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("DateCreated", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property DateCreated As Boolean
    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Description", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property Description As Boolean
    ''' <summary>
    ''' ID has the Advanced user level like all twelve flags here; none of them uses another level.
    ''' </summary>
    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("ID", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property ID As Boolean

    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("PreviousNet", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property PreviousNet As Boolean

    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("ScheduledRelease", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property ScheduledRelease As Boolean

    ''' <summary>
    ''' ValueActual, ValueConsensus and ValuePrevious are separate auto-properties from
    ''' ActualRelease, ConsensusNet and PreviousNet, so setting one leaves its counterpart
    ''' unchanged.
    ''' </summary>
    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("ValueActual", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property ValueActual As Boolean

    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("ValueConsensus", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property ValueConsensus As Boolean

    ''' <summary>
    ''' ValuePrevious closes the region, and the class declares nothing beyond these twelve flags.
    ''' </summary>
    <DefaultValue(False),
    Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("ValuePrevious", ""),
    UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
    Public Property ValuePrevious As Boolean

#End Region

End Class
End Namespace
