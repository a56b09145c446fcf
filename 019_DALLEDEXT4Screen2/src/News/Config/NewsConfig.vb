' Holds one news setting, which indicators to display, and exposes it to the grid configuration
' framework through IConfigurable. Each instance names itself by its class name, places itself in
' the Layout category, filters out no property and reports every property as enabled.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Namespace News.Config
<ConfigurableAttribute("News Config", "News configurable settings.")>
Public Class NewsConfig
   Implements IConfigurable

#Region "Constructors"
   ''' <summary>
   ''' Made once per instance, so ObjectId stays the same for the object's lifetime but differs
   ''' between two instances.
   ''' </summary>
   Private mConfigId As Guid = Guid.NewGuid()

   Public Sub New()
      MyBase.New()
      Me.IndicatorDisplay = NewsConfig.IndicatorsToDisplay.HighImpact
   End Sub

#End Region
   Public Enum IndicatorsToDisplay
      <Description("High Impact Only")>
      HighImpact = 0
      <Description("All")>
      All = 1
   End Enum

#Region "Properties"
   ''' <summary>
   ''' The default of 0 matches HighImpact, which the constructor also assigns.
   ''' </summary>
   <DefaultValue(0),
   Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Display Indicators", "Which indicators to display.")>
   Public Property IndicatorDisplay As NewsConfig.IndicatorsToDisplay

   Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
      Get
         Return GetType(NewsConfig).Name
      End Get
   End Property

   Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
      Get
         Return mConfigId.ToString()
      End Get
   End Property

   Public ReadOnly Property Category As String Implements IConfigurable.Category
      Get
         Return "Layout"
      End Get
   End Property

   Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
      Return False
   End Function

   Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
      Return True
   End Function
#End Region

End Class
End Namespace
