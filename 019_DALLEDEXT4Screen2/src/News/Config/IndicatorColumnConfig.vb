' Defines on/off switches for the columns of a grid: time, country, name, unit, current, previous,
' net, prior year, projected and links. Each one carries its display label, a declared default and
' the Advanced user level for the configuration screens.
Namespace News.Config
Public Class IndicatorColumnConfig : Inherits Properties.Config.ColumnConfigBase
   ''' <summary>
   ''' Sets each flag to the value its DefaultValue attribute declares. The attribute only tells
   ''' designers and serializers which value counts as default and assigns nothing, so a default
   ''' changed in one place must be changed in the other.
   ''' </summary>
   Public Sub New()
      MyBase.New()
      Me.UpdateTime = True
      Me.Country = False
      Me.Name = True
      Me.Unit = True
      Me.CurrentValue = True
      Me.PreviousValue = True
      Me.Net = False
      Me.ProirYearValue = False
      Me.ProjectedValue = False
      Me.Links = True

   End Sub
#Region " Name "

   ''' <summary>
   ''' The first argument is the label shown for the column. It differs from the property name for
   ''' UpdateTime, CurrentValue, PreviousValue, ProirYearValue and ProjectedValue.
   ''' </summary>
   <ComponentModel.DefaultValue(True)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Time", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property UpdateTime() As Boolean
   <ComponentModel.DefaultValue(False)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Country", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property Country() As Boolean

   <ComponentModel.DefaultValue(True)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Name", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property Name() As Boolean

   <ComponentModel.DefaultValue(True)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Unit", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property Unit() As Boolean

   <ComponentModel.DefaultValue(True)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Current", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property CurrentValue() As Boolean

   <ComponentModel.DefaultValue(True)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Previous", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property PreviousValue() As Boolean

   <ComponentModel.DefaultValue(False)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Net", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property Net() As Boolean

   <ComponentModel.DefaultValue(False)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Prior Year", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property ProirYearValue() As Boolean

   <ComponentModel.DefaultValue(False)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Projected", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property ProjectedValue() As Boolean

   <ComponentModel.DefaultValue(True)> _
   <Global.DALLEDEX.T4Grid.Configuration.PropertyConfigAttribute("Links", ""),
   UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
   Public Property Links() As Boolean

#End Region

End Class
End Namespace
