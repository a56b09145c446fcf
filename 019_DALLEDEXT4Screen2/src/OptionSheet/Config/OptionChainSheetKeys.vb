' Keeps the list of option-sheet views, saves and loads it as XML, and wraps one view so the
' settings editor can show it. ViewConfigs stores ViewConfig items in order behind IList. It loads
' them from a SheetViews element, or seeds five built-in views when none are stored. It writes
' them back but skips default views. Saving reads from SharedSettingsHost.Instance.SheetViews
' rather than the local list, and seeding also adds to that shared list. Clear, Remove and
' RemoveAt never leave the local list empty: a placeholder named "(view name)" takes the last
' slot, and many members trace and swallow exceptions.
Option Strict On
Imports DALLEDEX.T4Grid.Configuration
Imports System.Xml
Imports System.ComponentModel
Imports DALLEDEX.T4Screen2.Settings
Namespace OptionSheet.Config

    ''' <summary>
    ''' Shows one ViewConfig in the settings editor. Its display text is the view name and its
    ''' identity is the view's ObjectId. View is marked not restorable, and no property is filtered
    ''' out or disabled.
    ''' </summary>
    <Configurable("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.SheetViews)> Public Class ViewConfigDisplayWrapper
        Implements IConfigurable
        Private moViewConfig As ViewConfig

        Public Sub New(config As ViewConfig)
            ' A Nothing argument leaves the field unset, so ToString and ObjectId rely on View
            ' being assigned before they are used.
            If config IsNot Nothing Then
                moViewConfig = config
            End If
        End Sub

        <PropertyConfig("View", "", Restorable:=False)>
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

        ''' <summary>
        ''' Same category string as ViewConfigs, so the wrapper and the view list are grouped
        ''' together.
        ''' </summary>
        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.Option Sheets.Views"
            End Get
        End Property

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
                Return "" ' #AutoLoc
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Ordered collection of sheet views, which also acts as a configurable object and as the
    ''' ISettings persister for the SheetViews element. The constructor stores a callback that is
    ''' run after removals and after views are seeded or created.
    ''' </summary>
    <Configurable("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.SheetViews)> Friend Class ViewConfigs
        Implements APIPlus.ISettings, IList(Of ViewConfig), IConfigurable
        Private moViews As New List(Of ViewConfig)
        ''' <summary>
        ''' May be Nothing; every call site checks it first, so in that case changes are simply not
        ''' announced.
        ''' </summary>
        Private moRaiseConfigurationChanged As Action
        ''' <summary>
        ''' Backing store for ViewID, the id of the view currently used by the options sheet.
        ''' </summary>
        Private mstrViewid As String
        Private msConfigID As String = Guid.NewGuid.ToString 'must be generated @ start-up once - otherwise treated as diff config irrespective of object's content.

        Sub New(raiseconfigurationchanged As Action)
            moRaiseConfigurationChanged = raiseconfigurationchanged
        End Sub

#Region " ISettings "

        ''' <summary>
        ''' Rebuilds the list from XML. An absent or childless SheetViews element seeds the built-in
        ''' views. Otherwise, this object's own settings are restored first, then one ViewConfig per
        ''' child element.
        ''' </summary>
        Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            Try
                ' Cleared directly rather than through Clear, so no placeholder is added and a
                ' Nothing node leaves the list empty.
                moViews.Clear()
                If poNode IsNot Nothing Then
                    Dim loNode As XmlNode = poNode.SelectSingleNode("descendant-or-self::SheetViews")
                    ' A missing SheetViews element and an empty one both count as nothing stored.
                    If loNode Is Nothing OrElse Not loNode.HasChildNodes Then
                        'none stored or previous version, create system views (for 1st time users)
                        CreateSystemViews()
                    Else
                        ' Restores this object's own properties, such as ViewID, from the
                        ' SheetViews element before its View children are read.
                        ConfigUtil.RestoreConfigSettings(Me, loNode)
                        For Each loSheetView As XmlNode In loNode.ChildNodes
                            Dim loView As ViewConfig = Nothing
                            Dim strid As String = GetAttribute(loSheetView, "id")
                            ' Children without a non-blank id attribute are skipped. Three View
                            ' children where one has a blank id therefore load as two views, each
                            ' built from its id and then filled from its stored settings.
                            If Not String.IsNullOrWhiteSpace(strid) Then
                                loView = New ViewConfig(strid)
                                ConfigUtil.RestoreConfigSettings(loView, loSheetView)
                                Add(loView)
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' A failure part-way through keeps whatever views were already added before it.
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Replaces any stored SheetViews data under the node with the current settings and every
        ''' non-default view from the shared host list.
        ''' </summary>
        Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
            Try
                If poNode IsNot Nothing Then
                    ' Every SheetViews element at or below the node is deleted first so repeated
                    ' saves do not pile up copies. When the node is itself SheetViews, it is
                    ' emptied in place instead.
                    Dim loNodeList As XmlNodeList = poNode.SelectNodes("descendant-or-self::SheetViews")
                    Dim loNode As XmlNode
                    For Each loNode In loNodeList
                        If loNode Is poNode Then
                            poNode.RemoveAll()
                        ElseIf loNode.ParentNode IsNot Nothing Then
                            loNode.ParentNode.RemoveChild(loNode)
                        End If
                    Next
                    ' Writes straight into the node when it is already SheetViews; otherwise
                    ' builds a new element that is attached only after it has content.
                    If poNode.Name = "SheetViews" Then
                        loNode = poNode
                    Else
                        loNode = poNode.OwnerDocument.CreateElement("SheetViews")
                    End If
                    ConfigUtil.SaveConfigSettings(Me, loNode)
                    ' Each saved view becomes a View element whose id attribute holds its
                    ' ObjectId, matching the id attribute LoadSettings reads back.
                    For Each loView As ViewConfig In SharedSettingsHost.Instance.SheetViews
                        If Not loView.IsDefaultView Then
                            Dim loViewNode As XmlElement = poNode.OwnerDocument.CreateElement("View")
                            loViewNode.SetAttribute("id", loView.ObjectId)
                            loNode.AppendChild(loViewNode)
                            ConfigUtil.SaveConfigSettings(loView, loViewNode)
                        End If
                    Next
                    ' An empty new SheetViews element is not appended, so the next load sees no stored
                    ' views and creates the standard layouts.
                    If loNode IsNot poNode AndAlso Not IsEmptyXMLElement(loNode) Then poNode.AppendChild(loNode)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' True when any SheetViews element exists at or below the node, even an empty one, though
        ''' LoadSettings treats an empty element as nothing stored.
        ''' </summary>
        Public Shared Function HasSettings(poNode As XmlNode) As Boolean
            Dim blnHasSettings As Boolean = False
            If poNode IsNot Nothing Then
                Dim loList As XmlNodeList = poNode.SelectNodes("descendant-or-self::SheetViews")
                If loList IsNot Nothing AndAlso loList.Count > 0 Then
                    blnHasSettings = True
                End If
            End If
            Return blnHasSettings
        End Function
#End Region

#Region " Methods "
        ''' <summary>
        ''' Linear scan in list order that returns the first view whose ObjectId equals the id with
        ''' an ordinal, case-sensitive comparison. When nothing matches, viewconfig keeps the value
        ''' the caller passed in. An exception during the scan is traced and reported as not found.
        ''' </summary>
        Public Function TryGetView(viewid As String, ByRef viewconfig As ViewConfig) As Boolean
            Dim blnFound As Boolean
            Try
                For Each loView As ViewConfig In Me
                    If loView.ObjectId.Equals(viewid) Then
                        viewconfig = loView
                        blnFound = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
            Return blnFound
        End Function
        'method for getting view (we cannot have null value, applying fallbacks or creating a skeleton view is required)
        Public Function GetView(viewid As String) As ViewConfig
            ' With views A and B and an unknown id, A is returned. With no views, a new
            ' placeholder is added and returned. The result is Nothing only if an exception is
            ' traced.
            Dim lo As ViewConfig = Nothing
            Try
                'if none created in the config, add an empty template (for 1st time uses)
                If Count = 0 Then
                    lo = New ViewConfig("(view name)")
                    Add(lo)
                Else
                    'if ref cannot be resolved by id, set ref to first view
                    If Not TryGetView(viewid, lo) Then
                        lo = Me(0)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
            Return lo
        End Function
#End Region

#Region " IList "
        ''' <summary>
        ''' Accepts Nothing and duplicates as given and does not run the change callback.
        ''' </summary>
        Public Sub Add(item As ViewConfig) Implements ICollection(Of ViewConfig).Add
            Try
                moViews.Add(item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub
        Public Sub Clear() Implements ICollection(Of ViewConfig).Clear
            Try
                moViews.Clear()
                ' Clear leaves exactly one placeholder view, so Me(0) and GetView's fallback still
                ' have something to return.
                moViews.Add(New ViewConfig("(view name)"))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub
        ''' <summary>
        ''' On an exception this falls through and returns False; IndexOf, Count and the Item getter
        ''' likewise return their type's default.
        ''' </summary>
        Public Function Contains(item As ViewConfig) As Boolean Implements ICollection(Of ViewConfig).Contains
            Try
                Return moViews.Contains(item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Function

        Public Sub CopyTo(array() As ViewConfig, arrayIndex As Integer) Implements ICollection(Of ViewConfig).CopyTo
            Try
                moViews.CopyTo(array, arrayIndex)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub
        Public ReadOnly Property Count As Integer Implements ICollection(Of ViewConfig).Count
            Get
                Try
                    Return moViews.Count
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex)
                End Try
            End Get
        End Property
        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of ViewConfig).IsReadOnly
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Takes the position from the shared host list, then removes the view from this list and
        ''' reinserts it one slot later. A view at index 1 of three ends at index 2, and the last
        ''' view stays put. A view missing from the shared list gives index -1, which passes the
        ''' check and inserts it at index 0. No callback is run and exceptions propagate.
        ''' </summary>
        Public Sub MoveDown(viewconfig As ViewConfig)
            If viewconfig IsNot Nothing Then
                Dim intindex As Integer = SharedSettingsHost.Instance.SheetViews.IndexOf(viewconfig)
                If intindex < SharedSettingsHost.Instance.SheetViews.Count - 1 Then
                    moViews.Remove(viewconfig)
                    moViews.Insert(intindex + 1, viewconfig)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Mirror of MoveDown: a view at index 2 moves to index 1. Index 0, or -1 for a view
        ''' missing from the shared list, leaves the list unchanged.
        ''' </summary>
        Public Sub MoveUp(viewconfig As ViewConfig)
            If viewconfig IsNot Nothing Then
                Dim intindex As Integer = SharedSettingsHost.Instance.SheetViews.IndexOf(viewconfig)
                If intindex > 0 Then
                    moViews.Remove(viewconfig)
                    moViews.Insert(intindex - 1, viewconfig)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Removing the only view is immediately replaced by a placeholder, so Count never drops to
        ''' zero here.
        ''' </summary>
        Public Function Remove(item As ViewConfig) As Boolean Implements ICollection(Of ViewConfig).Remove
            Dim blnRemoved As Boolean
            Try
                blnRemoved = moViews.Remove(item)
                If moViews.Count = 0 Then
                    moViews.Add(New ViewConfig("(view name)"))
                End If
                ' Runs even when the item was not found and nothing was removed.
                If moRaiseConfigurationChanged IsNot Nothing Then moRaiseConfigurationChanged()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
            Return blnRemoved
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ViewConfig) Implements IList(Of ViewConfig).GetEnumerator
            Return moViews.GetEnumerator()
        End Function
        Public Function IndexOf(item As ViewConfig) As Integer Implements IList(Of ViewConfig).IndexOf
            Try
                Return moViews.IndexOf(item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Function
        Public Sub Insert(index As Integer, item As ViewConfig) Implements IList(Of ViewConfig).Insert
            Try
                moViews.Insert(index, item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Public Default Property Item(index As Integer) As ViewConfig Implements IList(Of ViewConfig).Item
            Get
                Try
                    Return moViews(index)
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex)
                End Try
            End Get
            Set(value As ViewConfig)
                Try
                    moViews(index) = value
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Keeps the same at-least-one-view rule as Remove but, unlike Remove, does not run the
        ''' change callback.
        ''' </summary>
        Public Sub RemoveAt(index As Integer) Implements IList(Of ViewConfig).RemoveAt
            Try
                moViews.RemoveAt(index)
                If moViews.Count = 0 Then
                    moViews.Add(New ViewConfig("(view name)"))
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moViews.GetEnumerator
        End Function
#End Region

#Region " CONFIG "
        ''' <summary>
        ''' Hidden by FilterProperty below, yet still saved and restored with this object's settings
        ''' on the SheetViews element.
        ''' </summary>
        <PropertyConfig("ViewID", "The unique id of the view being used for the options sheet.")>
        Public Property ViewID As String
            Get
                Return mstrViewid
            End Get
            Set(value As String)
                mstrViewid = value
            End Set
        End Property

        ''' <summary>
        ''' Reads always return a fixed prompt and writes are discarded, so the value is never
        ''' stored. Editing goes through the named custom editor, and Restorable is False so loading
        ''' does not touch it.
        ''' </summary>
        <PropertyConfig("Add View", "<h4>CREATE A NEW VIEW</h4><hr> Select the desired template and click Ok.", CustomEditor:="AddSheetViewEditor", Restorable:=False)>
        Public Property AddView As String
            Get
                Return "Select Template..."
            End Get
            Set(value As String)

            End Set
        End Property

        ''' <summary>
        ''' Appends a placeholder view to the shared host list, then runs the change callback.
        ''' </summary>
        Private Sub CreateNewView()
            Try
                SharedSettingsHost.Instance.SheetViews.Add(New ViewConfig("(view name)"))
                If moRaiseConfigurationChanged IsNot Nothing Then moRaiseConfigurationChanged()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Adds the five built-in views to the shared host list in this fixed order, then runs the
        ''' change callback once for the whole batch.
        ''' </summary>
        Private Sub CreateSystemViews()
            Try
                'add system views
                SharedSettingsHost.Instance.SheetViews.Add(New ViewConfigInventory())
                SharedSettingsHost.Instance.SheetViews.Add(New ViewConfigSettleInfo())
                SharedSettingsHost.Instance.SheetViews.Add(New ViewConfigTheo())
                SharedSettingsHost.Instance.SheetViews.Add(New ViewConfigTradingCompact())
                SharedSettingsHost.Instance.SheetViews.Add(New ViewConfigTradingFull())
                If moRaiseConfigurationChanged IsNot Nothing Then moRaiseConfigurationChanged()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.Option Sheets.Views"
            End Get
        End Property

        ''' <summary>
        ''' ViewID is the only property name that returns True.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            If propertyname = "ViewID" Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        ''' <summary>
        ''' Generated once per instance, so every save in this run reports the same id no matter how
        ''' the view list changes.
        ''' </summary>
        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Views"
            End Get
        End Property

        ''' <summary>
        ''' Display text is the localized "Click to edit..." resource rather than anything drawn
        ''' from the views.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ResourceManager.GetResourceString(Me.GetType, "Click to edit...")
        End Function

#End Region

    End Class

End Namespace
