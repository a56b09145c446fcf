' Holds the portfolio analysis views as an ordered list plus a dictionary keyed by each view's
' ObjectId, and exposes them to the options framework through IConfigurable. LoadSettings clears
' both stores and rebuilds them from the PortfolioViews XML element, routing each restored view
' through Add, or creates the system views when that element is missing or empty. SaveSettings
' writes a fresh PortfolioViews element from the shared settings host's PortfolioViews, skipping
' default views. Add, Insert, the indexer setter, Remove and RemoveAt keep the list and the
' dictionary in step, with ForgetView dropping an id only while it still maps to the departing
' view. ViewConfigDisplayWrapper wraps a single view so it can be shown and edited as its own
' configurable object.
Imports System.Xml
Imports System.ComponentModel
Imports System.Drawing.Design
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings
Imports System.Collections.Generic

Namespace Portfolio.Config
    ''' <summary>
    ''' Presents one ViewConfig as a standalone configurable item under the same category and
    ''' shared-settings change category as the collection.
    ''' </summary>
    <ConfigurableAttribute("Views")>
    <T4Screen2.Settings.SharedSettingsChanged(T4Screen2.Settings.SharedSettingsChangedCategory.SheetViews)>
    Public Class ViewConfigDisplayWrapper
        Implements IConfigurable

        Private moViewConfig As ViewConfig

        ''' <summary>
        ''' A Nothing argument is ignored and leaves the field Nothing, so View must be set before
        ''' ToString or ObjectId is used, since both dereference it.
        ''' </summary>
        Public Sub New(config As ViewConfig)
            If config IsNot Nothing Then
                moViewConfig = config
            End If
        End Sub

        ''' <summary>
        ''' Restorable is False, so the wrapped view is not read back through this property.
        ''' </summary>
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

        'Implementing IConfigurable
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "Options.Portfolio Analysis.Views"
            End Get
        End Property

        ''' <summary>
        ''' No property is filtered and every property is enabled.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                ' The wrapper reports its view's id, so the wrapper and the view it wraps share
                ' one identity.
                Return moViewConfig.ObjectId
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return ""
            End Get
        End Property

    End Class

    <ConfigurableAttribute("Views"), T4Screen2.Settings.SharedSettingsChanged(T4Screen2.Settings.SharedSettingsChangedCategory.SheetViews)>
    Friend Class ViewConfigs
        Implements APIPlus.ISettings
        'An ordered collection of view configs
        Implements System.Collections.Generic.IList(Of ViewConfig)
        Implements IConfigurable

        ''' <summary>
        ''' The list fixes display and save order; the dictionary gives id lookup, and every mutator
        ''' below updates both.
        ''' </summary>
        Private moViews As New List(Of ViewConfig)
        Private mdicViews As New Dictionary(Of String, ViewConfig)
        ''' <summary>
        ''' Shared across all instances and created on first read of Default, so every collection
        ''' falls back to the same placeholder object.
        ''' </summary>
        Private Shared moDefaultView As ViewConfig
        ''' <summary>
        ''' May be Nothing; every call site checks before invoking it.
        ''' </summary>
        Private moRaiseConfigurationChanged As System.Action
        Private mstrViewid As String
        ''' <summary>
        ''' A new GUID per instance, so each collection has its own id, and it is not written by
        ''' SaveSettings.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid.ToString

        Public Sub New(raiseconfigurationchanged As System.Action)
            moRaiseConfigurationChanged = raiseconfigurationchanged
        End Sub

        Public ReadOnly Property [Default] As ViewConfig
            Get
                ' Built lazily; it is never put in moViews or mdicViews.
                If moDefaultView Is Nothing Then
                    moDefaultView = New ViewConfig("(view name)")
                End If
                Return moDefaultView
            End Get
        End Property

        ''' <summary>
        ''' With poNode Nothing the method only empties the collection and adds nothing.
        ''' </summary>
        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            Try
                ' Both the ordered list and the id dictionary are cleared here.
                moViews.Clear()
                mdicViews.Clear()
                If poNode IsNot Nothing Then
                    ' The descendant-or-self axis finds the element whether poNode is the
                    ' PortfolioViews element itself or an ancestor of it.
                    Dim viewscollectionnode = poNode.SelectSingleNode("descendant-or-self::PortfolioViews")
                    If viewscollectionnode Is Nothing OrElse Not viewscollectionnode.HasChildNodes Then
                        'This is a new configuration and needs to be set up with a system views
                        CreateSystemViews()
                        Exit Sub
                    End If
                    ' Restores the collection's own properties, such as ViewID, from the
                    ' collection element before the child views are read.
                    RestoreConfigSettings(Me, viewscollectionnode, False, ConfigContext.Default)
                    For Each childnode As XmlNode In viewscollectionnode.ChildNodes
                        Dim idurl = GetAttribute(childnode, "id", "")
                        Dim viewconfig As New ViewConfig("(view name)")
                        RestoreConfigSettings(viewconfig, childnode, False, ConfigContext.Default)
                        ' Going through Add means a later child with the same id replaces an
                        ' earlier one and moves to the end of the list.
                        Add(viewconfig)
                    Next
                End If
            Catch ex As System.Exception
                ' Any failure is traced and swallowed, leaving whatever views were added before
                ' it.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
            Try
                If poNode IsNot Nothing Then
                    ' Existing PortfolioViews elements below poNode are removed first so repeated
                    ' saves do not pile up duplicate elements; poNode itself is kept even if it is
                    ' one.
                    Dim nodes = poNode.SelectNodes("descendant-or-self::PortfolioViews")
                    For Each node As XmlNode In nodes
                        If node IsNot poNode Then node.ParentNode.RemoveChild(node)
                    Next
                    Dim viewscollectionnode = poNode.OwnerDocument.CreateElement("PortfolioViews")

                    ' Views are read from the shared settings host rather than from this
                    ' instance's list.
                    For Each portfolioview In SharedSettingsHost.Instance.PortfolioViews
                        'Don't save the default view
                        If Not portfolioview.IsDefaultView Then
                            Dim viewnode As XmlElement = poNode.OwnerDocument.CreateElement("View")
                            viewnode.SetAttribute("id", portfolioview.ObjectId)
                            viewscollectionnode.AppendChild(viewnode)
                            ' The id attribute is set on the element before SaveConfigSettings
                            ' writes the view's properties into it.
                            SaveConfigSettings(portfolioview, viewnode, False, False, ConfigContext.Default, True)
                        End If
                    Next
                    ' The collection element is attached only when it has content, so saving
                    ' nothing but default views leaves no PortfolioViews element.
                    If Not IsEmptyXMLElement(viewscollectionnode) Then
                        poNode.AppendChild(viewscollectionnode)
                    End If
                End If
            Catch ex As System.Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Shared Function HasSettings(poNode As System.Xml.XmlNode) As Boolean
            Dim hasNode As Boolean = False
            If poNode IsNot Nothing Then
                ' An empty PortfolioViews element still counts as settings here, although
                ' LoadSettings treats an empty one as a new configuration.
                Dim nodes = poNode.SelectNodes("descendant-or-self::PortfolioViews")
                If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
                    hasNode = True
                End If
            End If
            Return hasNode
        End Function

        Private Function TryGetView(viewid As String, ByRef viewconfig As ViewConfig) As Boolean
            Dim bReturn As Boolean = False
            Try
                ' Guards the dictionary, which throws on a Nothing key; a Nothing id simply
                ' reports not found.
                If viewid IsNot Nothing Then
                    bReturn = mdicViews.TryGetValue(viewid, viewconfig)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bReturn
        End Function

        Public Function GetView(viewid As String) As ViewConfig
            Dim viewconfig As ViewConfig = Nothing
            Try
                ' Fallback order: the view stored under the id, then the first listed view, then
                ' the shared Default.
                If Not TryGetView(viewid, viewconfig) Then
                    If moViews.Count > 0 Then
                        viewconfig = moViews(0)
                    Else
                        viewconfig = [Default]
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return viewconfig
        End Function

        Public Sub Add(item As ViewConfig) Implements ICollection(Of ViewConfig).Add
            Try
                Dim ov As ViewConfig = Nothing
                ' Adding a view whose id is already stored replaces it: with [A, B, C] and a new
                ' B' under B's id, the result is [A, C, B'].
                If mdicViews.TryGetValue(item.ObjectId, ov) Then
                    moViews.Remove(ov)
                End If
                moViews.Add(item)
                mdicViews(item.ObjectId) = item
            Catch ex As Exception
                ' A Nothing item fails on item.ObjectId; the error is traced and nothing is added.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub Clear() Implements ICollection(Of ViewConfig).Clear
            Try
                moViews.Clear()
                mdicViews.Clear()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub CopyTo(array() As ViewConfig, arrayIndex As Integer) Implements ICollection(Of ViewConfig).CopyTo
            Try
                ' A too-small array or bad index is traced here rather than thrown to the caller.
                moViews.CopyTo(array, arrayIndex)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection(Of ViewConfig).Count
            Get
                Try
                    Return moViews.Count
                Catch ex As Exception
                    ' After a traced exception the getter ends without a Return and yields 0.
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of ViewConfig).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public Sub MoveDown(viewconfig As ViewConfig)
            If viewconfig IsNot Nothing Then
                ' The index is taken from the shared host's PortfolioViews, then the move is
                ' applied to this list; with index 1 of 4 the view is reinserted at 2.
                Dim i As Integer = T4Screen2.Settings.SharedSettingsHost.Instance.PortfolioViews.IndexOf(viewconfig)
                ' A view already at the last index stays where it is.
                If i < T4Screen2.Settings.SharedSettingsHost.Instance.PortfolioViews.Count - 1 Then
                    moViews.Remove(viewconfig)
                    moViews.Insert(i + 1, viewconfig)
                End If
            End If
        End Sub

        Public Sub MoveUp(viewconfig As ViewConfig)
            If viewconfig IsNot Nothing Then
                Dim i As Integer = T4Screen2.Settings.SharedSettingsHost.Instance.PortfolioViews.IndexOf(viewconfig)
                ' A view at index 0, or one reported at -1, is not moved; ids are unchanged, so
                ' the dictionary needs no update.
                If i > 0 Then
                    moViews.Remove(viewconfig)
                    moViews.Insert(i - 1, viewconfig)
                End If
            End If
        End Sub

        Public Function Remove(item As ViewConfig) As Boolean Implements ICollection(Of ViewConfig).Remove
            Dim blnret As Boolean = False
            Try
                blnret = moViews.Remove(item)
                ' The dictionary entry is dropped only when the view was actually in the list.
                If blnret Then ForgetView(item)
                If moViews.Count = 0 Then
                    ' The list is never left empty; the placeholder is put only in the list, so
                    ' GetView reaches it through its first-view fallback.
                    moViews.Add(New ViewConfig("(view name)"))
                End If
                ' The callback runs even when the item was not found.
                If moRaiseConfigurationChanged IsNot Nothing Then
                    moRaiseConfigurationChanged()
                End If
            Catch ex As System.Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return blnret
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ViewConfig) Implements IEnumerable(Of ViewConfig).GetEnumerator
            Return moViews.GetEnumerator
        End Function

        Public Function IndexOf(item As ViewConfig) As Integer Implements IList(Of ViewConfig).IndexOf
            Try
                ' After a traced exception the function ends without a Return and yields 0.
                Return moViews.IndexOf(item)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Function

        Public Sub Insert(index As Integer, item As ViewConfig) Implements IList(Of ViewConfig).Insert
            Try
                moViews.Insert(index, item)
                If item IsNot Nothing Then
                    ' A Nothing item is put in the list but given no dictionary entry.
                    mdicViews(item.ObjectId) = item
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


        Default Public Property Item(index As Integer) As ViewConfig Implements IList(Of ViewConfig).Item
            Get
                Try
                    ' An out-of-range index is traced and the getter then returns Nothing.
                    Return moViews(index)
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End Get
            Set(value As ViewConfig)
                Try
                    Dim ov As ViewConfig = moViews(index)
                    moViews(index) = value
                    ' The old view is forgotten before the new one is keyed, so when both share an
                    ' id the new view is the entry that remains.
                    ForgetView(ov)
                    If value IsNot Nothing Then
                        mdicViews(value.ObjectId) = value
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End Set
        End Property

        Public Sub RemoveAt(index As Integer) Implements IList(Of ViewConfig).RemoveAt
            Try
                Dim ov As ViewConfig = moViews(index)
                moViews.RemoveAt(index)
                ' Like Remove, this keeps the list non-empty with a placeholder, but it does not
                ' invoke the change callback.
                ForgetView(ov)
                If moViews.Count = 0 Then
                    moViews.Add(New ViewConfig("(view name)"))
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Takes a view that left the list out of the id dictionary, unless another view now
        ''' stands under its id.
        ''' </summary>
        Private Sub ForgetView(poView As ViewConfig)
            Dim loStored As ViewConfig = Nothing
            ' The identity check matters when two views share an id: after Insert places X2 under
            ' X's id while X is still listed, removing X must leave X2 keyed.
            If poView IsNot Nothing AndAlso mdicViews.TryGetValue(poView.ObjectId, loStored) AndAlso loStored Is poView Then mdicViews.Remove(poView.ObjectId)
        End Sub

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Both enumerators walk the ordered list, so changing the collection during
            ' enumeration throws from the underlying List.
            Return moViews.GetEnumerator
        End Function

        ''' <summary>
        ''' Stored as given; nothing in this class checks it against the ids in mdicViews.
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

        <PropertyConfig("Add View", "<h4>CREATE A NEW VIEW</h4><hr> Select the desired template and click Ok.", Restorable:=False, CustomEditor:="AddPortfolioViewEditor")>
        Public Property AddView As String
            Get
                ' Always shows the same prompt text, and the setter discards any value, so this
                ' property carries no state.
                Return "Select Template..."
            End Get
            Set(value As String)
                'do nothing
            End Set
        End Property

        Private Sub CreateDefaultView()
            Try
                ' The placeholder goes to the shared host's PortfolioViews, not straight into this
                ' instance's list, and the change callback follows.
                SharedSettingsHost.Instance.PortfolioViews.Add(New ViewConfig("(view name)"))
                If moRaiseConfigurationChanged IsNot Nothing Then
                    moRaiseConfigurationChanged()
                End If
            Catch ex As System.Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub CreateSystemViews()
            Try

                ' The six system views are added in this fixed order, which becomes their display
                ' order, and a single change callback follows once all are added.
                SharedSettingsHost.Instance.PortfolioViews.Add(New Views.ViewConfigAll)

                SharedSettingsHost.Instance.PortfolioViews.Add(New Views.ViewConfigAdvanced)

                SharedSettingsHost.Instance.PortfolioViews.Add(New Views.ViewConfigBasic)

                SharedSettingsHost.Instance.PortfolioViews.Add(New Views.ViewConfigSimple)

                SharedSettingsHost.Instance.PortfolioViews.Add(New Views.ViewConfigSkew)

                SharedSettingsHost.Instance.PortfolioViews.Add(New Views.ViewConfigPositionEquity)

                If moRaiseConfigurationChanged IsNot Nothing Then
                    moRaiseConfigurationChanged()
                End If
            Catch ex As System.Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        'Implementing IConfigurable
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "Options.Portfolio Analysis.Views"
            End Get
        End Property

        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Dim blnret As Boolean = False
            ' Only the name ViewID returns True; every other property name returns False.
            If propertyname = "ViewID" Then
                blnret = True
            End If
            Return blnret
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                ' The per-instance GUID, so two collections never report the same id.
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Views"
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Shows a localized prompt looked up by this type and key instead of listing the
            ' views.
            Return ResourceManager.GetResourceString(Me.GetType(), "Click to edit...")
        End Function

        Public Function Contains(item As ViewConfig) As Boolean Implements ICollection(Of ViewConfig).Contains
            ' Checks the ordered list, not the id dictionary, so a different object with a
            ' matching id is not found.
            Return moViews.Contains(item)
        End Function

    End Class

End Namespace
