Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.Plugin
Imports DALLEDEX.APIPlus
Imports T4.Definitions

''' <summary>
''' Hosts a QueuedOrderTicket and is hidden rather than closed, so one instance can be reused.
''' </summary>
Public Class frmQueuedOrderTicket
    Inherits frmCore


    ''' <summary>
    ''' Basic constructor
    ''' </summary>
    ''' <remarks>
    ''' Added to work around problem where the designer could not 
    ''' instantiate the form because the default contructor was
    ''' not found.
    ''' </remarks>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.Undefined, IcoResource.QueuedOrderTicketBmp)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'Initialize screen text
        InitializeScreenText()

        'Set form's size
        Size = New Size(644, 503)

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' The ticket stays hidden while settings load so it is not drawn half configured.
        SuspendLayout()

        'Hide controls
        qotTicket.Visible = False

        'Load user settings
        LoadSettings(StartupParams.Settings)

        'Show controls 
        qotTicket.Visible = True

        'Resume layout
        ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Reset everything for a new instance of the object
    ''' </summary>
    ''' <param name="poOwner">Window that owns this control.</param>
    Public Overloads Sub Reset(ByVal poOwner As Form)

        'Store form reference for closing
        Me.Owner = poOwner

        'Load current data
        qotTicket.Init()

    End Sub


    ''' <summary>
    ''' Have the ticket start in revise mode.
    ''' </summary>
    ''' <param name="poOrderRevise">The Revise request.</param>
    ''' <remarks>
    ''' Note: This method is called asynchronously.
    ''' </remarks>
    Public Overloads Sub ReviseOrder(ByVal poOrderRevise As OrderRevise)
        ' Errors are traced and swallowed, so the caller gets no exception and the form may stay
        ' hidden.
        Try

            'Suspend layout
            SuspendLayout()

            'Pass along to subordinate screen.
            qotTicket.ReviseOrder(poOrderRevise)

            'Restart layout
            ResumeLayout()

            '8.1.1.11 support up front confirmation of orders from the add order screen
            Me.Show()

            'Make sure we've got focus.
            BringToFront()

            'Invalidate
            Invalidate()

        Catch ex As Exception
            Trace.WriteLine("frmQueuedOrderTicket::ReviseOrder Error: " & ex.ToString, "Error")
            ResumeLayout()
        End Try
    End Sub

    Public Overloads Sub BustManualFills(ByVal poOrderRevise As OrderRevise)
        Try

            'Suspend layout
            SuspendLayout()

            'Pass along to subordinate screen.
            qotTicket.BustManualFills(poOrderRevise)

            'Restart layout
            ResumeLayout()

            '8.1.1.11 support up front confirmation of orders from the add order screen
            Me.Show()

            'Make sure we've got focus.
            BringToFront()

            'Invalidate
            Invalidate()

        Catch ex As Exception
            Trace.WriteLine("frmQueuedOrderTicket::BustManualFills Error: " & ex.ToString, "Error")
            ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Cancel is set after the base call, so Closing handlers see the original value, but closing
    ''' never disposes the form; it is only hidden.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        MyBase.OnClosing(e)

        'Don't let the user close this form.  Hide it.
        e.Cancel = True
        Hide()
    End Sub


    ''' <summary>
    ''' Close goes through OnClosing, which always cancels, so completion hides the window and keeps
    ''' this instance for the next Reset.
    ''' </summary>
    Private Sub Ticket_Complete() Handles qotTicket.Complete
        Close()
    End Sub
#Region "Settings Methods"

    ''' <summary>
    ''' Initialize all text used on this screen
    ''' </summary>
    ''' <remarks>
    ''' Make a separate method so that this can be called if the user switches languages
    ''' </remarks>
    Protected Sub InitializeScreenText()

        'Load text resources
        Text = ResourceManager.GetResourceString(Me.GetType, "Queued Order Ticket")

    End Sub

#End Region

#Region "Settings"

#Region "Load"

    Public Overrides Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)
        MyBase.LoadSettings(poNode)

        ' Base settings load first, then the ticket's, and the global change notice is raised only
        ' after both.
        Me.qotTicket.LoadSettings(poNode)

        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Global)
    End Sub

#End Region

#Region "Save"

    Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        MyBase.SaveSettings(poNode, pblnMinimum)

        ' The ticket always saves its full settings, whatever pblnMinimum the caller passed.
        Me.qotTicket.SaveSettings(poNode, False)

    End Sub

#End Region

#End Region

End Class
