' Hosts a BetterCombo2 in a tool strip and keeps it themed. The constructor themes the combo, and
' it is themed again whenever the host's BackColor or ForeColor is set and whenever the shared
' Theme instance raises ThemeChanged. The host subscribes to that event in the constructor and
' unsubscribes in Dispose, because the event keeps a reference to the handler and through it to
' the host. The selection properties pass straight through to the combo, and SelectedIndexChanged
' is raised again with the combo as sender.
Imports System.ComponentModel

<System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)>
Public Class ToolStripBetterComboHost
    Inherits ToolStripControlHost
    Public Sub New()
        MyBase.New(New BetterCombo2)
        ' Storing the hosted control in a WithEvents field connects moCombo_SelectedIndexChanged.
        moCombo = Control
        moCombo.Text = "" 'given control sizing issues
        moCombo.FlatStyle = FlatStyle.Flat
        moCombo.DrawMode = DrawMode.Normal
        ' The theme is applied after the flat style and draw mode are set.
        moCombo.ApplyThemeToCombo()
        ' Dispose removes this subscription, and without that the Theme instance would keep this
        ' host reachable.
        AddHandler Theme.Instance.ThemeChanged, AddressOf OnThemeChanged
    End Sub

    Public Overrides Property BackColor As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
            ' The combo is themed again after every color change so it follows the host.
            moCombo.ApplyThemeToCombo()
        End Set
    End Property

    Public Overrides Property ForeColor As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
            moCombo.ApplyThemeToCombo()
        End Set
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        Try
            ' A failure to unsubscribe is only logged, so Dispose does not throw.
            RemoveHandler Theme.Instance.ThemeChanged, AddressOf OnThemeChanged
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public ReadOnly Property ComboBox As BetterCombo2
        Get
            Return moCombo
        End Get
    End Property

    Private WithEvents moCombo As BetterCombo2

    Public ReadOnly Property Items As System.Windows.Forms.ComboBox.ObjectCollection


        Get
            Return moCombo.Items

        End Get

    End Property
    Public Property MaxDropDownItems As Integer
        Get
            Return moCombo.MaxDropDownItems
        End Get
        Set(value As Integer)
            moCombo.MaxDropDownItems = value
        End Set
    End Property
    ''' <summary>
    ''' Settable here, unlike the account combo host.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return moCombo.SelectedIndex
        End Get
        Set(value As Integer)
            moCombo.SelectedIndex = value
        End Set
    End Property
    Public Property SelectedItem As Object
        Get
            Return moCombo.SelectedItem
        End Get
        Set(value As Object)
            moCombo.SelectedItem = value
        End Set
    End Property

    Public Property DropDownStyle As ComboBoxStyle
        Get
            Return moCombo.DropDownStyle
        End Get
        Set(value As ComboBoxStyle)
            moCombo.DropDownStyle = value
        End Set
    End Property

    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private Sub moCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles moCombo.SelectedIndexChanged
        ' The combo's sender is passed on as it is, so handlers receive the BetterCombo2 rather
        ' than this host.
        RaiseEvent SelectedIndexChanged(sender, e)
    End Sub

    Private Sub OnThemeChanged(sendsender As Object, e As EventArgs)
        Try
            ' The check keeps a late ThemeChanged from calling into a combo that is not set.
            If moCombo IsNot Nothing Then
                moCombo.ApplyThemeToCombo()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

End Class
