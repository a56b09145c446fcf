' Defines a small top-most dialog that hosts a configuration editor grid bound to the IConfigHost
' passed to its constructor. The constructor builds the designer controls, fixes the window chrome
' and size, and connects the editor's inner grid so that its collapse events reach this form. On
' the first load, the grid is themed and mouse handlers are attached, which let the user drag the
' window by its body. Theme changes re-theme the grid, and group rows whose parameter belongs to
' ViewConfigs are kept from collapsing.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports System.Windows.Forms
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports System.Drawing

Namespace OptionSavedStrategy.Config

Partial Friend Class frmOptionSavedStrategyProperties

    Private moConfigHost As DALLEDEX.T4Grid.Configuration.IConfigHost
    Private mInitialCategory As String = String.Empty
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause below receives GroupRowCollapsible once the
    ''' editor's grid is assigned here.
    ''' </summary>
    Private WithEvents ConfigurationGridsGrid As DALLEDEX.T4Grid.T4Grid

    ''' <summary>
    ''' Holds the most recent group row that was refused a collapse.
    ''' </summary>
    Private moNotCollapsibleRow As GridRow = Nothing

    Public Sub New(ByVal poConfigHost As DALLEDEX.T4Grid.Configuration.IConfigHost)
        Call MyBase.New()

        ' This call is required by the designer.
        Me.InitializeComponent()
        Me.InitializeScreenText()
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None
        Me.ControlBox = False
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
        Me.TopMost = True
        ' Add any initialization after the InitializeComponent() call.
        Me.Text = ""
        Me.moConfigHost = poConfigHost
        ' This must follow InitializeComponent, because grdConfigGrid is created there.
        Me.ConfigurationGridsGrid = Me.grdConfigGrid.GridControl
        Me.grdConfigGrid.InitEditor(poConfigHost, "", "", "")
        Me.Size = New Size(348, 452)

    End Sub

    Private Sub AddHandlers()
        AddHandler Me.MouseMove, AddressOf MouseMoveHandler
        AddHandler Me.MouseDown, AddressOf MouseDownHandler
        AddHandler Me.MouseUp, AddressOf MouseUpHandler
    End Sub
    ''' <summary>
    ''' Offset of the cursor from the window's top-left corner, captured on mouse down.
    ''' </summary>
    Dim moDragPoint As Point
    Private mbInitialized As Boolean = False

    Private Sub MouseDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim mousepoint As Point = Me.PointToClient(Form.MousePosition)
        Dim clientpoint As Point = Me.PointToScreen(New Point(0, 0))
        Dim xdif, ydif As Integer

        ' The difference is minus the border offset. For example, Left=100 with the client origin
        ' at screen x 108 gives -8, so a click at client x 20 gives a drag x of 28.
        xdif = Me.Left - clientpoint.X
        ydif = Me.Top - clientpoint.Y

        moDragPoint = New Point(mousepoint.X - xdif, mousepoint.Y - ydif)
        ' Capturing the mouse keeps move events arriving even when the pointer leaves the form
        ' during a drag.
        Me.Capture = True
    End Sub

    Private Sub MouseMoveHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Me.Capture Then

            ' Continuing the example, a cursor at screen x 128 minus 28 places the window at x
            ' 100, so the grab point stays under the cursor.
            Dim screenpoint As Point = New Point(Form.MousePosition.X - moDragPoint.X, Form.MousePosition.Y - moDragPoint.Y)
            Me.SetDesktopLocation(screenpoint.X, screenpoint.Y)
        End If
    End Sub

    Private Sub MouseUpHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.Capture = False
    End Sub

    Private Sub bbClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Try

            ' The guard stops the mouse handlers from being added a second time if OnLoad runs
            ' again.
            If Not mbInitialized Then
                Me.ShowIcon = False
                Me.ForceCustomTitleBar = True
                APIPlus.ThemeController.ApplyThemeToGrid(Me.grdConfigGrid.GridControl, fontsizeoverride:=Nothing)
                Call AddHandlers()
                mbInitialized = True
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("frmChartProperties.frmChartProperties_Activated(), Error: {0}", ex), "Error")
        End Try
    End Sub

    Protected Sub InitializeScreenText()
    End Sub

    'Don't let user collapse a group row
    Private Sub grdConfigGrid_GroupRowCollapsible(sender As Object, e As GroupRowCollapsibleEventArgs) Handles ConfigurationGridsGrid.GroupRowCollapsible
        Try
            If e.GroupRow IsNot Nothing Then
                ' Item 2 of the group row is expected to hold the ConfigParameter; when it holds
                ' anything else, TryCast yields Nothing and collapsing stays allowed.
                Dim lotGrid As Object = e.GroupRow.Item(2)
                Dim lo_Param As ConfigParameter = TryCast(lotGrid, ConfigParameter)
                If lo_Param IsNot Nothing Then
                    If TypeOf lo_Param.Owner Is OptionSheet.Config.ViewConfigs Then
                        e.CanCollapse = False
                        moNotCollapsibleRow = e.GroupRow
                    End If
                End If
            End If
        Catch ex As Exception
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Overrides Sub OnThemeChanged(sender As Object, e As System.EventArgs)
        MyBase.OnThemeChanged(sender, e)
        APIPlus.ThemeController.ApplyThemeToGrid(Me.grdConfigGrid.GridControl, fontsizeoverride:=Nothing)
    End Sub

End Class

End Namespace
