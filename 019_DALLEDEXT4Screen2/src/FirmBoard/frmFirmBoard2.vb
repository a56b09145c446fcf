Imports System.Windows.Forms
Imports System.Xml

Imports T4.Definitions

Namespace FirmBoard
''' <summary>
''' Firm Board User Interface
''' </summary>
Public Class frmFirmBoard2
    Inherits frmCore

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Public Sub New(poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.FirmBoard, IcoResource.ACCOUNT2)
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        InitializeScreenText()
        DefaultSize = New Size(725, 300)
    End Sub

    ''' <summary>
    ''' On Load, apply Settings
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Keep the grid hidden while saved settings load so it does not repaint after each one; it
        ' is shown again even when loading fails.
        Me.SuspendLayout()

        FirmBoardGrid.Visible = False
        ' A bad saved layout is only traced, so the form still opens with default settings.
        Try
            LoadSettings(Me.StartupParams.Settings)
            ' Applied after LoadSettings, so a startup view other than Undefined overrides the
            ' saved one; Undefined keeps whatever the settings gave.
            If Me.StartupParams.FirmView <> FirmViewType.Undefined Then FirmBoardGrid.View = Me.StartupParams.FirmView

        Catch ex As Exception
            Trace.WriteLine("frmAccount::Display Error: " & ex.ToString, "Error")
        End Try
        FirmBoardGrid.Visible = True
        Me.ResumeLayout(False)
        ' Reported only after layout resumes, so the form is complete by then.
        If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
    End Sub

    ''' <summary>
    ''' The title follows the grid's current view, replacing the resource text set at construction.
    ''' </summary>
    Private Sub AccountBoardGrid_ViewDescription(ByVal pstrDescription As String) Handles FirmBoardGrid.ViewDescription
        Me.Text = pstrDescription
    End Sub

    Public Overrides Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False)
        ' Base settings are written first, then the grid adds its own to the same node.
        MyBase.SaveSettings(poNode, pblnMinimum)
        If poNode IsNot Nothing Then
            FirmBoardGrid.SaveSettings(poNode, False)
        End If
    End Sub


    Public Overrides Sub LoadSettings(Optional poNode As XmlNode = Nothing)
        ' Base settings, then display settings, then the grid's own; the grid loads last.
        MyBase.LoadSettings(poNode)
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)
        FirmBoardGrid.LoadSettings(poNode)
    End Sub

    Protected Sub InitializeScreenText()
        Me.Text = ResourceManager.GetResourceString(Me.GetType, "Firms")
    End Sub

    Private Sub frmFirmBoard_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' Escape only clears the grid selection; it does not close the form.
        If e.KeyCode = Keys.Escape Then
            FirmBoardGrid.ClearSelection()
        End If
    End Sub
End Class

''' <summary>
''' Snapshot of a firm's working orders and volume, taken when built; it does not follow later
''' changes.
''' </summary>
Friend Class TotalWorking
    Implements IComparable

    Private miTotalOrders As Integer
    Private miTotalQuantity As Integer

    Public Sub New(poGroup As APIPlus.Account)
        miTotalOrders = poGroup.Display.TotalWorkingOrders
        miTotalQuantity = poGroup.Display.TotalWorkingVolume
    End Sub

    Public ReadOnly Property TotalOrders As Integer
        Get
            Return miTotalOrders
        End Get
    End Property

    Public ReadOnly Property TotalQuantity As Integer
        Get
            Return miTotalQuantity
        End Get
    End Property

    ''' <summary>
    ''' Ordering uses quantity only, so two firms with equal volume compare equal whatever their
    ''' order counts.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim lit As TotalWorking
        If (Not obj Is Nothing AndAlso obj.GetType Is GetType(TotalWorking)) Then
            lit = CType(obj, TotalWorking)
            Return miTotalQuantity.CompareTo(lit.TotalQuantity)
        Else
            'obj is nothing or not a TotalWorking, so this instance sorts after it
            Return 1
        End If
    End Function

    Public Overrides Function ToString() As String
        ' For 3 orders totalling 12 lots this shows "3 (12)".
        Return String.Format("{0} ({1})", miTotalOrders, miTotalQuantity)

    End Function
End Class

End Namespace
