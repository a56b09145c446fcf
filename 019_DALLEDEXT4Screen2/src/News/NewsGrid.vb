Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Settings

Namespace News
    ''' <summary>
    ''' The news window's list of stories from the news server (Host.NewsData): created time, author,
    ''' title and description, newest first, in the order the stories arrive (StoryByUpdate) or by
    ''' their creation time (StoryByCreated). Subscribes to news when shown; new stories are added as
    ''' they come. The view is saved with the window and named in the window's title.
    ''' </summary>
    Public Class NewsGrid
        Inherits ctlCoreBase
        Implements ISettings

        ''' <summary>
        ''' The view is saved by member name in SaveSettings and parsed back in LoadSettings, so
        ''' renaming a member makes an older saved view fall back to the current one.
        ''' </summary>
        Public Enum NewsViewType
            StoryByUpdate = 0
            StoryByCreated = 1
        End Enum

        ''' <summary>
        ''' Each value is a column's key and also its data index; AddStory builds each row array in
        ''' this same order, so the two must stay in step.
        ''' </summary>
        Private Enum ColDataIndex
            ID = 0
            Arrived = 1
            Created = 2
            Author = 3
            Title = 4
            Description = 5
        End Enum

        ''' <summary>
        ''' The grid's only layout: CreateColumns adds columns to it, the constructor applies it,
        ''' and SetView looks it up by this name.
        ''' </summary>
        Private Const LAYOUT_NAME As String = "News"

        Public Event ViewDescription(ByVal pstrDescription As String)

        Friend WithEvents pgNews As PerfGrid
        Private WithEvents moNewsData As NewsData
        Private menNewsView As NewsViewType = NewsViewType.StoryByUpdate
        ''' <summary>
        ''' Arrival counter, raised once per row added and never reset. For example, three stories
        ''' first load as 1, 2, 3; a later NewsComplete reload gives them 4, 5, 6. Their relative
        ''' order stays the same, and a descending sort still puts the last-added story on top.
        ''' </summary>
        Private mlArrival As Long = 0

        Public Sub New()
            MyBase.New()
            SuspendLayout()
            pgNews = New PerfGrid()
            pgNews.Dock = DockStyle.Fill
            pgNews.Name = "pgNews"
            Controls.Add(pgNews)
            Try
                With pgNews
                    .AsyncMode = AsyncMode.NoAsync
                    .SelectionMode = SelectionMode.Row
                    .EditMode = EditMode.ReadOnly
                    .AutoSizeRowHeights = True
                End With
                CreateColumns()
                pgNews.SetGridLayout(LAYOUT_NAME)
            Catch ex As Exception
                ' A failure here is only traced, so the control still appears, possibly with no
                ' columns or layout.
                Trace.WriteLine("NewsGrid::New Error: " & ex.ToString, "Error")
            End Try
            ResumeLayout(False)
        End Sub

        ''' <summary>Arrival order or creation time; a change re-sorts the list and renames the window.</summary>
        Public Property NewsView As NewsViewType
            Get
                Return menNewsView
            End Get
            Set(ByVal value As NewsViewType)
                menNewsView = value
                SetView()
            End Set
        End Property

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ' Without GlobalCore there is no news source, so moNewsData stays Nothing and none of
            ' its events are handled.
            If DesignMode OrElse GlobalCore Is Nothing Then Exit Sub
            moNewsData = GlobalCore.Host.NewsData
            ' Stories already held are loaded before Subscribe, so later ones arrive through
            ' NewsStory. SetView comes last to sort the loaded rows and raise the title.
            LoadStories()
            moNewsData.Subscribe()
            SetView()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Clearing the WithEvents field detaches this grid's NewsComplete and NewsStory
            ' handlers from the news source.
            If disposing Then moNewsData = Nothing
            MyBase.Dispose(disposing)
        End Sub

        Public Sub SaveSettings(ByVal poNode As Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            Try
                pgNews.SaveSettings(poNode, False)
                ' Stored as the enum name, for example "StoryByCreated".
                SaveAttribute(poNode, "View", menNewsView.ToString())
            Catch ex As Exception
                Trace.WriteLine("NewsGrid::SaveSettings Error: " & ex.ToString, "Error")
            End Try
        End Sub

        Public Sub LoadSettings(Optional ByVal poNode As Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
            Try
                pgNews.LoadSettings(poNode)
                Dim enView As NewsViewType
                ' A missing or unparsable attribute keeps the current view. A numeric string
                ' parses too, and any value other than StoryByCreated sorts by arrival. Assigning
                ' through NewsView re-sorts the grid and raises ViewDescription.
                If [Enum].TryParse(GetAttribute(poNode, "View", ""), enView) Then NewsView = enView
            Catch ex As Exception
                Trace.WriteLine("NewsGrid::LoadSettings Error: " & ex.ToString, "Error")
            End Try
        End Sub

        Private Sub CreateColumns()
            pgNews.AddColumn(LAYOUT_NAME, ColDataIndex.ID.ToString(), ColDataIndex.ID, ResourceManager.GetResourceString(Me.GetType(), "ID"), False, TextAlignment.MiddleLeft, FormatType.String, "", 60, True, False, "", Nothing, "")
            ' Arrived holds AddStory's counter and is the sort key for StoryByUpdate; Created is
            ' the sort key for StoryByCreated.
            pgNews.AddColumn(LAYOUT_NAME, ColDataIndex.Arrived.ToString(), ColDataIndex.Arrived, ResourceManager.GetResourceString(Me.GetType(), "Arrived"), False, TextAlignment.MiddleLeft, FormatType.Numeric, "", 60, True, False, "", Nothing, "")
            pgNews.AddColumn(LAYOUT_NAME, ColDataIndex.Created.ToString(), ColDataIndex.Created, ResourceManager.GetResourceString(Me.GetType(), "Created"), True, TextAlignment.MiddleLeft, FormatType.DateTime, "{0:g}", 130, False, False, "", Nothing, "")
            pgNews.AddColumn(LAYOUT_NAME, ColDataIndex.Author.ToString(), ColDataIndex.Author, ResourceManager.GetResourceString(Me.GetType(), "Author"), True, TextAlignment.MiddleLeft, FormatType.String, "", 110, False, False, "", Nothing, "")
            pgNews.AddColumn(LAYOUT_NAME, ColDataIndex.Title.ToString(), ColDataIndex.Title, ResourceManager.GetResourceString(Me.GetType(), "Title"), True, TextAlignment.MiddleLeft, FormatType.String, "", 300, False, False, "", Nothing, "")
            pgNews.AddColumn(LAYOUT_NAME, ColDataIndex.Description.ToString(), ColDataIndex.Description, ResourceManager.GetResourceString(Me.GetType(), "Description"), True, TextAlignment.MiddleLeft, FormatType.String, "", 400, False, False, "", Nothing, "")
        End Sub

        Private Sub LoadStories()
            ' Clearing first keeps rows from doubling when NewsComplete reads the whole list
            ' again.
            pgNews.ClearRows()
            For Each loStory As NewsStory In moNewsData.Stories
                AddStory(loStory)
            Next
        End Sub

        Private Sub AddStory(ByVal poStory As NewsStory)
            ' A skipped story does not use up an arrival number.
            If poStory Is Nothing OrElse poStory.Deleted Then Exit Sub
            mlArrival += 1
            Dim dtCreated As Object = Nothing
            ' A missing or empty creation date is stored as Nothing, so the cell stays blank;
            ' otherwise the local time is shown.
            If poStory.DateCreated IsNot Nothing AndAlso Not poStory.DateCreated.IsEmpty Then dtCreated = poStory.DateCreated.LocalDate
            pgNews.AddRow(New Object() {poStory.ID, mlArrival, dtCreated, poStory.Author, poStory.Title, poStory.Description})
        End Sub

        ''' <summary>Newest first: by arrival, or by creation time.</summary>
        Private Sub SetView()
            Dim loLayout As PerfGridLayout = pgNews(LAYOUT_NAME)
            If loLayout IsNot Nothing Then
                ' Clearing first leaves exactly one sort column, so switching views never sorts by
                ' both columns.
                loLayout.SortedColumns.Clear()
                ' Any view other than StoryByCreated sorts by Arrived.
                Dim loCol As PerfGridColumn = loLayout.Columns.Item(If(menNewsView = NewsViewType.StoryByCreated, ColDataIndex.Created, ColDataIndex.Arrived).ToString())
                loCol.SortDirection = SortDirection.Descending
                loLayout.SortedColumns.Add(loCol)
                pgNews.SortColumn(loCol, SortDirection.Descending, False)
            End If
            ' The title reads "News - Latest" or "News - By Time Created", using the resource
            ' strings.
            RaiseEvent ViewDescription(String.Format("{0} - {1}", ResourceManager.GetResourceString(Me.GetType(), "News"),
                                                     ResourceManager.GetResourceString(Me.GetType(), If(menNewsView = NewsViewType.StoryByCreated, "By Time Created", "Latest"))))
        End Sub

        ''' <summary>
        ''' The stories of the subscription's snapshot raise no event each: the list is read again at its end,
        ''' on the grid's thread (under Mono the grid can have its window before this control has).
        ''' </summary>
        Private Sub moNewsData_NewsComplete() Handles moNewsData.NewsComplete
            ' LoadStories clears the grid and refills it, numbering every story again from the
            ' current counter.
            GUIInvoke(pgNews, New MethodInvoker(AddressOf LoadStories), Nothing, False)
        End Sub

        Private Sub moNewsData_NewsStory(ByVal poStory As NewsStory) Handles moNewsData.NewsStory
            ' The lambda captures this story, and the row is added on the grid's thread.
            GUIInvoke(pgNews, New MethodInvoker(Sub() AddStory(poStory)), Nothing, False)
        End Sub

    End Class
End Namespace
