Imports System.Xml
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration

Namespace FastBoard.Config
    ''' <summary>
    ''' The holder class for one or more <see cref="ViewConfig">ViewConfigs</see>.
    ''' [FastBoard]/Options/Views - design attribute for the list of view configurations.
    ''' </summary>
    <Configurable("Views"), DALLEDEX.T4Screen2.Settings.SharedSettingsChanged(DALLEDEX.T4Screen2.Settings.SharedSettingsChangedCategory.FastBoardViews)>
    Friend Class ViewConfigs
        Implements APIPlus.ISettings, IList(Of ViewConfig), Configuration.IConfigurable

        Private moViews As New List(Of ViewConfig)
        Private moRaiseConfigurationChanged As Action
        Private mstrViewid As String
        ''' <summary>
        ''' A new id is made for each instance, so ObjectId is not stable across runs or between
        ''' separately built instances.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid.ToString

        Public Sub New(raiseconfigurationchanged As Action)
            Me.moRaiseConfigurationChanged = raiseconfigurationchanged
            moViews.Add(New ViewConfig("(view name)"))
        End Sub

#Region " XML Settings Support "

        ''' <summary>
        ''' Load settings from the xml node.  
        ''' </summary>
        Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            Dim oViewsNode As XmlNode
            Try
                ' The inner list is cleared directly rather than through Clear, so no placeholder
                ' is added here. When poNode is Nothing the list is left empty, and GetView later
                ' adds a placeholder on first use.
                moViews.Clear()
                If poNode IsNot Nothing Then
                    oViewsNode = poNode.SelectSingleNode("descendant-or-self::FASTViews")
                    If oViewsNode Is Nothing OrElse oViewsNode.HasChildNodes = False Then
                        ' A missing or childless FASTViews node seeds the system default view
                        ' instead of leaving the board with no layouts.
                        Call CreateSystemViews()
                    Else
                        ' This restores this holder's own settings, such as ViewID, from the
                        ' container node before its View children are read.
                        ConfigUtil.RestoreConfigSettings(Me, oViewsNode, False, ConfigContext.Default)
                        For Each oNode As XmlNode In oViewsNode.ChildNodes
                            ' Views saved as default views carry only a ViewName attribute and no
                            ' id, so they are rebuilt here with an empty id.
                            Dim strViewid As String = GetAttribute(oNode, "id", "")
                            Dim oView As New ViewConfig(strViewid, "")
                            ConfigUtil.RestoreConfigSettings(oView, oNode, False, ConfigContext.Default)
                            ' Views are added one at a time and the change callback is not raised.
                            ' If an exception occurs partway through, the views added so far
                            ' remain.
                            Me.Add(oView)
                        Next
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Save settings to the xml node.  
        ''' </summary>
        Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
            Dim oNodeList As XmlNodeList
            Dim oParent As XmlNode
            Try
                If poNode IsNot Nothing Then
                    ' Existing FASTViews output is removed first so that repeated saves do not
                    ' stack duplicate nodes.
                    oNodeList = poNode.SelectNodes("descendant-or-self::FASTViews")
                    oParent = Nothing
                    For Each oNode As XmlNode In oNodeList.Cast(Of XmlNode)().ToList()
                        If oNode Is poNode Then
                            poNode.RemoveAll()
                            oParent = poNode
                        ElseIf oNode.ParentNode IsNot Nothing Then
                            oNode.ParentNode.RemoveChild(oNode)
                        End If
                    Next
                    If oParent Is Nothing Then oParent = poNode.OwnerDocument.CreateElement("FASTViews")
                    ConfigUtil.SaveConfigSettings(Me, oParent, False, False, ConfigContext.Default, True)
                    ' The output is taken from the shared host's FASTViews list and written in
                    ' that list's order.
                    For Each oView As ViewConfig In T4Screen2.Settings.SharedSettingsHost.Instance.FASTViews
                        Dim oRpt As XmlElement = poNode.OwnerDocument.CreateElement("View")
                        oParent.AppendChild(oRpt)
                        ' A default view is written by name only, and none of its other settings
                        ' are stored. It is rebuilt from its template on load.
                        If oView.IsDefaultView() Then
                            oRpt.SetAttribute("ViewName", oView.ViewName)
                        Else
                            oRpt.SetAttribute("id", oView.ObjectId)
                            ConfigUtil.SaveConfigSettings(oView, oRpt, False, False, ConfigContext.Default, True)
                        End If
                    Next
                    ' Nothing is attached when no content was written. In that case HasSettings
                    ' finds no FASTViews node afterwards.
                    If IsEmptyXMLElement(oParent) = False AndAlso oParent IsNot poNode Then
                        poNode.AppendChild(oParent)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Returns True if a FASTViews node exists at or under poNode, even an empty one. A Nothing
        ''' node returns False.
        ''' </summary>
        Public Shared Function HasSettings(poNode As XmlNode) As Boolean
            Dim bReturn As Boolean
            If poNode IsNot Nothing Then
                Dim oNodeList As XmlNodeList
                oNodeList = poNode.SelectNodes("descendant-or-self::FASTViews")
                If oNodeList IsNot Nothing AndAlso oNodeList.Count > 0 Then
                    bReturn = True
                End If
            End If
            Return bReturn
        End Function

#End Region

#Region " IList(Of ViewConfig) Implementation "

        ''' <summary>
        ''' Find the view with the corresponding viewid in the collection.
        ''' </summary>
        ''' <param name="viewid">Object id used to gain access to the view.</param>
        Private Function TryGetView(viewid As String, ByRef oFoundView As ViewConfig) As Boolean
            Dim bReturn As Boolean = False
            Try
                ' The first view with a matching ObjectId wins, so with duplicate ids the earlier
                ' view is returned. If nothing matches, oFoundView is left as passed in.
                For Each view As ViewConfig In Me
                    If view.ObjectId.Equals(viewid) Then
                        oFoundView = view
                        bReturn = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Attempt to find the view based upon the supplied View ObjectId. If not, the first
        ''' view in the list is default if view is part of the collection.
        ''' </summary>
        ''' <param name="attemptview">The supplied ObjectId which may or may not be the object
        ''' id of a view in the collection.</param>
        ''' <returns>A view (or nothing) from the collection.</returns>
        Public Function GetView(attemptview As String) As ViewConfig
            Dim oReturn As ViewConfig = Nothing
            Try
                ' An empty list happens after loading with no node. A placeholder view is created,
                ' stored and returned so that callers always get a view.
                If Count = 0 Then
                    oReturn = New ViewConfig("(view name)")
                    Add(oReturn)
                Else
                    If TryGetView(attemptview, oReturn) = False Then
                        ' An unknown or stale id falls back to the first view rather than
                        ' returning Nothing. Nothing comes back only if an exception was traced.
                        oReturn = Item(0)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return oReturn
        End Function

        ''' <summary>
        ''' Add a view to the collection.
        ''' </summary>
        ''' <param name="item">A view to add.</param>
        Public Sub Add(item As ViewConfig) Implements ICollection(Of ViewConfig).Add
            Try
                ' Add and Insert do not raise the change callback, and callers must raise it if
                ' the editor needs to refresh.
                moViews.Add(item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Clear the collection.
        ''' </summary>
        Public Sub Clear() Implements ICollection(Of ViewConfig).Clear
            Try
                moViews.Clear()
                ' Clearing always leaves one placeholder view, so Count is 1 afterwards, not 0.
                moViews.Add(New ViewConfig("(view name)"))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Check the collection for the supplied item.
        ''' </summary>
        ''' <param name="item">The item to check for.</param>
        ''' <returns>Value indicating whether or not the item is in the collection.</returns>
        Public Function Contains(item As ViewConfig) As Boolean Implements ICollection(Of ViewConfig).Contains
            ' On a traced exception this returns the type's default: False here, and 0 for Count
            ' and IndexOf.
            Try
                Return moViews.Contains(item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Function

        ''' <summary>
        ''' Copy the collection to the specified array.
        ''' </summary>
        ''' <param name="array">The array to populate.</param>
        ''' <param name="arrayIndex">Where in the array to begin.</param>
        Public Sub CopyTo(array() As ViewConfig, arrayIndex As Integer) Implements ICollection(Of ViewConfig).CopyTo
            Try
                moViews.CopyTo(array, arrayIndex)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Get the count of items in the collection.
        ''' </summary>
        Public ReadOnly Property Count As Integer Implements ICollection(Of ViewConfig).Count
            Get
                Try
                    Return moViews.Count
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Always returns false as the list is not readonly.
        ''' </summary>
        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of ViewConfig).IsReadOnly
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Move the view down the list.
        ''' </summary>
        ''' <param name="viewconfig">The view to move down.</param>
        Public Sub MoveDown(viewconfig As ViewConfig)
            If viewconfig IsNot Nothing Then
                ' The position is looked up in the shared host's FASTViews list, and the move is
                ' applied to this list. The last view is left where it is.
                Dim intIndex As Integer = T4Screen2.Settings.SharedSettingsHost.Instance.FASTViews.IndexOf(viewconfig)
                If intIndex < T4Screen2.Settings.SharedSettingsHost.Instance.FASTViews.Count - 1 Then
                    moViews.Remove(viewconfig)
                    moViews.Insert(intIndex + 1, viewconfig)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Move the view up the list.
        ''' </summary>
        ''' <param name="viewconfig">The view to move up.</param>
        Public Sub MoveUp(viewconfig As ViewConfig)
            If viewconfig IsNot Nothing Then
                ' The first view cannot move further up, so an index of 0 leaves the order
                ' unchanged.
                Dim intIndex As Integer = T4Screen2.Settings.SharedSettingsHost.Instance.FASTViews.IndexOf(viewconfig)
                If intIndex > 0 Then
                    moViews.Remove(viewconfig)
                    moViews.Insert(intIndex - 1, viewconfig)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Remove the supplied view from the collection.
        ''' </summary>
        ''' <param name="item">The item to remove.</param>
        ''' <returns>Value indicating whether or not the item was successfully removed.</returns>
        Public Function Remove(item As ViewConfig) As Boolean Implements ICollection(Of ViewConfig).Remove
            Dim bReturn As Boolean = False
            Try
                bReturn = moViews.Remove(item)
                ' Removing the last view puts a placeholder back, so at least one view always
                ' remains.
                If moViews.Count = 0 _
                Then moViews.Add(New ViewConfig("(view name)"))
                ' The change callback runs whether or not the item was found.
                If moRaiseConfigurationChanged IsNot Nothing Then moRaiseConfigurationChanged()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Get the enumerator for the collection.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of ViewConfig) Implements IEnumerable(Of ViewConfig).GetEnumerator
            Return moViews.GetEnumerator
        End Function

        ''' <summary>
        ''' Get the index of the supplied item.
        ''' </summary>
        ''' <param name="item">The item to check.</param>
        ''' <returns>The index of the item in the collection.</returns>
        Public Function IndexOf(item As ViewConfig) As Integer Implements IList(Of ViewConfig).IndexOf
            Try
                Return moViews.IndexOf(item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Function

        ''' <summary>
        ''' Insert the item at the index.
        ''' </summary>
        ''' <param name="index">Where to insert the item.</param>
        ''' <param name="item">The item to insert.</param>
        Public Sub Insert(index As Integer, item As ViewConfig) Implements IList(Of ViewConfig).Insert
            Try
                moViews.Insert(index, item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Get the item at the index.
        ''' </summary>
        ''' <param name="index">Which item to return.</param>
        ''' <returns>The item at the index.</returns>
        Default Public Property Item(index As Integer) As ViewConfig Implements IList(Of ViewConfig).Item
            Get
                Try
                    ' An out-of-range index is traced and Nothing is returned rather than the
                    ' exception being thrown.
                    Return moViews(index)
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End Get
            Set(value As ViewConfig)
                Try
                    moViews(index) = value
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Remove the item at the index.
        ''' </summary>
        ''' <param name="index">The index of the item to remove.</param>
        Public Sub RemoveAt(index As Integer) Implements IList(Of ViewConfig).RemoveAt
            Try
                ' Same rule as Remove: at least one view is kept. Unlike Remove, no change
                ' callback is raised here, and an out-of-range index is traced and ignored.
                moViews.RemoveAt(index)
                If moViews.Count = 0 Then moViews.Add(New ViewConfig("(view name)"))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Enumerator - required by interface.
        ''' </summary>
        ''' <returns>Enumerator.</returns>
        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
            Return moViews.GetEnumerator
        End Function

#End Region

        ''' <summary>
        ''' FilterProperty returns True for this property name only.
        ''' </summary>
        <Configuration.PropertyConfig("ViewID", "The unique id of the view being used for the options sheet.")>
        Public Property ViewID() As String
            Get
                Return mstrViewid
            End Get
            Set(value As String)
                mstrViewid = value
            End Set
        End Property

        ''' <summary>
        ''' Add a new view to the configuration list.
        ''' </summary>
        <Configuration.PropertyConfig("Add View", "<h4>CREATE A NEW VIEW</h4><hr> Select the desired template and click Ok.",
        CustomEditor:="AddFASTViewEditor", Restorable:=False)>
        Public Property AddView() As String
            Get
                ' The getter returns a fixed prompt, and the setter discards its value. The custom
                ' editor does the work, and Restorable False keeps this property out of restore.
                Return "Select Template..."
            End Get
            Set(ByVal Value As String)
            End Set
        End Property

        Private Sub CreateDefaultView()
            Try
                T4Screen2.Settings.SharedSettingsHost.Instance.FASTViews.Add(New ViewConfig("(view name)"))
                ' Views created here go into the shared host's list, not directly into this
                ' instance. The callback lets listeners pick up the change.
                If moRaiseConfigurationChanged IsNot Nothing Then moRaiseConfigurationChanged()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub CreateSystemViews()
            Try
                T4Screen2.Settings.SharedSettingsHost.Instance.FASTViews.Add(New SystemViews.ViewConfigDefault)
                If moRaiseConfigurationChanged IsNot Nothing Then moRaiseConfigurationChanged()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function ToString() As String
            ' The text shown in the options grid is looked up as a resource for this type.
            Return ResourceManager.GetResourceString(Me.GetType, "Click to edit...")
        End Function

        Public ReadOnly Property Category() As String Implements Configuration.IConfigurable.Category
            Get
                Return "Options.FAST Board.Views"
            End Get
        End Property

        Public Function FilterProperty(propertyname As String) As Boolean Implements Configuration.IConfigurable.FilterProperty
            Dim bReturn As Boolean = False
            If propertyname = "ViewID" Then bReturn = True

            Return bReturn
        End Function

        Public Function IsEnabled(propertyName As String) As Boolean Implements Configuration.IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId() As String Implements Configuration.IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName() As String Implements Configuration.IConfigurable.ObjectName
            Get
                Return "Views"
            End Get
        End Property
    End Class
End Namespace
