' Provides two grid editing pieces for FAST Board configuration: a popup editor that opens a
' topmost check-list form while always showing a fixed caption, and a numeric filter that tests
' values against a configurable operator. The filter's operator splits its settings into two
' groups. Between and Excluding use LowerBound and UpperBound, and the other operators use Value.
' FilterProperty, IsConfigured, CheckValue and ToString all branch on that same split. CopyTo
' yields a separate filter with the same four settings but its own ObjectId.
Imports DALLEDEX.T4Grid.UserEdit.Editors


Namespace FastBoard.Config
    ''' <summary>
    ''' Popup editor whose cell text never reflects the edited value; only the caption given at
    ''' construction is shown.
    ''' </summary>
    Friend Class CheckListEditor
        Inherits T4Grid.UserEdit.Editors.PopupEditor

        Private mstrDisplay As String = "Click..."

        ''' <summary>
        ''' This is the only constructor, so the "Click..." initializer is always replaced by the
        ''' caller's caption, even when that caption is Nothing.
        ''' </summary>
        Friend Sub New(ByVal display As String)
            mstrDisplay = display
        End Sub

        Protected Overrides Function OnCreatePopupForm() As System.Windows.Forms.Form
            Dim nform As New T4Grid.UserEdit.Editors.CheckListEditPopupForm
            ' TopMost keeps the popup above other non-topmost windows while the user ticks items.
            nform.TopMost = True
            Return nform
        End Function

        ''' <summary>
        ''' Both editorValue and displayText are ignored, so the cell shows the same caption however
        ''' many items are checked.
        ''' </summary>
        Protected Overrides Function OnCustomDisplayText(ByVal editorValue As Object, ByVal displayText As String) As String
            Return mstrDisplay
        End Function
    End Class

    <T4Grid.Configuration.Configurable("Filter Editor")>
    <Settings.SharedSettingsChanged(Settings.SharedSettingsChangedCategory.FastBoardViews)>
    Public Class ActualValueFilterEditor
        Implements IFilterEditor
        Implements T4Grid.Configuration.IConfigurable

