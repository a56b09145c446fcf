''' <summary>
''' A Saved Window in the Saved Windows File - Note this does not contain in it any connection to the Form that is visible, rather it is
''' the settings that were saved for this window at one point in time, in fact if you saved two forms for one window, two Saved Windows Objects would exist
''' for it, this object contains those settings
''' </summary>
''' <remarks></remarks>
Public Class SavedWindow
    Private mstrUniqueID As String
    Private meT4ClientWindow As T4ClientWindow
    Private mstrText As String
    Private moNode As System.Xml.XmlNode
    Private meSavedWindowState As SavedWindowStateType = SavedWindowStateType.Undefined
    Private meLastWindowState As SavedWindowStateType = SavedWindowStateType.Undefined
    Private moXMLDoc As New System.Xml.XmlDocument
    Private mblnIsDefault As Boolean = False
    Public Event SavedWindowChanged(ByVal poSavedWindow As SavedWindow)
    Public Sub New(ByVal peWindow As T4ClientWindow, Optional ByVal poNode As System.Xml.XmlNode = Nothing)
        ' Each instance gets a new GUID, so two saves of one window stay distinct.
        mstrUniqueID = System.Guid.NewGuid.ToString
        meT4ClientWindow = peWindow
        moNode = poNode
    End Sub

    Public Sub New(ByVal poForm As frmCore, Optional ByVal pblnMinimumSettings As Boolean = False)
        mstrUniqueID = System.Guid.NewGuid.ToString
        If poForm IsNot Nothing Then
            With poForm
                meT4ClientWindow = poForm.ClientWindow
                Call Me.SaveSettings(poForm, pblnMinimumSettings)
                ' The field is set directly, so no "T" attribute is written and no event is raised
                ' during construction.
                mstrText = poForm.Text
            End With
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return mstrText
    End Function

    Public Sub SaveSettings(ByVal poForm As frmCore, Optional ByVal pblnMinimum As Boolean = False)
        If poForm IsNot Nothing Then
            ' Each call starts a fresh settings node and replaces any node held before.
            moNode = GlobalCore.Settings.SavedWindows.CreateSettingsNode()
            Call poForm.SaveSettings(moNode, pblnMinimum)
        End If
    End Sub

    Public ReadOnly Property Window() As T4ClientWindow
        Get
            Return meT4ClientWindow
        End Get
    End Property

    ''' <summary>
    ''' Get/set the text of the window this settings were saved against
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Text() As String
        Get
            Return mstrText
        End Get
        Set(ByVal value As String)
            ' Acts only on a real change. The value is also written to the node's "T" attribute,
            ' which is created through the node's own OwnerDocument if missing. This keeps the
            ' saved XML in step with Text.
            If value <> mstrText Then
                mstrText = value
                If Me.Node IsNot Nothing Then
                    Dim lonAttr As System.Xml.XmlAttribute = Me.Node.Attributes("T")
                    If lonAttr Is Nothing Then
                        lonAttr = Me.Node.OwnerDocument.CreateAttribute("T")
                        lonAttr.Value = mstrText
                        Me.Node.Attributes.Append(lonAttr)
                    Else
                        lonAttr.Value = mstrText
                    End If
                End If
                If Not mblnUpdating Then
                    RaiseEvent SavedWindowChanged(Me)
                Else
                    mblnChanges = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Get the XmlNode for the window's XML settings
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Node() As System.Xml.XmlNode
        Get
            Return moNode
        End Get
    End Property

    ''' <summary>
    ''' Gets and sets the saved window state type
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SavedWindowState() As SavedWindowStateType
        Get
            Return meSavedWindowState
        End Get
        Set(ByVal value As SavedWindowStateType)
            If meSavedWindowState <> value Then
                ' The old value is kept only when the state really changes, so LastWindowState is
                ' always the value just before the latest change.
                meLastWindowState = meSavedWindowState
                meSavedWindowState = value
                If Not mblnUpdating Then
                    RaiseEvent SavedWindowChanged(Me)
                Else
                    mblnChanges = True
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property LastWindowState() As SavedWindowStateType
        Get
            Return meLastWindowState
        End Get
    End Property

    Public Function ToArray() As Object()
        ' Upper bound 5 gives six slots, indices 0 to 5.
        Dim loWindows(5) As Object
        loWindows(0) = Me.UniqueID
        loWindows(1) = Me.IsDefault
        loWindows(2) = Me.Window
        loWindows(3) = GetEnumDescription(Me.Window.ToString)
        loWindows(4) = Me.Text
        loWindows(5) = Me
        Return loWindows
    End Function

#Region "IsDefault"
    Public ReadOnly Property UniqueID() As String
        Get
            Return mstrUniqueID
        End Get
    End Property

    Public Property IsDefault() As Boolean
        Get
            Return mblnIsDefault
        End Get
        Set(ByVal value As Boolean)
            If mblnIsDefault <> value Then
                mblnIsDefault = value
                If Not mblnUpdating Then
                    RaiseEvent SavedWindowChanged(Me)
                Else
                    mblnChanges = True
                End If
            End If
        End Set
    End Property
#End Region

#Region "Updating"
    Private mblnUpdating As Boolean = False
    Private mblnChanges As Boolean = False

    Public Sub BeginUpdate()
        mblnUpdating = True
    End Sub

    ''' <summary>
    ''' Batches do not nest: a single EndUpdate ends the batch even after several BeginUpdate calls.
    ''' Any number of changes made meanwhile produce one SavedWindowChanged here.
    ''' </summary>
    Public Sub EndUpdate()
        mblnUpdating = False
        If mblnChanges Then
            ' The flag is reset before the event is raised, so a change a handler makes afterwards
            ' is treated as new rather than lost.
            mblnChanges = False
            RaiseEvent SavedWindowChanged(Me)
        End If
    End Sub
#End Region
End Class
