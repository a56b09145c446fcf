' Holds the three grid display switches for the saved option strategy screen and moves them to and
' from an XML settings node through ConfigUtil. A configuration editor reads the class through
' IConfigurable: the "General" category, the "General Tab" display name and a per-instance id.
' Saving first strips every earlier OptionSavedStrategyGeneralConfig element under the given node
' and then writes one fresh element. Loading reads the first such element found at or below the
' given node.
Imports System.Drawing
Imports System.ComponentModel
Imports T4.Serialization
Imports System.Xml
Imports DALLEDEX.Plugin
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus

Namespace OptionSavedStrategy.Config
<ConfigurableAttribute("General Configurations")>
Public Class GeneralConfig
    Implements IConfigurable, IFilterableConfigurable, ISettings


#Region " GRID Configuration "
    ''' <summary>
    ''' These initial values match the DefaultValue attributes on the matching properties: grouping
    ''' on, filter off, details panel shown.
    ''' </summary>
    Private mblnGroupStrategy As Boolean = True
    Private mblnApplyStrategyFilter As Boolean = False
    Private mblnShowStrategyDetailsPanel As Boolean = True
    <PropertyConfigAttribute("Group", "<h4> Group </h4><hr> <h5><u>Details:</u></h5> ")>
    <DefaultValue(True)>
    Public Property GroupStrategy As Boolean
        Get
            Return Me.mblnGroupStrategy
        End Get
        Set(value As Boolean)
            Me.mblnGroupStrategy = value
        End Set
    End Property
    <PropertyConfigAttribute("Filter", "<h4> FILTER </h4><hr> <h5><u>Details:</u></h5> ")>
    <DefaultValue(False)>
    Public Property ApplyStrategyFilter As Boolean
        Get
            Return Me.mblnApplyStrategyFilter
        End Get
        Set(value As Boolean)
            Me.mblnApplyStrategyFilter = value
        End Set
    End Property
    <PropertyConfigAttribute("Strategy", "<h4> STRATEGY </h4><hr> <h5><u>Details:</u></h5> ")>
    <DefaultValue(True)>
    Public Property ShowStrategyDetailsPanel As Boolean
        Get
            Return Me.mblnShowStrategyDetailsPanel
        End Get
        Set(value As Boolean)
            Me.mblnShowStrategyDetailsPanel = value
        End Set
    End Property

#End Region  ' GRID Configuration


    ''' <summary>
    ''' 'General category is reserved here for all the filter related properties
    ''' </summary>
    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "General"
        End Get
    End Property

    ''' <summary>
    ''' Returns False for every property name, whatever name is passed.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IFilterableConfigurable.FilterProperty, IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IFilterableConfigurable.IsEnabled, IConfigurable.IsEnabled

    End Function

    ''' <summary>
    ''' A new GUID is made for each instance and is never written to the XML, so the id differs
    ''' between sessions.
    ''' </summary>
    Private msConfigID As String = Guid.NewGuid.ToString()
    ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return Me.msConfigID
        End Get
    End Property

    ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "General Tab"
        End Get
    End Property

    Public Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        Try
            If poNode IsNot Nothing Then
                ' The descendant-or-self axis lets the caller pass either the config element
                ' itself or any ancestor of it; only the first match is used.
                Dim loNode As XmlNode = poNode.SelectSingleNode("descendant-or-self::OptionSavedStrategyGeneralConfig")
                If loNode IsNot Nothing Then
                    ' Any failure is only traced, so properties not restored keep their current
                    ' values.
                    ConfigUtil.RestoreConfigSettings(Me, loNode, False, ConfigContext.Default)
                End If
            End If
        Catch ex As Exception : TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Try
            If poNode IsNot Nothing Then
                Dim loList As XmlNodeList
                Dim loNode As XmlNode

                ' Earlier copies are removed first, so repeated saves do not pile up
                ' elements.
                loList = poNode.SelectNodes("descendant-or-self::OptionSavedStrategyGeneralConfig")
                ' Walking from the last match back to the first keeps removals from disturbing the
                ' entries still to be visited.
                For liIndex As Integer = loList.Count - 1 To 0 Step -1
                    loNode = loList(liIndex)
                    If loNode Is poNode Then
                        ' When the passed node is itself the config element, it is emptied in
                        ' place rather than detached, because the caller still holds it and it is
                        ' reused below.
                        poNode.RemoveAll()
                    Else
                        loNode.ParentNode.RemoveChild(loNode)
                    End If
                Next

                'Create and save the setting.
                If poNode.Name = "OptionSavedStrategyGeneralConfig" Then
                    loNode = poNode
                Else
                    ' Otherwise a new element is created in the same document and appended as a
                    ' child, so the output always contains exactly one config element at or under
                    ' poNode.
                    loNode = poNode.OwnerDocument.CreateElement("OptionSavedStrategyGeneralConfig")
                    poNode.AppendChild(loNode)
                End If
                Call ConfigUtil.SaveConfigSettings(Me, loNode, False, False, ConfigContext.Default, True)
            End If
        Catch ex As Exception : TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
End Class
End Namespace