#Region "Properties"


        ''' <summary>
        ''' With this default operator and Value at 0, a new filter passes every number that is zero
        ''' or greater.
        ''' </summary>
        Private mFilterOperator As modOptions.FastFilterOperator = modOptions.FastFilterOperator.GreaterThanOrEqualTo
        <T4Grid.Configuration.PropertyConfigAttribute("Operator", " Operator")>
        <System.ComponentModel.DefaultValue(modOptions.FastFilterOperator.GreaterThanOrEqualTo)>
        Public Property FOperator As modOptions.FastFilterOperator
            Get
                Return mFilterOperator
            End Get
            Set(ByVal value As modOptions.FastFilterOperator)
                mFilterOperator = value
            End Set
        End Property

        Private mdValue As Double = 0
        ''' <summary>
        ''' MinValue 0 limits the configuration editor to non-negative values; assignments made in
        ''' code are not checked here.
        ''' </summary>
        <T4Grid.Configuration.PropertyConfigAttribute("Filter Value", " Filter Value", MinValue:=0.0, CustomEditor:="CommitOnlyNumSpin", DisplayDecimals:=5)>
        <System.ComponentModel.DefaultValue(0.0)>
        Public Property Value As Double
            Get
                Return mdValue
            End Get
            Set(ByVal value As Double)
                mdValue = value
            End Set
        End Property

        Private mdLBound As Double = 0
        <T4Grid.Configuration.PropertyConfigAttribute("Lower Bound", "Lower Bound", MinValue:=0.0, CustomEditor:="CommitOnlyNumSpin", DisplayDecimals:=5)>
        <System.ComponentModel.DefaultValue(0.0)>
        Public Property LowerBound As Double
            Get
                Return mdLBound
            End Get
            Set(ByVal value As Double)
                mdLBound = value
            End Set
        End Property

        Private mdUBound As Double = 0
        <T4Grid.Configuration.PropertyConfigAttribute("Upper Bound", "Upper Bound", MinValue:=0.0, CustomEditor:="CommitOnlyNumSpin", DisplayDecimals:=5)>
        <System.ComponentModel.DefaultValue(0.0)>
        Public Property UpperBound As Double
            Get
                Return mdUBound
            End Get
            Set(ByVal value As Double)
                mdUBound = value
            End Set
        End Property


        Public ReadOnly Property Category As String Implements T4Grid.Configuration.IConfigurable.Category
            Get
                Return "Options.FAST Board.Views"
            End Get
        End Property

        ''' <summary>
        ''' Returns True exactly for the properties the current operator does not use. For Between
        ''' or Excluding that is "Value"; for any other operator it is "UpperBound" and
        ''' "LowerBound". Any other name gives False.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.FilterProperty
            Dim iret As Boolean = False
            Select Case Me.FOperator
                Case modOptions.FastFilterOperator.Between, modOptions.FastFilterOperator.Excluding
                    Select Case propertyname
                        Case "Value" : iret = True
                    End Select
                Case Else
                    Select Case propertyname
                        Case "UpperBound", "LowerBound" : iret = True
                    End Select
            End Select
            Return iret
        End Function

        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.IsEnabled
            Return True
        End Function

        ''' <summary>
        ''' A new GUID is made per instance, so each filter, including every copy made by CopyTo,
        ''' gets a distinct ObjectId.
        ''' </summary>
        Private msConfigID As String = System.Guid.NewGuid.ToString
        Public ReadOnly Property ObjectId As String Implements T4Grid.Configuration.IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements T4Grid.Configuration.IConfigurable.ObjectName
            Get
                Return "FilterEditor"
            End Get
        End Property

        Public Function CheckValue(ByVal obj As Object) As Boolean Implements IFilterEditor.CheckValue
            Dim iret As Boolean = False
            Try
                ' CDbl turns Nothing into 0, so a null cell is tested as zero. A value that cannot
                ' be converted throws and ends up in the Catch.
                Dim cval As Double = CDbl(obj)
                Select Case FOperator
                    Case modOptions.FastFilterOperator.Between
                        ' Both ends are inclusive: with bounds [2,5], the values 2 and 5 both
                        ' pass.
                        iret = cval >= LowerBound AndAlso cval <= UpperBound
                    Case modOptions.FastFilterOperator.EqualTo
                        iret = cval = Value
                    Case modOptions.FastFilterOperator.GreaterThan
                        iret = cval > Value
                    Case modOptions.FastFilterOperator.GreaterThanOrEqualTo
                        iret = cval >= Value
                    Case modOptions.FastFilterOperator.LessThan
                        iret = cval < Value
                    Case modOptions.FastFilterOperator.LessThanOrEqualTo
                        iret = cval <= Value
                    Case modOptions.FastFilterOperator.Excluding
                        ' Strictly outside the range, so this is the complement of Between: with
                        ' [2,5], 5 fails here and 5.1 passes.
                        iret = cval < LowerBound OrElse cval > UpperBound
                    Case modOptions.FastFilterOperator.NotEqualTo
                        iret = cval <> Value
                End Select
            Catch ex As Exception
                ' Conversion or comparison errors are traced and swallowed, so the value is
                ' treated as not matching, and False is returned.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return iret
        End Function

        Public Function IsConfigured() As Boolean Implements IFilterEditor.IsConfigured
            Dim iret As Boolean = True
            Select Case FOperator
                Case modOptions.FastFilterOperator.Between, modOptions.FastFilterOperator.Excluding
                    ' Equal bounds also count as unconfigured: [3,3] is rejected even though
                    ' Between could match 3. Other operators are always reported as configured.
                    If LowerBound >= UpperBound Then iret = False
            End Select
            Return iret
        End Function

        Public Function CopyTo() As IFilterEditor Implements IFilterEditor.CopyTo
            ' The fresh instance gets its own GUID, so the copy shares settings but not ObjectId.
            Dim nFilter As New ActualValueFilterEditor
            nFilter.FOperator = FOperator
            nFilter.Value = Value
            nFilter.LowerBound = LowerBound
            nFilter.UpperBound = UpperBound
            Return nFilter
        End Function

        Public Overrides Function ToString() As String
            Dim iret As String = ""
            Try
                Select Case FOperator
                    Case modOptions.FastFilterOperator.Between, modOptions.FastFilterOperator.Excluding
                        ' Puts the operator symbol first, then the bounds: LowerBound 2 and
                        ' UpperBound 5 render as the symbol followed by " [2,5]".
                        iret = String.Format("{2} [{0},{1}]", LowerBound, UpperBound, modOptions.GetOperatorSymbol(FOperator))
                    Case Else
                        iret = String.Format("{1} {0}", Value, modOptions.GetOperatorSymbol(FOperator))
                End Select
            Catch ex As Exception
                ' If formatting or symbol lookup throws, the error is traced and an empty string
                ' is returned.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return iret
        End Function

#End Region

    End Class

End Namespace
