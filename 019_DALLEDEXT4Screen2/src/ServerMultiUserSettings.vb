Imports System.IO
Imports System.Xml

''' <summary>
''' A helper class that will request multiple settings files
''' </summary>
''' <remarks>
'''  Uses hard-coded user settings file suffixes as loadextension per LoadEx2 separated temporarily by ' ' whitespace
'''  <seealso cref="T4.APIPlus.User.RequestUserSettings"/>
'''  <seealso cref="T4.APIPlus.User.GetUserSettings"/>
''' </remarks>
Public Class ServerMultiUserSettings
    Implements IEnumerable(Of XmlDocument)
    Implements IDisposable

    Public Event UserSettingsComplete(sender As Object, e As EventArgs)
    Private moUserSettingDocs As New Dictionary(Of String, XmlDocument)

    Private mstrLoadExUser As String = ""
    Private moRequestCompleteAction As System.Action(Of Boolean)
    Private moRequestFailedAction As System.Action

    Public Sub New(requestcompleteaction As System.Action(Of Boolean), requestfailedaction As System.Action)
        moRequestCompleteAction = requestcompleteaction
        moRequestFailedAction = requestfailedaction
    End Sub

    Private moRequestTimer As New Timer
    Private mbIsDisposed As Boolean = False

    Public Function RequestUserSettings(Optional loadexuser As String = "") As Boolean
        Try
            mstrLoadExUser = loadexuser

            ' Stays True, so a server request is sent, unless no loadex user is given and the
            ' initial settings were already received.
            Dim bMasterUser As Boolean = True
            If String.IsNullOrWhiteSpace(loadexuser) Then
                ' With the initial settings already held, the five documents come from memory and
                ' completion is reported at once, with no server request.
                If GlobalCore.Host.UserData.MasterUser.InitialSettingsReceived Then
                    ' Default LoadEx to Sniper Settings
                    bMasterUser = False
                    ' step 3 collect the settings (Sniper Settings [Primary/Secondary/Shared/SharedAuto]) Loaded via Late Bind or Loadex (bMasterUser)
                    moUserSettingDocs("Primary") = GlobalCore.Host.UserData.MasterUser.GetInitialSettings("Primary")
                    moUserSettingDocs("Secondary") = GlobalCore.Host.UserData.MasterUser.GetInitialSettings("Secondary")
                    moUserSettingDocs("Shared") = GlobalCore.Host.UserData.MasterUser.GetInitialSettings("Shared")
                    moUserSettingDocs("SharedAuto") = GlobalCore.Host.UserData.MasterUser.GetInitialSettings("SharedAuto")
                    moUserSettingDocs("SniperWorkingOrders") = GlobalCore.Host.UserData.MasterUser.GetInitialSettings("SniperWorkingOrders")
                    ' Passes False, the same as the server reply handler does.
                    moRequestCompleteAction?.Invoke(False)
                End If
                ' else do not get stale settings from GlobalCore as those are the settings we are working with
            End If
            If bMasterUser Then
                ' Subscribes before the request so that a reply raised during the call is still
                ' handled.
                RemoveHandler GlobalCore.Host.UserData.MasterUser.UserSettings, AddressOf MultiFileSettingsHandler
                AddHandler GlobalCore.Host.UserData.MasterUser.UserSettings, AddressOf MultiFileSettingsHandler
                Dim loaded As Boolean = GlobalCore.Host.UserData.MasterUser.RequestUserSettings(".ZIP", loadexuser)
                ' On a failed request the error is traced and the failed action is called; the
                ' complete action is not called.
                If Not loaded Then
                    Trace.WriteLine("ServerMultiUserSettings.RequestUserSettings Request Failed", "Error")
                    moRequestFailedAction?.Invoke()
                    Return False
                End If
            End If
            ' True only when a server request was sent. An exception caught below also gives
            ' False, the default for a Boolean return.
            Return bMasterUser
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Function

    Private Sub MultiFileSettingsHandler(poUser As APIPlus.User, poSettings As Dictionary(Of String, XmlDocument), psUsername As String)
        Try
            ' Merges by key: a key already present is overwritten and other stored keys are kept.
            For Each ordic In poSettings
                moUserSettingDocs(ordic.Key) = ordic.Value
            Next
            moRequestCompleteAction?.Invoke(False)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fetch a particular settings file from the Server Multi Settings dictionary where key is xxx of usersettings-xxx.xml or Shared
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    Public Function GetSettingsDoc(key As String) As XmlDocument
        ' A missing or Nothing entry gives a new blank document on each call. It is not stored, so
        ' edits to it never reach the dictionary.
        Dim rst As XmlDocument = Nothing
        moUserSettingDocs.TryGetValue(key, rst)
        If rst Is Nothing Then
            Trace.WriteLine($"ServerMultiUserSettings::GetSettingsDoc [{key}] No settings found, creating empty settings", "Error")
            rst = modGlobal.CreateBlankUserSettingsDoc()
        End If
        Return rst
    End Function

    ''' <summary>
    ''' Enumerates only stored documents. Keys asked for through GetSettingsDoc but never loaded are
    ''' not included.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moUserSettingDocs.Values.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator(Of XmlDocument) Implements IEnumerable(Of XmlDocument).GetEnumerator
        Return moUserSettingDocs.Values.GetEnumerator
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After Dispose, a late reply is no longer handled, and both callbacks are
        ' Nothing, so neither is called.
        If mbIsDisposed Then Return
        mbIsDisposed = True
        RemoveHandler GlobalCore.Host.UserData.MasterUser.UserSettings, AddressOf MultiFileSettingsHandler
        moRequestCompleteAction = Nothing
        moRequestFailedAction = Nothing
    End Sub
End Class
