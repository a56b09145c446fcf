''' <summary>
''' Base of the front-end's user controls: follows the theme and the core's settings, account and
''' window-info events, each delivered on the control's GUI thread, and lets go of them on Dispose.
''' </summary>
Public Class ctlCoreBase
    Inherits UserControl

    ''' <summary>
    ''' Holds the subscriptions on Theme.Instance and GlobalCore; releasing them in Dispose stops
    ''' those long-lived publishers from keeping a disposed control reachable and calling into it.
    ''' </summary>
    Private ReadOnly moHooks As CoreHooks

    Public Sub New()
        MyBase.New()
        ' The overridable methods are bound through AddressOf, so a derived class's overrides are
        ' the ones CoreHooks calls.
        moHooks = New CoreHooks(Me, AddressOf OnThemeChanged, AddressOf OnCoreSettingsChanged, AddressOf OnCoreAccountChanged, AddressOf OnWindowInfoChanged)
    End Sub

    ''' <summary>When True the control keeps its own colours instead of the theme's.</summary>
    Public Overridable Property OverrideGlobalFlatStyle As Boolean

    Protected Overridable Sub OnThemeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Events already queued for the GUI thread can arrive after Dispose has started; they are
        ' ignored then.
        If IsDisposed OrElse Disposing Then Exit Sub
        If Not OverrideGlobalFlatStyle Then
            ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            BackColor = Theme.Instance.Styles.FormDisplay.BackColor
        End If
        ' True repaints the child controls as well, so they show the new colours too.
        Invalidate(True)
    End Sub

    ''' <summary>
    ''' Empty here; derived controls override these three hooks to react.
    ''' </summary>
    Protected Overridable Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
    End Sub

    Protected Overridable Sub OnCoreAccountChanged()
    End Sub

    Protected Overridable Sub OnWindowInfoChanged(ByVal sender As Object, ByVal e As APIPlus.WindowInfoShare.WindowInfoShareEventArgs)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only on an explicit Dispose: the finalizer path must not touch other managed objects.
        If disposing Then moHooks.Release()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>ctlCoreBase for the controls that draw their own scroll bars (T4Grid's ThemeScrollControl).</summary>
Public MustInherit Class ctlCoreBaseThemeScroll
    Inherits T4Grid.Scroll.ThemeScrollControl

    ''' <summary>
    ''' The same wiring as ctlCoreBase, repeated for a class that derives from ThemeScrollControl
    ''' instead of UserControl.
    ''' </summary>
    Private ReadOnly moHooks As CoreHooks

    Public Sub New()
        MyBase.New()
        moHooks = New CoreHooks(Me, AddressOf OnThemeChanged, AddressOf OnCoreSettingsChanged, AddressOf OnCoreAccountChanged, AddressOf OnWindowInfoChanged)
    End Sub

    Public Overridable Property OverrideGlobalFlatStyle As Boolean

    Protected Overridable Sub OnThemeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsDisposed OrElse Disposing Then Exit Sub
        If Not OverrideGlobalFlatStyle Then
            ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            BackColor = Theme.Instance.Styles.FormDisplay.BackColor
        End If
        Invalidate(True)
    End Sub

    Protected Overridable Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
    End Sub

    Protected Overridable Sub OnCoreAccountChanged()
    End Sub

    Protected Overridable Sub OnWindowInfoChanged(ByVal sender As Object, ByVal e As APIPlus.WindowInfoShare.WindowInfoShareEventArgs)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then moHooks.Release()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>The theme and core subscriptions of one control, marshalled to its GUI thread.</summary>
Friend Class CoreHooks
    Private ReadOnly moControl As Control
    Private ReadOnly moTheme As EventHandler
    Private ReadOnly moSettings As Settings.Settings.SettingsChangedEventHandler
    Private ReadOnly moAccount As Core.AccountChangedEventHandler
    Private ReadOnly moWindowInfo As Core.WindowInfoChangedEventHandler
    ''' <summary>
    ''' Stays False in design mode, so Release does nothing there; Release clears it, so a second
    ''' Dispose removes nothing twice.
    ''' </summary>
    Private mbHooked As Boolean = False

    Public Sub New(ByVal poControl As Control, ByVal poTheme As EventHandler, ByVal poSettings As Settings.Settings.SettingsChangedEventHandler, ByVal poAccount As Core.AccountChangedEventHandler, ByVal poWindowInfo As Core.WindowInfoChangedEventHandler)
        moControl = poControl
        moTheme = poTheme
        moSettings = poSettings
        moAccount = poAccount
        moWindowInfo = poWindowInfo
        ' In the designer nothing is subscribed at all.
        If ComponentModel.LicenseManager.UsageMode = ComponentModel.LicenseUsageMode.Designtime Then Exit Sub
        AddHandler Theme.Instance.ThemeChanged, AddressOf OnTheme
        ' The theme is followed even without a core; the three core events only when GlobalCore
        ' existed at construction.
        If GlobalCore IsNot Nothing Then
            AddHandler GlobalCore.Settings.SettingsChanged, AddressOf OnSettings
            AddHandler GlobalCore.AccountChanged, AddressOf OnAccount
            AddHandler GlobalCore.WindowInfoChanged, AddressOf OnWindowInfo
        End If
        mbHooked = True
    End Sub

    Public Sub Release()
        If Not mbHooked Then Exit Sub
        mbHooked = False
        ' RemoveHandler with AddressOf on the same instance method matches the delegate added in
        ' New.
        RemoveHandler Theme.Instance.ThemeChanged, AddressOf OnTheme
        If GlobalCore IsNot Nothing Then
            RemoveHandler GlobalCore.Settings.SettingsChanged, AddressOf OnSettings
            RemoveHandler GlobalCore.AccountChanged, AddressOf OnAccount
            RemoveHandler GlobalCore.WindowInfoChanged, AddressOf OnWindowInfo
        End If
    End Sub

    Private Sub OnTheme(ByVal sender As Object, ByVal e As EventArgs)
        ' Each handler passes its arguments as an object array to the owner's delegate, which
        ' GUIInvoke runs on moControl's thread.
        GUIInvoke(moControl, moTheme, New Object() {sender, e}, False)
    End Sub

    Private Sub OnSettings(ByVal SettingType As Settings.DefaultSettings.SettingType)
        GUIInvoke(moControl, moSettings, New Object() {SettingType}, False)
    End Sub

    Private Sub OnAccount()
        ' Account changes are dropped while the core is closing.
        If GlobalCore.IsClosing Then Exit Sub
        GUIInvoke(moControl, moAccount, Nothing, False)
    End Sub

    Private Sub OnWindowInfo(ByVal sender As Object, ByVal e As APIPlus.WindowInfoShare.WindowInfoShareEventArgs)
        GUIInvoke(moControl, moWindowInfo, New Object() {sender, e}, False)
    End Sub
End Class
