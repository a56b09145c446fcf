' Tests how many seconds have passed since a timestamp against a configured operator and
' threshold, for the time-based view filters. FOperator chooses which settings matter: Between and
' Excluding use LowerBound and UpperBound, and every other operator uses Value. FilterProperty and
' IsConfigured follow that same split, so the settings surface and the validity check stay
' consistent with the comparison CheckValue carries out.
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Grid.Configuration

Namespace FastBoard.Config
<Configurable("Filter Editor")>
<SharedSettingsChanged(SharedSettingsChangedCategory.FastBoardViews)>
Public Class TimeFilterEditor
    Implements IFilterEditor
    Implements IConfigurable
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Defaults to GreaterThanOrEqualTo, so a new editor compares against Value, which starts at 0.
    ''' </summary>
    Private mFilterOperator As FastFilterOperator = FastFilterOperator.GreaterThanOrEqualTo
    <PropertyConfig("Operator", " Operator")>
    <System.ComponentModel.DefaultValue(7)>
    Public Property FOperator() As FastFilterOperator
        Get
            Return Me.mFilterOperator
        End Get
        Set(ByVal Value As FastFilterOperator)
            Me.mFilterOperator = Value
        End Set
    End Property


    ''' <summary>
    ''' The threshold in seconds for single-value operators. The attribute keeps the editor from
    ''' going below 0.
    ''' </summary>
    Private mdValue As Double = 0
    <PropertyConfig("Filter Value", " Time measured in seconds ", CustomEditor:="CommitOnlyNumSpin", DisplayDecimals:=5, MinValue:=0)>
    <System.ComponentModel.DefaultValue(0.0)>
    Public Property Value As Double
        Get
            Return Me.mdValue
        End Get
        Set(ByVal Value As Double)
            Me.mdValue = Value
        End Set
    End Property


    Private mdLBound As Double = 0
    <PropertyConfig("Lower Bound", "Lower Bound, measured in seconds", CustomEditor:="CommitOnlyNumSpin", DisplayDecimals:=5, MinValue:=0)>
    <System.ComponentModel.DefaultValue(0.0)>
    Public Property LowerBound As Double
        Get
            Return Me.mdLBound
        End Get
        Set(ByVal Value As Double)
            Me.mdLBound = Value
        End Set
    End Property

    Private mdUBound As Double = 0
    <PropertyConfig("Upper Bound", "Upper Bound, measured in seconds", CustomEditor:="CommitOnlyNumSpin", DisplayDecimals:=5, MinValue:=0)>
    <System.ComponentModel.DefaultValue(0.0)>
    Public Property UpperBound As Double
        Get
            Return Me.mdUBound
        End Get
        Set(ByVal Value As Double)
            Me.mdUBound = Value
        End Set
    End Property

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Options.FAST Board.Views"
        End Get
    End Property
    ''' <summary>
    ''' Returns True for the properties the current operator does not use. Under Between or
    ''' Excluding that is only "Value", and under any other operator it is "UpperBound" and
    ''' "LowerBound". Every other name returns False.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Dim ret As Boolean = False
        Select Case Me.FOperator
            Case Is = FastFilterOperator.Between, FastFilterOperator.Excluding
                Select Case propertyname
                    Case Is = "Value"
                        Return True
                    Case Else
                        Return False
                End Select
            Case Else
                Select Case propertyname
                    Case Is = "UpperBound", "LowerBound"
                        Return True
                    Case Else
                        Return False
                End Select
        End Select
        Return ret
    End Function
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Private msConfigID As String = System.Guid.NewGuid.ToString
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return Me.msConfigID
        End Get
    End Property
    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "FilterEditor"
        End Get
    End Property
    Public Function CheckValue(obj As Object) As Boolean Implements IFilterEditor.CheckValue
        Dim ret As Boolean = False
        Try
            ' The argument is converted implicitly to Date. A value that cannot be converted
            ' throws, and the Catch below turns that into False.
            Dim dt As Date = obj
            ' A default Date, the same as Nothing, is treated as no timestamp and fails the
            ' filter.
            If dt <> Nothing Then
                Dim dts As TimeSpan = HighResolutionDateTime.Now.Subtract(dt)
                ' The elapsed seconds go into the comparison. For example, a timestamp 90 seconds
                ' old passes LessThan 600 (90 < 600), passes Between 60 and 120, and fails
                ' Excluding 60 and 120.
                Dim dValue As Double = dts.TotalSeconds
                Select Case Me.FOperator
                    Case Is = FastFilterOperator.Between
                        Return (dValue >= Me.LowerBound AndAlso dValue <= Me.UpperBound)
                    Case Is = FastFilterOperator.EqualTo
                        Return (dValue = Me.Value)
                    Case Is = FastFilterOperator.GreaterThan
                        Return (dValue > Me.Value)
                    Case Is = FastFilterOperator.GreaterThanOrEqualTo
                        Return (dValue >= Me.Value)
                    Case Is = FastFilterOperator.LessThan
                        Return (dValue < Me.Value)
                    Case Is = FastFilterOperator.LessThanOrEqualTo
                        Return (dValue <= Me.Value)
                    Case Is = FastFilterOperator.Excluding
                        ' Passes only outside the closed range. With bounds 60 and 120, an age of
                        ' exactly 60 or 120 fails.
                        Return (dValue < Me.LowerBound OrElse dValue > Me.UpperBound)
                    Case Is = FastFilterOperator.NotEqualTo
                        Return (dValue <> Me.Value)
                End Select
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        ' Reached only when there is no timestamp, an exception occurred, or the operator matches
        ' none of the cases above. All three give False.
        Return ret
    End Function

    ''' <summary>
    ''' Single-value operators always count as configured, even with Value at 0. Range operators
    ''' need LowerBound strictly below UpperBound, so the default 0 and 0 range, or equal bounds, is
    ''' rejected.
    ''' </summary>
    Public Function IsConfigured() As Boolean Implements IFilterEditor.IsConfigured
        Dim ret As Boolean = True
        Select Case Me.FOperator
            Case Is = FastFilterOperator.Between, FastFilterOperator.Excluding
                If Me.LowerBound >= Me.UpperBound Then
                    ret = False
                End If
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' All four settings are copied whatever the operator, so switching the operator on the copy
    ''' later still finds the earlier values. The copy gets its own ObjectId.
    ''' </summary>
    Public Function CopyTo() As IFilterEditor Implements IFilterEditor.CopyTo
        Dim con As New TimeFilterEditor
        con.FOperator = Me.FOperator
        con.Value = Me.Value
        con.LowerBound = Me.LowerBound
        con.UpperBound = Me.UpperBound
        Return con
    End Function
    Public Overrides Function ToString() As String
        Dim ret As String = ""
        Try
            Select Case Me.FOperator
                Case Is = FastFilterOperator.Between, FastFilterOperator.Excluding
                    ' Range operators show the operator symbol followed by the bracketed bounds,
                    ' for example bounds 60 and 120 appear as "[60,120]" after the symbol.
                    ret = String.Format("{2} [{0},{1}]", Me.LowerBound, Me.UpperBound, modOptions.GetOperatorSymbol(Me.FOperator))
                Case Else
                    ' Other operators show the symbol followed by Value. If building the text
                    ' fails, the exception is traced and an empty string is returned.
                    ret = String.Format("{1} {0}", Me.Value, modOptions.GetOperatorSymbol(Me.FOperator))
            End Select
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return ret
    End Function
End Class
End Namespace
