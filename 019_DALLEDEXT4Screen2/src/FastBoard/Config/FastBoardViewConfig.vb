Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings

Namespace FastBoard.Config
    ''' <summary>
    ''' One FaST board view: the filters a snapshot row must pass to be shown and the sorts that
    ''' rank the rows, each slot edited in its own popup.
    ''' </summary>
    <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.FastBoardViews)>
    Public Class ViewConfig
        Inherits ViewConfigBase
        Implements Global.DALLEDEX.T4Grid.IRowFilter

        ''' <summary>The grid's row filter: a row is left out when a configured filter does not pass its value.</summary>
        Public Function IsFiltered(row As GridRow) As Boolean Implements Global.DALLEDEX.T4Grid.IRowFilter.IsFiltered
            ' Filters yields the four slots in order, and a slot that is not configured is
            ' skipped, so an empty slot never hides a row. The row's value is read at the column
            ' that FastGrid.FilterToDataIndex gives for the slot's Filter. The loop stops at the
            ' first configured filter that rejects the value. For example, if Filter1 is empty and
            ' Filter2 rejects the row, the result is True without Filter3 or Filter4 being
            ' checked.
            For Each oFilter As FilterConfig In Filters
                If oFilter.IsConfigured AndAlso Not oFilter.CheckValue(row(FastGrid.FilterToDataIndex(oFilter.Filter))) Then Return True
            Next
            ' Reached when no configured filter rejects the row, including when no filter is
            ' configured at all, so the row stays visible.
            Return False
        End Function

        Public Sub New(viewname As String)
            MyBase.New(viewname)
        End Sub

        Public Sub New(id As String, viewname As String)
            MyBase.New(id, viewname)
        End Sub

        Public Overrides ReadOnly Property Category As String
            Get
                ' SortConfig and TemplateFilterEditor return this same category string, so a view
                ' and the objects edited from it sit in one options category.
                Return "Options.FAST Board.Views"
            End Get
        End Property

        ''' <summary>
        ''' Each filter slot starts as its own new FilterConfig, so two views never start out
        ''' sharing a slot object.
        ''' </summary>
        <PropertyConfig("Filter 1", "<h4>FILTER</h4><hr>A row is shown only when it passes every configured filter.")>
        Public Property Filter1 As FilterConfig = New FilterConfig

        <PropertyConfig("Filter 2", "<h4>FILTER</h4><hr>A row is shown only when it passes every configured filter.")>
        Public Property Filter2 As FilterConfig = New FilterConfig

        <PropertyConfig("Filter 3", "<h4>FILTER</h4><hr>A row is shown only when it passes every configured filter.")>
        Public Property Filter3 As FilterConfig = New FilterConfig

        <PropertyConfig("Filter 4", "<h4>FILTER</h4><hr>A row is shown only when it passes every configured filter.")>
        Public Property Filter4 As FilterConfig = New FilterConfig

        ''' <summary>
        ''' A new SortConfig starts with Sort Undefined, so a slot that is never edited reports
        ''' IsConfigured False.
        ''' </summary>
        <PropertyConfig("Sort 1", "<h4>SORT</h4><hr>The first column the rows are ranked by.")>
        Public Property Sort1 As SortConfig = New SortConfig

        <PropertyConfig("Sort 2", "<h4>SORT</h4><hr>The column that ranks rows equal on the first sort.")>
        Public Property Sort2 As SortConfig = New SortConfig

        <PropertyConfig("Sort 3", "<h4>SORT</h4><hr>The column that ranks rows equal on the first two sorts.")>
        Public Property Sort3 As SortConfig = New SortConfig

        ''' <summary>The filter slots in order.</summary>
        Public ReadOnly Property Filters As IEnumerable(Of FilterConfig)
            Get
                ' A new array is built from the current slot properties on each read. A slot that
                ' CopyTo replaces shows up on the next read, and writing into the returned array
                ' does not change the view.
                Return New FilterConfig() {Filter1, Filter2, Filter3, Filter4}
            End Get
        End Property

        ''' <summary>The sort slots in order.</summary>
        Public ReadOnly Property Sorts As IEnumerable(Of SortConfig)
            Get
                ' The order Sort1, Sort2, Sort3 is the ranking precedence that the slot
                ' descriptions give: each later sort only separates rows that are equal on the
                ' earlier ones.
                Return New SortConfig() {Sort1, Sort2, Sort3}
            End Get
        End Property

        ''' <summary>The filters and sorts are copied, not shared.</summary>
        Public Overrides Sub CopyTo(target As ViewConfigBase)
            ' A target that is not a ViewConfig is left untouched, with no error. The view's name
            ' and id are not copied here.
            Dim oView As ViewConfig = TryCast(target, ViewConfig)
            If oView Is Nothing Then Exit Sub
            oView.Filter1 = Filter1.CopyTo
            oView.Filter2 = Filter2.CopyTo
            oView.Filter3 = Filter3.CopyTo
            oView.Filter4 = Filter4.CopyTo
            ' SortConfig.CopyTo builds a new object that carries Sort, Abs and Direction. The copy
            ' gets its own ObjectId because each instance creates its own GUID.
            oView.Sort1 = Sort1.CopyTo
            oView.Sort2 = Sort2.CopyTo
            oView.Sort3 = Sort3.CopyTo
        End Sub
    End Class

    ''' <summary>One sort of a FaST board view: the value, whether by its absolute value, and the direction.</summary>
    <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.FastBoardViews)>
    Public Class SortConfig
        Implements IConfigurable

        ''' <summary>
        ''' A new GUID is made for every instance, so a copy never has the same ObjectId as its
        ''' source.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid.ToString

        ''' <summary>
        ''' The initializer starts every sort as Undefined, which IsConfigured, IsEnabled and
        ''' ToString all treat as an empty slot.
        ''' </summary>
        <PropertyConfig("Sort Type", "<h4>SORT TYPE</h4><hr>The value the rows are ranked by.")>
        <System.ComponentModel.DefaultValue(GetType(FastFilterSortType), "0")>
        Public Property Sort As FastFilterSortType = FastFilterSortType.Undefined

        <PropertyConfig("Absolute Value", "<h4>ABSOLUTE VALUE</h4><hr>Rank by the absolute value (greeks).")>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Abs As Boolean

        ''' <summary>
        ''' Because Direction already defaults to Descending, picking only a sort type is enough to
        ''' make the slot configured.
        ''' </summary>
        <PropertyConfig("Direction", "<h4>DIRECTION</h4><hr>Ascending or descending.")>
        <System.ComponentModel.DefaultValue(GetType(SortDirection), "Descending")>
        Public Property Direction As SortDirection = SortDirection.Descending

        Public ReadOnly Property IsConfigured As Boolean
            Get
                ' Both parts are needed: Sort = TTV with Direction None is still not configured.
                Return Sort <> FastFilterSortType.Undefined AndAlso Direction <> SortDirection.None
            End Get
        End Property

        Public Function CopyTo() As SortConfig
            ' Only the three settings are carried over, and msConfigID is not. The copy keeps its
            ' own newly generated id.
            Return New SortConfig With {.Sort = Me.Sort, .Abs = Me.Abs, .Direction = Me.Direction}
        End Function

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.FAST Board.Views"
            End Get
        End Property

        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            ' No property of a sort is held back from the editor.
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            ' Until a sort type is chosen, only the Sort property reports enabled. Abs and
            ' Direction report disabled.
            Return Sort <> FastFilterSortType.Undefined OrElse propertyname = "Sort"
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Sort"
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' An Undefined sort reads "not configured" whatever its Abs and Direction are.
            If Sort = FastFilterSortType.Undefined Then Return "not configured"
            ' For example, a sort with Abs True and Direction Descending reads "<enum description>
            ' (abs) Descending". A set type with Direction None still prints here, even though
            ' IsConfigured is False.
            Return String.Format("{0}{1} {2}", APIPlus.Util.GetEnumAttributeDescription(Sort), If(Abs, " (abs)", ""), Direction)
        End Function
    End Class

    Namespace SystemViews
        ''' <summary>
        ''' Built-in "Default" view: the most active markets first (activity level, then total
        ''' traded volume), nothing filtered out.
        ''' </summary>
        <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.FastBoardViews)>
        Public Class ViewConfigDefault
            Inherits ViewConfig

            Public Sub New()
                ' The base constructor gets a placeholder, which is then replaced by "Default".
                ' Because id reads ViewName, the view's id becomes "Default" as well.
                MyBase.New("(view name)")
                Me.ViewName = "Default"
                ' Sort3 and all four filters keep their defaults, so this view ranks by activity
                ' and then traded volume and filters nothing.
                Me.Sort1 = New SortConfig With {.Sort = FastFilterSortType.ActivityLevel, .Direction = SortDirection.Descending}
                Me.Sort2 = New SortConfig With {.Sort = FastFilterSortType.TTV, .Direction = SortDirection.Descending}
            End Sub

            Public Overrides ReadOnly Property ObjectId As String
                Get
                    ' ObjectId follows id, and id follows ViewName. The built-in view therefore
                    ' has the fixed identity "Default" instead of a generated one.
                    Return Me.id
                End Get
            End Property

            Public Overrides Function IsDefaultView() As Boolean
                Return True
            End Function

            ''' <summary>
            ''' The setter discards every assignment, so loading or copying settings cannot change
            ''' this view's id away from its ViewName.
            ''' </summary>
            Public Overrides Property id() As String
                Get
                    Return Me.ViewName
                End Get
                Set(value As String)
                End Set
            End Property
        End Class
    End Namespace
End Namespace
