' Base for local automation tasks run through TaskManager. PreRun lets a task veto a run before it
' is registered. RunOnce stores the update callback and expiry, checks OnPreRun again, and calls
' OnRunOnce only when the task is not complete and not already expired. Subclasses set
' mblnComplete and invoke TaskUpdate to report back.
Namespace Automation.Local.Tasks
Public MustInherit Class TaskBase
    Implements IDisposable

#Region " Public Members "

    ''' <summary>
    ''' Set by subclasses. TaskManager keys tasks by it, so two tasks with the same value cannot run
    ''' together.
    ''' </summary>
    Protected msUniqueID As String
    Public ReadOnly Property UniqueID As String
        Get
            Return msUniqueID
        End Get
    End Property

    Public MustOverride ReadOnly Property TaskType As TaskType
    Private mactTaskUpdate As Action(Of TaskBase)

    Public ReadOnly Property TaskUpdate As Action(Of TaskBase)
        Get
            Return mactTaskUpdate
        End Get
    End Property

    Protected mblnComplete As Boolean
    Public ReadOnly Property Complete As Boolean
        Get
            Return mblnComplete
        End Get
    End Property

    Protected mdtExpires As DateTime
    Public ReadOnly Property Expires As DateTime
        Get
            Return mdtExpires
        End Get
    End Property

    ''' <summary>
    ''' A completed task returns False without consulting the subclass.
    ''' </summary>
    Public Function PreRun() As Boolean
        Dim bln As Boolean = False

        If (Not mblnComplete) Then
            bln = OnPreRun()
        End If

        Return bln
    End Function

    Public Function RunOnce(ByVal expires As DateTime) As Boolean
        Return RunOnce(expires, Nothing)
    End Function

    ''' <summary>
    ''' The callback and expiry are stored even when the run is refused. Example: an expiry one
    ''' second in the past makes it return False without calling OnRunOnce.
    ''' </summary>
    Public Function RunOnce(ByVal expires As DateTime, ByVal taskupdate As Action(Of TaskBase)) As Boolean
        Dim bln As Boolean = False

        mactTaskUpdate = taskupdate
        mdtExpires = expires
        If (Not mblnComplete) Then
            If (OnPreRun()) Then
                If (mdtExpires >= HighResolutionDateTime.Now()) Then
                    bln = OnRunOnce()
                End If
            End If
        End If

        Return bln
    End Function

    ''' <summary>
    ''' Tasks without children report 0.
    ''' </summary>
    Friend Overridable Function GetChildTaskCount() As Integer
        Return 0
    End Function

#End Region
#Region " Must Override Members "

    Friend MustOverride Function OnRunOnce() As Boolean
    Friend MustOverride Function OnPreRun() As Boolean

#End Region
#Region " Public Methods "
#Region " IDisposable Support "

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return disposedValue
        End Get
    End Property

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Set after the check, so IsDisposed is True from the first call onward.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in the 'Dispose(disposing As Boolean)' sub above.
        Dispose(True)
    End Sub

#End Region
#End Region
#Region " Constructors "

    ''' <summary>
    ''' Friend, so only code in this assembly can derive tasks.
    ''' </summary>
    Friend Sub New()
    End Sub

#End Region

End Class
End Namespace
