' Wraps one ViewConfig so it can be shown and edited through the IConfigurable settings mechanism
' under a fixed views category. The wrapped view is exposed as a single editable property, and the
' wrapper takes its identity and display text from that view.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.FastBoard.Config

Namespace FastBoard.Config
    <ConfigurableAttribute("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.FastBoardViews)>
    Public Class ViewConfigDisplayWrapper
        Implements IConfigurable

        Dim moViewConfig As ViewConfig

        Public Sub New(config As ViewConfig)

            ' A Nothing argument is skipped, leaving the field Nothing, so ToString and ObjectId
            ' need a view assigned through View before they are read.
            If Not config Is Nothing Then moViewConfig = config

        End Sub

        <PropertyConfigAttribute("View",
            "", Restorable:=False)>
        Public Property View As ViewConfig
            Get
                Return moViewConfig
            End Get
            Set(value As ViewConfig)
                moViewConfig = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return moViewConfig.ViewName
        End Function

        ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.FAST Board.Views"
            End Get
        End Property

        ''' <summary>
        ''' No property name is ever filtered out, and IsEnabled below reports every name as
        ''' enabled.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return moViewConfig.ObjectId
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                ' ObjectName is always empty; the view's name comes out only through ToString.
                Return ""
            End Get
        End Property
    End Class
End Namespace
