' Keeps the application's open client windows in an ordered list where index 0 is the most
' recently activated form, and guards that list with a named SyncController lock. Forms join the
' list through FormLoaded and leave it when their Closing event fires. Activated events move a
' form to the front while the auto-move flag is set. NewWindow either reuses an open window of the
' same kind or builds one through FormThread.CreateNewWindow, on the calling thread or, in
' multi-thread mode, on the least loaded of several STA threads. StartCreate,
' WaitForCreateCompletion and EndCreate bracket batches of those creations by counting pending
' constructors.
Imports System.Threading
Imports DALLEDEX

Public Class Forms
    Implements ICollection

    ' This class implements a collection of forms. The forms may be stacked in a z-index so the user can move
    ' a form to the top or bottom by calling the Move method. When implemented with the multi thread parameter, 
    ' the forms are created by multiple threads so that new forms can be added in parallel with other existing
    ' form processing.

    Private mcolForms As New ArrayList
    ''' <summary>
    ''' Gates OnFormActivated: while True, an activated form is moved to index 0. BeginAutoMove
    ''' clears it and EndAutoMove sets it, so bulk passes that activate many forms do not reorder
    ''' the list while walking it. It is False until the first EndAutoMove call.
    ''' </summary>
    Private mblnAutoMove As Boolean
    Private moMainForm As frmMain
    ''' <summary>
    ''' WithEvents lets the FormClosed handler clear this field, which DisplayMainProperties tests
    ''' to decide between creating the window and reusing it.
    ''' </summary>
    Private WithEvents moMainProperties As frmProperties2    ' one instance only!

    Public Property MainForm As frmMain
        Get
            Return moMainForm
        End Get
        Set(value As frmMain)
            moMainForm = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the single properties window. The first call creates and displays it; later calls
    ''' restore it from minimized and bring it forward instead of opening a second copy.
    ''' </summary>
    Friend Sub DisplayMainProperties()
        If moMainProperties Is Nothing Then
            moMainProperties = New frmProperties2
            moMainProperties.ShowInTaskbar = False
            moMainProperties.MinimizeBox = False
            moMainProperties.MaximizeBox = False
            moMainProperties.Display()
        Else
            moMainProperties.WindowState = FormWindowState.Normal
            moMainProperties.Activate()
            moMainProperties.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Clearing the reference after the close makes the next DisplayMainProperties call build a
    ''' fresh window instead of reusing a closed one.
    ''' </summary>
    Private Sub mofrmProperties_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles moMainProperties.FormClosed
        moMainProperties = Nothing
    End Sub

    Friend ReadOnly Property MainPropertyForm() As frmProperties2
        Get
            Return moMainProperties
        End Get
    End Property

    ''' <summary>
    ''' Serialises reads and reorders of mcolForms in Move, Add, Remove and TryGetForm; Item, Count
    ''' and GetEnumerator read the list without it.
    ''' </summary>
    Private ReadOnly moSyncCtl As New SyncController("Forms")

    ''' <summary>
    ''' ConstructorLock and the thread list are created unconditionally so StartCreate, EndCreate
    ''' and FormLoaded can always reference them; the threads themselves start only when
    ''' MultiThreadWindows is True.
    ''' </summary>
    Sub New()
        ' Create the form threads and constructor lock regardless if we are constructing 
        ' forms syncorinsouly or in parallel, to support both user settings 
        ' so that user settings can be performed in changing the multi thread optiion in the
        ' settings.
        ConstructorLock = New SyncController("Forms_ConstructorLock")
        moFormThreads = New List(Of FormThread)

        ' A ReadOnly field may be assigned in the constructor; with it False no form threads start
        ' and NewWindow builds forms on the calling thread.
        MultiThreadWindows = False
        If MultiThreadWindows Then
            CreateFormThreads()
        End If
    End Sub

    ' Move the form to the specified index.
    Public Sub Move(ByVal poForm As Form, ByVal piIndex As Integer)
        moSyncCtl.EnterLock("Forms::Move")
        Try
            ' Nothing and out-of-range indexes are ignored. Remove followed by Insert keeps each
            ' form in the list once: with [A,B,C], Move(C,0) removes C to give [A,B] and then
            ' inserts it at 0 to give [C,A,B]. A form not yet in the list is unaffected by Remove
            ' and is inserted anyway.
            If Not poForm Is Nothing AndAlso piIndex >= 0 AndAlso piIndex <= mcolForms.Count - 1 Then
                ' Skips the reorder when the form already sits at the requested index.
                If Not DirectCast(mcolForms(piIndex), Form) Is poForm Then
                    mcolForms.Remove(poForm)
                    mcolForms.Insert(piIndex, poForm)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("Forms::Move Error: {0}", ex.ToString), "Error")
        Finally
            ' Releasing in Finally keeps the lock from staying held after an exception has been
            ' traced.
            moSyncCtl.ExitLock("Forms::Move")
        End Try
    End Sub

    Sub EndAutoMove()
        ' Re-enables reordering on activation; bulk passes call this at their end.
        mblnAutoMove = True
    End Sub

    Sub BeginAutoMove()
        ' Turns reordering off so activations during a bulk pass leave the list order untouched.
        mblnAutoMove = False
    End Sub

    ' Retrieve the specified form.
    Private ReadOnly Property Item(ByVal Index As Integer) As frmCore
        Get
            ' Any failure, such as a bad index or an entry that is not a frmCore, is swallowed and
            ' Nothing is returned, so callers must expect Nothing. No lock is taken here.
            Dim oFrm As frmCore = Nothing
            Try
                oFrm = DirectCast(mcolForms(Index), frmCore)
            Catch ex As Exception
            End Try
            Return oFrm
        End Get
    End Property

    ' Add the form to the collection.
    Private Sub Add(ByVal poForm As frmCore)
        moSyncCtl.EnterLock("Forms::Add")
        Try
            ' Nothing and duplicates are ignored, so each form gets one pair of handlers and a
            ' later Remove detaches exactly that pair.
            If Not (poForm Is Nothing) _
                AndAlso Not mcolForms.Contains(poForm) Then
                mcolForms.Add(poForm)
                AddHandler poForm.Closing, AddressOf OnFormClosing
                AddHandler poForm.Activated, AddressOf OnFormActivated
                ' Count is read after the add, so it includes this form. Above 50 entries the
                ' trace goes to the Warning category, otherwise to the normal one.
                If Me.Count > 50 Then
                    Trace.WriteLine("Forms::Add Count: " & Me.Count.ToString + " Added: " + poForm.Name, "Warning")
                Else
                    Trace.WriteLine("Forms::Add Count: " & Me.Count.ToString + " Added: " + poForm.Name, "T4Screen")
                End If
            End If
        Catch ex As Exception
            ErrorTrace("Forms::Add Error: {0}", ex.ToString)
        Finally
            moSyncCtl.ExitLock("Forms::Add")
        End Try
    End Sub

    ' Remove the form from the collection.
    Private Sub Remove(ByVal poForm As frmCore)
        ' Detaching the handlers stops the list from holding closed forms through their event
        ' subscriptions, and stops later Activated events from putting a removed form back through
        ' Move.
        If Not (poForm Is Nothing) Then
            moSyncCtl.EnterLock("Forms::Remove")
            Try
                mcolForms.Remove(poForm)
                RemoveHandler poForm.Closing, AddressOf OnFormClosing
                RemoveHandler poForm.Activated, AddressOf OnFormActivated
                If Me.Count > 50 Then
                    Trace.WriteLine("Forms::Remove Count: " & Me.Count.ToString + " Removed: " + poForm.Name, "Warning")
                Else
                    Trace.WriteLine("Forms::Remove Count: " & Me.Count.ToString + " Removed: " + poForm.Name, "T4Screen")
                End If
            Catch ex As Exception
                ErrorTrace("Forms::Remove Error: {0}", ex.ToString)
            Finally
                moSyncCtl.ExitLock("Forms::Remove")
            End Try
        End If
    End Sub

    ' Retrieve the specified form by key value.
    Public Function TryGetForm(key As String, ByRef form As Form) As Boolean
        Dim foundform As Boolean = False

        moSyncCtl.EnterLock("Forms::TryGetForm")
        Try
            ' Linear search by UniqueID under the lock; the first match wins. When nothing
            ' matches, form is left as it was and False is returned. Each entry is cast to
            ' frmCore, so an exception is traced and also yields False.
            For Each f As frmCore In mcolForms
                If f.UniqueID = key Then
                    form = f
                    foundform = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        Finally
            moSyncCtl.ExitLock("Forms::TryGetForm")
        End Try

        Return foundform
    End Function

    ' Implement the iCollection interface.
    Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ' The ICollection members pass straight through to the ArrayList without taking moSyncCtl.
        ' An ArrayList enumerator throws if the list changes during enumeration.
        mcolForms.CopyTo(array, index)
    End Sub

    ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return mcolForms.Count
        End Get
    End Property

    ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            ' A plain New ArrayList is not a synchronized wrapper, so this reports False.
            Return mcolForms.IsSynchronized
        End Get
    End Property

    ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return mcolForms.SyncRoot
        End Get
    End Property

    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
        Return mcolForms.GetEnumerator
    End Function

    ' When a form is closing, make sure any owner property forms are
    ' closed.
    Private Sub OnFormClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            ' Runs for every form registered by Add, so closing a window takes it out of the list
            ' and detaches its handlers.
            Dim oForm As frmCore = CType(sender, frmCore)
            Remove(oForm)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ' When a form is activated, relocate it at the top of the 
    ' collection.
    Private Sub OnFormActivated(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If mblnAutoMove Then
                ' Moving to index 0 keeps the front of the list as the most recently activated
                ' form; Move takes the lock itself.
                Dim oForm As Form = CType(sender, Form)
                Me.Move(oForm, 0)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ' Make sure all of the Forms are made visible.
    Public Sub DisplayForms()
        ' Auto-move is off during the pass so the activations below do not reshuffle the indexes
        ' being walked.
        BeginAutoMove()

        Try
            Dim oForm As frmCore
            ' Walks from the last index down to 0, so the form at index 0 is activated last and
            ' ends on top. A failure on one form is traced and the loop continues.
            For i As Integer = Me.Count - 1 To 0 Step -1
                Try
                    oForm = Me.Item(i)
                    oForm.ActivateWindow(False)
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex)
                End Try
            Next

            ' The properties window is raised after the client windows so it stays above them.
            If Not moMainProperties Is Nothing Then
                moMainProperties.Activate()
                moMainProperties.BringToFront()
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        EndAutoMove()
    End Sub

    'Activates the next window in the stack of forms with the specified window type and group
    Public Sub ActivateNextWindow(ByVal activatetype As Type, ByVal frm As Form)
        If frm IsNot Nothing Then
            Dim i As Integer
            ' Scans from the back of the list, the least recently activated end, toward index 0.
            ' It activates the first form of exactly the given runtime type that is not frm; a
            ' subclass of activatetype does not match.
            For i = Me.Count - 1 To 0 Step -1
                Dim varfrm = Me.Item(i)
                If varfrm.GetType.Equals(activatetype) Then
                    If Not frm Is varfrm Then
                        Trace.WriteLine("Activate - Forms::ActivateNextWindow")
                        Dim coreform As frmCore = TryCast(varfrm, frmCore)
                        If coreform IsNot Nothing Then
                            coreform.ActivateWindow(True)
                            Exit For
                        End If
                    End If
                End If
            Next i
        End If
    End Sub

    ' Only display one contract window for each security; 
    ' this is a special modification for narrow contract window
    ' template users (bug 06063)
    Public Function DDEAcivateContractWindow(ByVal poMarket As DALLEDEX.APIPlus.Market, ByVal psItem As String) As Boolean
        ' The request is first offered to each open contract window in list order, and the first
        ' whose DDECommandForMarket returns True handles it. Otherwise a new contract window for
        ' the market is queued.
        For i As Integer = 0 To (Me.Count - 1)
            Dim oForm As frmCore = Me.Item(i)
            Dim formTemplateWindow As T4ClientWindow = oForm.ClientWindow
            If formTemplateWindow = T4ClientWindow.Contract Then
                Dim oContractForm As ContractWindow.frmContract = CType(oForm, ContractWindow.frmContract)
                If oContractForm.DDECommandForMarket(poMarket, psItem) Then
                    Return True
                End If
            End If
        Next
        Dim WindowParams As New WindowStartupParams(T4ClientWindow.Contract)
        WindowParams.Contract = poMarket.Contract
        WindowParams.MarketID = poMarket.MarketID
        ' BeginInvoke marshals creation to the thread that owns MainForm and does not wait, so
        ' True is returned before the window exists. pbSingleInstance is False, which allows
        ' another contract window.
        MainForm.BeginInvoke(New NewWindowDelegate(AddressOf NewWindow), WindowParams, False)

        Return True
    End Function

    ' When the owner form is activated, make sure the new windows
    ' stay above it.
    Public Sub ApplyOwnerForm()
        ' Makes the main form the owner of every listed form so they stay above it. Auto-move is
        ' off so activations during the pass leave the list order unchanged.
        BeginAutoMove()

        Try
            For Each f As frmCore In Me
                f.Owner = moMainForm
            Next f

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        EndAutoMove()
    End Sub

    ' If the owner form is minimized, make sure all of the 
    ' dependent windows are minimized to the task bar.
    Public Sub OwnerMinimized()
        ' Acts only when MultiThreadWindows is True, and forwards the minimize to each listed form
        ' with auto-move turned off.
        If MultiThreadWindows Then
            BeginAutoMove()
            Try
                For Each f As frmCore In Me
                    f.OwnerMinimized()
                Next f

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

            EndAutoMove()
        End If
    End Sub

    ' Make sure all of the windows are redisplayed when the owner
    ' form is restored.
    Public Sub OwnerRestored()
        If MultiThreadWindows Then
            BeginAutoMove()
            Try
                Dim oForm As frmCore
                ' Uses the same back-to-front order as DisplayForms so index 0 is restored last;
                ' per-form errors are traced and that form is skipped.
                For i As Integer = Me.Count - 1 To 0 Step -1
                    Try
                        oForm = Me.Item(i)
                        oForm.OwnerRestored()
                    Catch ex As Exception
                        TraceException(TraceLevel.Error, ex)
                    End Try
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

            EndAutoMove()
        End If
    End Sub

    ''' <summary>
    ''' Its signature matches NewWindow so that method can be queued with BeginInvoke in
    ''' DDEAcivateContractWindow.
    ''' </summary>
    Private Delegate Sub NewWindowDelegate(ByVal poParams As WindowStartupParams, ByVal pbSingleInstance As Boolean)

