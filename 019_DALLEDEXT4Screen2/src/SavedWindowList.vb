Imports System.Xml

''' <summary>
''' The saved window templates (Settings element "SavedWindows"): each entry holds the settings one
''' window had when it was saved. Quick and Manual entries are the defaults a new window of their
''' kind starts from (the Window Manager's "Defaults" tab); Saved entries are named templates.
''' </summary>
Public Class SavedWindowList
    Implements IEnumerable(Of SavedWindow)

    Public Event SavedWindowAdded(ByVal poSavedWindow As SavedWindow)
    Public Event SavedWindowChanged(ByVal poSavedWindow As SavedWindow)
    Public Event SavedWindowRemoved(ByVal poSavedWindow As SavedWindow)

    Private ReadOnly moList As New List(Of SavedWindow)
    Private ReadOnly moSync As New Object
    Private ReadOnly moXMLDoc As New XmlDocument

    ''' <summary>A new element of this list's document, for a window's settings.</summary>
    Public Function CreateSettingsNode() As XmlNode
        SyncLock moSync
            Return moXMLDoc.CreateElement("Window")
        End SyncLock
    End Function

    ''' <summary>Saves the form as the default of its kind, replacing the previous quick default.</summary>
    Public Sub AddQuick(ByVal poForm As frmCore, ByVal psText As String)
        If poForm Is Nothing Then Exit Sub
        For Each loOld As SavedWindow In ToList()
            If loOld.Window = poForm.ClientWindow AndAlso loOld.SavedWindowState = SavedWindowStateType.Quick Then
                Remove(loOld.UniqueID)
            End If
        Next
        Add(poForm, psText, SavedWindowStateType.Quick, True)
    End Sub

    ''' <summary>Saves the form as a named template; with no text the user is asked for a name.</summary>
    Public Sub AddSaved(ByVal poForm As frmCore, ByVal psText As String, ByVal poOwner As Form)
        If poForm Is Nothing Then Exit Sub
        Dim lsText As String = Trim(psText)
        If lsText = "" Then
            Dim lsDefault As String = poForm.Text
            lsText = Trim(InputBox(GetResourceString(GetType(SavedWindowList), "Name of the saved window"), GetResourceString(GetType(SavedWindowList), "Save Window"), lsDefault))
            If lsText = "" Then Exit Sub
        End If
        Add(poForm, lsText, SavedWindowStateType.Saved, False)
    End Sub

    ''' <summary>Adds a default window set up by hand in the Window Manager.</summary>
    Public Sub AddManual(ByVal poForm As frmCore, ByVal psText As String, ByVal poOwner As Form)
        If poForm Is Nothing Then Exit Sub
        Add(poForm, psText, SavedWindowStateType.Manual, True)
    End Sub

    Private Sub Add(ByVal poForm As frmCore, ByVal psText As String, ByVal peState As SavedWindowStateType, ByVal pblnDefault As Boolean)
        Dim loSW As New SavedWindow(poForm)
        loSW.BeginUpdate()
        If Trim(psText) <> "" Then loSW.Text = Trim(psText)
        loSW.SavedWindowState = peState
        If pblnDefault Then
            ' Only one default of a kind.
            For Each loOther As SavedWindow In ToList()
                If loOther.Window = loSW.Window AndAlso loOther.IsDefault Then loOther.IsDefault = False
            Next
        End If
        loSW.IsDefault = pblnDefault
        loSW.EndUpdate()
        AddItem(loSW)
    End Sub

    Private Sub AddItem(ByVal poSW As SavedWindow)
        SyncLock moSync
            moList.Add(poSW)
        End SyncLock
        AddHandler poSW.SavedWindowChanged, AddressOf OnSavedWindowChanged
        RaiseEvent SavedWindowAdded(poSW)
    End Sub

    Public Sub Remove(ByVal psUniqueID As String)
        Dim loSW As SavedWindow = Nothing
        SyncLock moSync
            loSW = moList.Find(Function(s) s.UniqueID = psUniqueID)
            If loSW IsNot Nothing Then moList.Remove(loSW)
        End SyncLock
        If loSW IsNot Nothing Then
            RemoveHandler loSW.SavedWindowChanged, AddressOf OnSavedWindowChanged
            RaiseEvent SavedWindowRemoved(loSW)
        End If
    End Sub

    Private Sub OnSavedWindowChanged(ByVal poSW As SavedWindow)
        RaiseEvent SavedWindowChanged(poSW)
    End Sub

    ''' <summary>The settings of the default saved window of that kind, or Nothing.</summary>
    Public Function GetDefaultWindowSettings(ByVal peWindow As T4ClientWindow) As XmlNode
        For Each loSW As SavedWindow In ToList()
            If loSW.Window = peWindow AndAlso loSW.IsDefault AndAlso loSW.Node IsNot Nothing Then
                Return loSW.Node.CloneNode(True)
            End If
        Next
        Return Nothing
    End Function

    Public ReadOnly Property Count As Integer
        Get
            SyncLock moSync
                Return moList.Count
            End SyncLock
        End Get
    End Property

    Private Function ToList() As List(Of SavedWindow)
        SyncLock moSync
            Return New List(Of SavedWindow)(moList)
        End SyncLock
    End Function

    ''' <summary>Each entry is an element "SW" with its kind, text, state and default flag and its settings as the child.</summary>
    Public Sub SaveSettings(ByVal poNode As XmlNode)
        If poNode Is Nothing Then Exit Sub
        For Each loSW As SavedWindow In ToList()
            If loSW.Node Is Nothing Then Continue For
            Dim loSWNode As XmlNode = poNode.OwnerDocument.CreateElement("SW")
            SaveAttribute(loSWNode, "Window", CLng(loSW.Window).ToString)
            SaveAttribute(loSWNode, "Text", loSW.Text)
            SaveAttribute(loSWNode, "State", CInt(loSW.SavedWindowState).ToString)
            SaveAttribute(loSWNode, "Default", loSW.IsDefault.ToString)
            loSWNode.AppendChild(poNode.OwnerDocument.ImportNode(loSW.Node, True))
            poNode.AppendChild(loSWNode)
        Next
    End Sub

    Public Sub LoadSettings(ByVal poNode As XmlNode)
        For Each loOld As SavedWindow In ToList()
            Remove(loOld.UniqueID)
        Next
        If poNode Is Nothing Then Exit Sub
        For Each loSWNode As XmlNode In poNode.SelectNodes("SW")
            Try
                Dim leWindow As T4ClientWindow = CType(CLng(GetAttribute(loSWNode, "Window", "0")), T4ClientWindow)
                Dim loSettings As XmlNode = Nothing
                If loSWNode.FirstChild IsNot Nothing Then
                    SyncLock moSync
                        loSettings = moXMLDoc.ImportNode(loSWNode.FirstChild, True)
                    End SyncLock
                End If
                Dim loSW As New SavedWindow(leWindow, loSettings)
                loSW.BeginUpdate()
                loSW.Text = GetAttribute(loSWNode, "Text", "")
                loSW.SavedWindowState = CType(CInt(GetAttribute(loSWNode, "State", "0")), SavedWindowStateType)
                loSW.IsDefault = CBool(GetAttribute(loSWNode, "Default", "False"))
                loSW.EndUpdate()
                AddItem(loSW)
            Catch ex As Exception
                Trace.WriteLine("SavedWindowList Error: " & ex.ToString, "Error")
            End Try
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("SavedWindows: {0}", Count)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of SavedWindow) Implements IEnumerable(Of SavedWindow).GetEnumerator
        Return ToList().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
