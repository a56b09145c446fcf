Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderEntry
Imports DALLEDEX.Plugin
Imports DALLEDEX.T4Screen2.CurrentPosition
Imports DALLEDEX.T4Screen2.MarketTrader2
Imports DALLEDEX.T4Screen2.T4ScreenSettings
Imports T4Definitions
Imports T4Definitions.V2

Partial Public Class Core
    Implements IDisposable

    ''' <summary>
    ''' Handels requests to open new Model Builder windows from the Watchlist Builder. This is the seperate caller thread
    ''' </summary>
    Public Sub OnOpenNewModelBuildersFromWatchListBuilderRequest(ByVal poContract As Contract,
                                                                 ByVal piMarketID As Integer?,
                                                                 ByVal peProfileUseType As ProfileUseType)
        ' A request without a contract is dropped before the loader is started, so nothing at
        ' all happens for it.
        If poContract Is Nothing Then
            Return
        End If


        'Ensure ModelBuilder DataLoader exists. If it previously aborted, do NOT start another.
        If Me.moNewModelBuilderMarketsLoader Is Nothing Then

            'This will start the loader once. It should automatically restart when done until all users markets loaded.
            Me.LoadNewModelBuilderMarkets()

        End If

        ' Once closing has begun no window is created, but the loader check above has already
        ' run by this point.
        If Me.mbClosing Then
            Return
        End If

        'Here we go through the building process on the MainThread to ensure the icon appears - so the user is made aware we are busy loading.
        'THIS IS IMPORTANT BECAUSE THIS IS AN UPSTREAM CALL THAT DOES NOT WAIT FOR MODEL BUILDER TO BE 100% BUILT BEFORE IT CONTINUES
        'IF MODEL BUILDER ISNT BUILD ON SOME OTHER THREAD IT WONT UPDATE. ALL WINDOWS SHOULD ALWAYS BE BUILT ON THE MAIN-THREAD
        Dim startupParams As New WindowStartupParams(DALLEDEX.T4Screen2.T4ClientWindow.ModelManagement, poContract, piMarketID, peProfileUseType, Me.mnodeInitBuilderSettings)
        If Me.Forms.MainForm.InvokeRequired = True Then
            ' BeginInvoke only queues the work, so this method returns before the window
            ' exists. The lambda captures startupParams, which was built on the calling
            ' thread.
            Me.Forms.MainForm.BeginInvoke(Sub()
                                              Me.Forms.NewWindow(startupParams, True)
                                          End Sub)
        Else
            ' Already on the main thread, so the window is built before this method returns.
            Me.Forms.NewWindow(startupParams, True)
        End If

    End Sub

#Region " Delegate + Public Events "

    ''' <summary>
    ''' These are the signatures subscribers bind to, so changing a parameter list breaks every
    ''' handler attached to the matching event.
    ''' </summary>
    Public Delegate Sub AccountChangedEventHandler()
    Public Delegate Sub AccountDetailsEventHandler(ByVal poAccount As Account)
    Public Delegate Sub CenteredEventHandler(ByVal peClickPriceCenterMode As MarketTrader2.ClickPriceCenterMode)
    Public Delegate Sub CustomTrategiesNotificationEventHandler(ByVal psText As String, ByVal pbImportant As Boolean)
    Public Delegate Sub ForceQuitEventHandler(ByVal psText As String)
    Public Delegate Sub NotificationEventHandler(ByVal psText As String, ByVal pbImportant As Boolean)
    Private Delegate Sub OnNewUserSettingsDelegate()
    Private Delegate Sub OnRequestExUserCompleteDelegate(ByVal fromolder As Boolean)
    Public Delegate Sub SpreaderNotificationEventHandler(ByVal psText As String, ByVal pbImportant As Boolean)
    Public Delegate Sub SuggestActivationOrderEventHandler(ByVal poMarket As Market)
    Public Delegate Sub WindowInfoChangedEventHandler(ByVal sender As Object, ByVal e As WindowInfoShare.WindowInfoShareEventArgs)

#End Region


End Class
