Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Screen2.Settings

Namespace FastBoard.Config
    ''' <summary>
    ''' Filter of a FaST board view by strategy template: a row passes when its T4 template (or,
    ''' for the exchange filter, its exchange template) is one of the checked templates. The checked
    ''' names are saved as SelectedTemplates.
    ''' </summary>
    <Configurable("Filter Editor"), SharedSettingsChanged(SharedSettingsChangedCategory.FastBoardViews)>
    Public Class TemplateFilterEditor
        Implements IFilterEditor

        ''' <summary>
        ''' Kept so that CopyTo builds its copy over the same kind of list, exchange or T4.
        ''' </summary>
        Private ReadOnly mbExchange As Boolean
        Private moTemplates As CheckListEditPopupForm.CheckList
        Private msConfigID As String = Guid.NewGuid().ToString()

        ''' <param name="exchange">True filters by the exchange (CME) templates, False by the T4 templates.</param>
        Public Sub New(exchange As Boolean)
            mbExchange = exchange
            If exchange Then
                ' True takes the CME template list and False the T4 list, both read from
                ' StrategyTemplates.Instance.
                moTemplates = OptionStrategies.StrategyTemplates.Instance.CMETemplateCheckList
            Else
                moTemplates = OptionStrategies.StrategyTemplates.Instance.T4TemplateCheckList
            End If
        End Sub

        <PropertyConfig("Filter Value", "The templates to show.", CustomEditor:="SelectT4TemplateEditor", Restorable:=False)>
        Public Property Templates As CheckListEditPopupForm.CheckList
            Get
                Return moTemplates
            End Get
            Set(value As CheckListEditPopupForm.CheckList)
                ' Assigning Nothing is ignored, so this setter never leaves moTemplates as
                ' Nothing.
                If value IsNot Nothing Then moTemplates = value
            End Set
        End Property

        ''' <summary>The checked template names, comma separated, as saved with the view.</summary>
        <PropertyConfig("Selected Templates", "")>
        Public Property SelectedTemplates As String
            Get
                ' For example, items A (checked), B (unchecked) and C (checked) give "A,C". No
                ' checked item gives an empty string.
                Return String.Join(",", moTemplates.Where(Function(i) i.Checked).Select(Function(i) i.Name))
            End Get
            Set(value As String)
                ' Nothing is treated as an empty string. Duplicate names fold together in the set.
                ' Names are not trimmed, so "A, C" checks A but not C, because " C" matches no
                ' item.
                Dim oNames As New HashSet(Of String)((If(value, "")).Split(","c))
                For Each oItem In moTemplates
                    ' Every item is assigned a value, so an item missing from the string is
                    ' unchecked rather than left as it was.
                    oItem.Checked = oNames.Contains(oItem.Name)
                Next
            End Set
        End Property

        Public Function IsConfigured() As Boolean Implements IFilterEditor.IsConfigured
            ' With nothing checked, the filter counts as not configured instead of rejecting every
            ' row.
            Return moTemplates.Any(Function(i) i.Checked)
        End Function

        ''' <summary>obj is the row's template name.</summary>
        Public Function CheckValue(obj As Object) As Boolean Implements IFilterEditor.CheckValue
            ' A Nothing value becomes "", which is also what SnapshotRowData writes for a row
            ' without a template. Such a row passes only if an item whose name is "" is checked.
            ' Otherwise names are compared whole with "=".
            Dim sName As String = If(obj Is Nothing, "", obj.ToString)
            Return moTemplates.Any(Function(i) i.Checked AndAlso i.Name = sName)
        End Function

        Public Function CopyTo() As IFilterEditor Implements IFilterEditor.CopyTo
            ' The checks are carried through SelectedTemplates, the same string round trip used
            ' for saving, so the copy's checklist is set item by item.
            Dim oCopy As New TemplateFilterEditor(mbExchange)
            oCopy.SelectedTemplates = Me.SelectedTemplates
            Return oCopy
        End Function

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.FAST Board.Views"
            End Get
        End Property

        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            ' Only SelectedTemplates gets True here, and every other property gets False.
            Return propertyname = "SelectedTemplates"
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "FilterEditor"
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' The text shown for the filter comes from the checklist's own ToString.
            Return moTemplates.ToString
        End Function
    End Class
End Namespace