#Region " MultiThreading support "
#Region " FormThread class "
    ''' <summary>
    ''' One STA thread running its own message loop around a hidden frmInvoker; forms built through
    ''' it belong to that thread. moForms counts the forms it has built so Forms.NewWindow can
    ''' choose the least loaded thread.
    ''' </summary>
    Private Class FormThread
        Private moThread As Thread
        Private moForms As New List(Of frmCore)
        Private moInvoker As frmInvoker

        Sub New(ByVal psName As String)
            Trace.WriteLine("Forms::FormThread::New [" + psName + "]", "T4Screen")
            moThread = ThreadUtil.CreateThread(AddressOf FormThreadImp, psName)
            ' Windows Forms needs an STA thread, and the apartment state has to be set before
            ' Start.
            moThread.SetApartmentState(ApartmentState.STA)
            moThread.Start()
        End Sub

        Private Sub FormThreadImp()
            Try
                ' frmInvoker is created on this thread so delegates invoked on it run here.
                ' Application.Run blocks while it is open, which keeps the loop alive for later
                ' NewWindow calls.
                moInvoker = New frmInvoker
                moInvoker.Visible = False
                System.Windows.Forms.Application.Run(moInvoker)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Sub NewWindow(ByVal poParams As WindowStartupParams)
            ' Creation runs on this thread through moInvoker, so the new form's window belongs to
            ' this thread's message loop.
            GUIInvoke(moInvoker, New NewWindowImpDelegate(AddressOf NewWindowImp), New Object() {poParams}, False)
        End Sub

        Private Delegate Sub NewWindowImpDelegate(ByVal poParams As WindowStartupParams)

        Private Sub NewWindowImp(ByVal poParams As WindowStartupParams)
            Try
                Dim frm As frmCore = CreateNewWindow(poParams)
                ' This list only feeds load balancing; the form is registered in the outer
                ' collection through FormLoaded, not here.
                moForms.Add(frm)
                Trace.WriteLine("Forms::FormThread::NewWindowImp [" + moThread.Name + "] Count: " + Me.Count.ToString + " Added: " + poParams.Window.ToString, "T4Screen")
                AddHandler frm.Closing, AddressOf OnFormClosing
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Shared so the single-thread path can call it directly. It fills missing Settings with
        ''' the saved default for the window kind and shows a wait cursor on the main form. It then
        ''' builds and shows the concrete form for poParams.Window, restoring the cursor even on
        ''' failure. It returns Nothing if construction throws or the kind has no case.
        ''' </summary>
        Public Shared Function CreateNewWindow(ByVal poParams As WindowStartupParams) As frmCore
            Dim newForm As frmCore = Nothing
            Dim oldCursor As Cursor = GlobalCore.Forms.MainForm.Cursor
            Try

                If poParams.Settings Is Nothing Then
                    poParams.Settings = GlobalCore.Settings.SavedWindows.GetDefaultWindowSettings(poParams.Window)
                End If

                GlobalCore.Forms.MainForm.Cursor = Cursors.WaitCursor

                Select Case poParams.Window
                    Case T4ClientWindow.Contract
                        ' Contract windows choose between two implementations based on the IsAlpha
                        ' setting.
                        If DALLEDEX.APIPlus.Settings.IsAlpha() Then
                            newForm = New ContractWindow.frmContract2(poParams)
                        Else
                            newForm = New ContractWindow.frmContract(poParams)
                        End If
                    Case T4ClientWindow.ContractMatrix
                        newForm = New ContractWindow.frmContractMatrix(poParams)
                    Case T4ClientWindow.Chart
                        newForm = New frmChart(poParams)
                    Case T4ClientWindow.AccountBoard
                        newForm = New AccountBoard.frmAccountBoard2(poParams)
                    Case T4ClientWindow.QuoteBoard
                        newForm = New QuoteBoard.frmQuoteBoard(poParams)
                    Case T4ClientWindow.OrderBook
                        newForm = New OrderBook.frmOrderBook(poParams)
                    Case T4ClientWindow.FillBook
                        newForm = New FillBook.frmFillBook(poParams)
                    Case T4ClientWindow.MarketHistory
                        newForm = New MarketHistory.frmMarketHistory(poParams)
                    Case T4ClientWindow.News
                        newForm = New News.frmNews(poParams)
                    Case T4ClientWindow.NewsIndicatorCalendar
                        newForm = New News.frmIndicatorCalendar(poParams)
                    Case T4ClientWindow.AccountContract
                        newForm = New AccountContract.frmAccountContract(poParams)
                    Case T4ClientWindow.AccountActivity
                        newForm = New frmAccountActivity(poParams)
                    Case T4ClientWindow.AccountReport
                        newForm = New AccountReport.frmAccountReport(poParams)
                    Case T4ClientWindow.WindowManagement
                        newForm = New frmWindowManagement(poParams)
                    Case T4ClientWindow.Support
                        newForm = New frmSupport(poParams)
                    Case T4ClientWindow.MarketProfile
                        newForm = New frmMarketProfile(poParams)
                    Case T4ClientWindow.FirmBoard
                        newForm = New FirmBoard.frmFirmBoard2(poParams)
                    Case T4ClientWindow.OptionBoard
                        newForm = New OptionBoard.frmOptionBoard(poParams)
                    Case T4ClientWindow.AdvOptionBoard
                        newForm = New OptionBoard2.frmOptionBoardCallPut(poParams)
                    Case T4ClientWindow.SpreaderManager
                        newForm = New frmSpreaderManager(poParams)
                    Case T4ClientWindow.OptionHistory
                        newForm = New ContractHistory.frmContractHistory(poParams)
                    Case T4ClientWindow.OptionsSheet
                        newForm = New OptionSheet.frmOptionSheet(poParams)
                    Case T4ClientWindow.SpreadMatrix
                        newForm = New frmSpreadMatrix(poParams)
                    Case T4ClientWindow.ModelManagement
                        ' Model management reuses the instance from GetInstance and receives its
                        ' parameters through SetParams rather than its constructor.
                        newForm = ModelManagement.frmModelBuilder2.GetInstance()
                        newForm.SetParams(poParams)
                    Case T4ClientWindow.OptionStrategySolver
                        newForm = New OptionStrategySolver.frmOptionStrategySolver(poParams)
                    Case T4ClientWindow.OptionStrategySolver2
                        newForm = New OptionStrategySolver2.frmOptionStrategySolver2(poParams)
                    Case T4ClientWindow.OptionSavedStrategy
                        newForm = New OptionSavedStrategy.frmSavedOptionStrategies(poParams)
                    Case T4ClientWindow.PortfolioAnalyzer
                        newForm = New Portfolio.frmOptionsAnalyzer(poParams)
                    Case T4ClientWindow.FastBoard
                        newForm = New FastBoard.frmFastBoard(poParams)
                    Case T4ClientWindow.ForwardCurves
                        newForm = New ForwardCurves.frmForwardCurves(poParams)
                    Case T4ClientWindow.AlertManager
                        newForm = New Automation.frmAlertManagement(poParams)
                End Select

                'Waiting for the Window startup params containing an owner form to make a window show minimized
                newForm.TopMost = True
                ' TopMost is set before showing so the new window appears above others, then
                ' cleared after showing when the global TopMost setting is False. With an owner,
                ' an already visible form is hidden first and then shown again under that owner.
                If poParams.OwnerForm Is Nothing Then
                    newForm.Show()
                Else
                    Dim oMe As Form = newForm
                    If Not oMe Is Nothing Then
                        If oMe.Visible Then oMe.Visible = False
                        oMe.Show(poParams.OwnerForm)
                    End If
                End If
                If GlobalCore.Settings.GlobalSettings.TopMost = False Then
                    newForm.TopMost = False
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            Finally
                ' Restores the cursor captured before the wait cursor, even when construction
                ' throws.
                GlobalCore.Forms.MainForm.Cursor = oldCursor
            End Try
            Return newForm
        End Function

        ''' <summary>
        ''' Detaches itself and drops the form from this thread's count, so the next NewWindow sees
        ''' the lower load.
        ''' </summary>
        Private Sub OnFormClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
            Try
                Dim oForm As frmCore = CType(sender, frmCore)
                RemoveHandler oForm.Closing, AddressOf OnFormClosing
                moForms.Remove(oForm)
                Trace.WriteLine("Forms::FormThread::OnFormClosing [" + moThread.Name + "] Count: " + Me.Count.ToString + " Removed: " + oForm.ClientWindow.ToString, "T4Screen")
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return moForms.Count
            End Get
        End Property
    End Class
#End Region

    Private moFormThreads As List(Of FormThread)
    Private ReadOnly MultiThreadWindows As Boolean = False
    Private ConstructorCount As Integer = 0
    Private ReadOnly ConstructorLock As SyncController

    ''' <summary>
    ''' Reads the processor count from the NUMBER_OF_PROCESSORS environment variable. A missing or
    ''' non-numeric value falls back to 2, and anything below 2 is raised to 2. For example, "8"
    ''' yields eight threads named "1" to "8", while "1" or an unset variable yields two.
    ''' </summary>
    Private Sub CreateFormThreads()
        ' create new form and start processing messages
        Dim sProcCount As String = Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS")
        Dim iProcCount As Integer
        If Not Integer.TryParse(sProcCount, iProcCount) Then
            iProcCount = 2
        End If
        If iProcCount < 2 Then
            iProcCount = 2
        End If
        ' Create at least two form threads, as opposed to possibly single proc processors,
        ' to help resolve in the #50052 Application hang with VPN timeout
        ' but still limit the form threads to the number of processors;
        ' every form could have its own thread,
        ' but context switching probably does more harm than good
        For iIndex As Integer = 1 To iProcCount
            ' Initialize and start the new thread.
            Dim oThread As New FormThread(iIndex.ToString)
            moFormThreads.Add(oThread)
        Next
    End Sub

    ' This method is called once prior to each batch of window construction that reopens saved windows.
    Public Sub StartCreate()
        ' Resets the pending counter and, in multi-thread mode, holds ConstructorLock for the
        ' whole batch; it must be paired with EndCreate, which releases it.
        ConstructorCount = 0
        If MultiThreadWindows Then
            ConstructorLock.EnterLock("Forms::Start-EndCreate")
        End If
    End Sub

    ' This method is called by C4Screen.SavedWindows to wait until the number of in-progress forms is
    ' less than or equal to the specified maximim.
    Public Sub WaitForCreateCompletion(ByVal piMaxPending As Integer)
        If MultiThreadWindows Then
            ' Loops because each Pulse from FormLoaded wakes the wait once, not only when the
            ' target is reached. With 5 pending and a maximum of 2, it waits through three
            ' completions. It runs between StartCreate and EndCreate, where ConstructorLock is
            ' held.
            While ConstructorCount > piMaxPending
                InfoTrace("Forms.WaitForCreateCompletion(), Waiting for {0} asyncronous form constructors to complete.", ConstructorCount)
                ConstructorLock.Wait()
            End While
        End If
    End Sub

    ' This method is called once after each batch of window reconstruction. The number of created windows
    ' may be zero or more.
    Public Sub EndCreate()
        If MultiThreadWindows Then
            ' Releases the lock taken in StartCreate, ending the batch.
            ConstructorLock.ExitLock("Forms::Start-EndCreate")
        End If
    End Sub

    Public Sub NewWindow(ByVal poParams As WindowStartupParams, Optional ByVal pbSingleInstance As Boolean = False)
        ' Dedicated threads will be used to create the forms to allow
        ' the creation of new forms in parallel with other client
        ' window processing.
        Dim blnCreate As Boolean = True
        ' Nothing parameters are traced and ignored, and the window kind None creates nothing.
        If poParams Is Nothing Then
            ErrorTrace("Forms.NewWindow(), Invalid startup parameters: {0}", poParams)
        Else
            If poParams.Window <> T4ClientWindow.None Then
                If pbSingleInstance Then

                    ' In single-instance mode, the first undisposed form of the same kind gets the
                    ' new parameters and is brought forward, or shown again under the requested
                    ' owner, instead of a new one being built.
                    For Each oForm As frmCore In Me
                        If Not oForm.IsDisposed AndAlso oForm.StartupParams.Window = poParams.Window Then
                            ' The window is already open -- don't open it again.
                            Trace.WriteLine("Activate - Forms::NewWindow")
                            oForm.SetParams(poParams)
                            ' We need to check if it is owned by another window.
                            If poParams.OwnerForm Is Nothing Then
                                oForm.ActivateWindow(True)
                            Else
                                Dim oMe As Form = oForm
                                If Not oMe Is Nothing Then
                                    If oMe.Visible Then oMe.Visible = False
                                    oMe.Show(poParams.OwnerForm)
                                End If
                            End If
                            blnCreate = False
                            Exit For
                        End If
                    Next 'oForm
                End If

                If blnCreate Then

                    If MultiThreadWindows Then
                        ' Counted before dispatch; FormLoaded decrements it for forms built on
                        ' dedicated threads. The target is the thread with the fewest forms, and
                        ' ties go to the earliest in the list: counts [3,1,1] pick the second
                        ' thread.
                        ConstructorCount += 1
                        Dim oTarget As FormThread = moFormThreads(0)
                        For Each ot As FormThread In moFormThreads
                            If ot.Count < oTarget.Count Then
                                oTarget = ot
                            End If
                        Next
                        oTarget.NewWindow(poParams)
                    Else
                        ' The single-thread path builds and shows the form synchronously on the
                        ' caller's thread.
                        NewWindowImp(poParams)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub NewWindowImp(ByVal poParams As WindowStartupParams)
        Try
            ' The returned form is not kept here; the collection receives it through FormLoaded.
            Dim frm As frmCore = Forms.FormThread.CreateNewWindow(poParams)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Public Sub FormLoaded(ByVal poForm As frmCore)
        ' Adds the form to the list. In multi-thread mode, a form from a dedicated thread also
        ' lowers the pending count and pulses so WaitForCreateCompletion can check again.
        Add(poForm)
        If MultiThreadWindows Then
            If poForm.DedicatedThread Then
                ConstructorLock.EnterLock("Forms::FormLoaded")
                Try
                    ConstructorCount -= 1
                    ConstructorLock.Pulse()
                Catch ex As Exception
                    ErrorTrace("Forms::FormLoaded Error: {0}", ex.ToString)
                Finally
                    moSyncCtl.ExitLock("Forms::FormLoaded")
                End Try
            End If
        End If
        ' Pumps pending messages on the calling thread before returning.
        System.Windows.Forms.Application.DoEvents()
    End Sub
#End Region
End Class
