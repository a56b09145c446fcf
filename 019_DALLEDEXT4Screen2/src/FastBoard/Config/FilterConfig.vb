' Holds one view filter as a pair: a filter type taken from FastFilterSortType, and an
' IFilterEditor that stores the values to test against. Setting the type through Filter replaces
' the editor with a new one of the matching kind, so editor values must be applied after the type
' is set. The settings surface reads Category, IsEnabled and FilterProperty to show the two
' properties. Callers use IsConfigured, CheckValue and ToString to test and describe the filter,
' and CopyTo to clone both parts.
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus
Namespace FastBoard.Config
<Configurable("Views")>
<SharedSettingsChanged(SharedSettingsChangedCategory.FastBoardViews)>
Public Class FilterConfig
    Implements IConfigurable
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Starts as Undefined and the setter is not run for this initial value, so a new instance has
    ''' no editor until Filter is assigned.
    ''' </summary>
    Private mFilter As FastFilterSortType = FastFilterSortType.Undefined
    <PropertyConfig("Filter Type",
                    " <h4>FILTER TYPE</h4><hr>" &
                    "Configure the type of options and/or strategies to see when this view is selected. " &
                    "<h5><u>Option Greeks:</u></h5>  " &
                    "<ul><li> delta, vega, gamma, theta, OEs etc... are filtered using absolute value. </li><li>Example: You only want to see options and strategies with a delta between -.10 and +.10. You would select <b>Delta</b> as the filter type, click on the <b>FilterEditor</b>, then select the <b>Between</b> operator, and configure the <b>UpperBound</b> to +.10. Notice, the <b>LowerBound</b> is set to 0, not -.10 </li></ul> " &
                    "<h5><u>Time:</u></h5> " &
                    "<ul><li> Configured using number of seconds. Time is updated when the market trades or is RFQ'd. </li><li>Example: You only want to see options and strategies that have traded or been RFQ'd in the last 10 minutes.  You would select <b>Time</b> as the filter type, click on the <b>FilterEditor</b>, then select the <b>LessThan</b> operator, and configure the <b>Filter Value</b> to 600 (10 minutes = 600 seconds).</li></ul> " &
                    "<h5><u>Strategy Templates:</u></h5>  " &
                    "<ul><li>Select which type of option strategies you want to see.</li><li> Example: You only want to see Straddles and Strangles. You would select <b>T4 Template</b> as the filter type, click on the <b>FilterEditor</b> and then the Filter Value, check off only the <b>Straddle</b> and <b>Stranlge</b> list items.</li></ul> ")>
    <System.ComponentModel.DefaultValue(GetType(FastFilterSortType), "0")>
    Public Property Filter() As FastFilterSortType
        Get
            Return Me.mFilter
        End Get
        Set(ByVal value As FastFilterSortType)
            Me.mFilter = value
            ' Each assignment builds a new editor, even when the type is unchanged, so any
            ' operator and values in the old editor are dropped. The two template kinds share one
            ' editor class and differ only by the constructor flag.
            Select Case Me.mFilter
                Case Is = FastFilterSortType.T4Template
                    Me.moFilterEditor = New TemplateFilterEditor(False)
                Case Is = FastFilterSortType.ExchangeTemplate
                    Me.moFilterEditor = New TemplateFilterEditor(True)
                Case Is = FastFilterSortType.LastTradeTime, FastFilterSortType.LastorRFQTime
                    Me.moFilterEditor = New TimeFilterEditor
                Case FastFilterSortType.NetEdgeDollars
                    Me.moFilterEditor = New ActualValueFilterEditor
                ' Undefined also lands here, so assigning Undefined still leaves an
                ' AbsFilterEditor in place.
                Case Else
                    Me.moFilterEditor = New AbsFilterEditor
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Only the Filter setter, the FilterEditor setter and CopyTo write this field. It can also be
    ''' set to Nothing directly through FilterEditor.
    ''' </summary>
    Private moFilterEditor As IFilterEditor
    <PropertyConfig("FilterEditor", "<h4>FILTER EDITOR</h4>" &
                    "<hr>" &
                    "Configure the specific values/range to see for the selected Filter Type.")>
    <System.ComponentModel.DefaultValue(GetType(IFilterEditor), "")>
    Public Property FilterEditor() As IFilterEditor
        Get
            Return Me.moFilterEditor
        End Get
        Set(ByVal value As IFilterEditor)
            Me.moFilterEditor = value
        End Set
    End Property

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Options.FAST Board.Views"
        End Get
    End Property
    ''' <summary>
    ''' Returns False for every name, so neither property is singled out whatever the filter type.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function
    ''' <summary>
    ''' While the type is Undefined, only the "Filter" property is enabled, which makes the editor
    ''' unavailable until a type is chosen. Any other type enables every property.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Dim ret As Boolean = True
        Try
            Select Case Me.Filter
                Case Is = FastFilterSortType.Undefined
                    Select Case propertyname
                        Case Is = "Filter"
                            ret = True
                        Case Else
                            ret = False
                    End Select
                Case Else

            End Select
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' A new GUID is drawn for each instance, including copies made by CopyTo, so the id never
    ''' carries over to a clone.
    ''' </summary>
    Private msConfigID As String = System.Guid.NewGuid.ToString
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return Me.msConfigID
        End Get
    End Property
    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Filter"
        End Get
    End Property
    ''' <summary>
    ''' False when the type is Undefined or there is no editor. Otherwise the editor decides; for
    ''' example, a time editor set to Between with both bounds left at 0 reports False.
    ''' </summary>
    Public ReadOnly Property IsConfigured As Boolean
        Get
            Dim ret As Boolean = False
            If Me.Filter = FastFilterSortType.Undefined Then
            Else
                If Me.FilterEditor IsNot Nothing Then
                    ret = Me.FilterEditor.IsConfigured
                End If
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Hands the value straight to the editor without a null check. Callers should confirm
    ''' IsConfigured first, because a fresh instance has no editor.
    ''' </summary>
    Public Function CheckValue(value As Object) As Boolean
        Return Me.FilterEditor.CheckValue(value)
    End Function
    Public Function CopyTo() As FilterConfig
        Dim con As New FilterConfig
        ' The type must be copied before the editor, because assigning Filter creates a default
        ' editor that the next line then replaces with a copy of this one.
        con.Filter = Me.Filter
        If Me.FilterEditor IsNot Nothing Then
            con.FilterEditor = Me.FilterEditor.CopyTo
        End If
        Return con
    End Function
    ''' <summary>
    ''' Undefined gives "not configured". Other types give the enum's description followed by the
    ''' editor's own text. If that step throws, for example with no editor, the exception is traced
    ''' and an empty string is returned.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim ret As String = ""
        Try
            Select Case Me.Filter
                Case Is = FastFilterSortType.Undefined
                    ret = "not configured"
                Case Else
                    ret = String.Format("{0} {1}", Util.GetEnumAttributeDescription(Me.Filter), Me.FilterEditor.ToString)
            End Select
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return ret
    End Function
End Class
End Namespace
