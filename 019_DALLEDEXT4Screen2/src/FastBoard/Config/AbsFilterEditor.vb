' Tests numeric values by their absolute magnitude against a chosen comparison operator, and
' exposes the operator, a single value and a pair of range bounds as configurable settings.
' CheckValue converts the input to Double and drops its sign, then compares it either with Value
' or with the LowerBound/UpperBound pair, depending on FOperator. FilterProperty and IsConfigured
' follow the same split: Between and Excluding use the bounds, and every other operator uses
' Value. CopyTo clones the four settings into a new editor, and ToString renders the operator
' symbol with whichever operand is in use.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings
Imports System.ComponentModel

Namespace FastBoard.Config

    <SharedSettingsChanged(SharedSettingsChangedCategory.FastBoardViews), _
        Configurable("Filter Editor")> _
    Public Class AbsFilterEditor
        Implements IFilterEditor
        Implements IConfigurable

        Private mFilterOperator As FastFilterOperator = FastFilterOperator.GreaterThanOrEqualTo
        Private mdValue As Double = 0.0
        Private mdLBound As Double = 0.0
        Private mdUBound As Double = 0.0

        ''' <summary>
        ''' Each instance gets a new GUID string as its ObjectId, and CopyTo does not carry it over,
        ''' so a copy has its own ID.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid().ToString()
        <PropertyConfig("Operator", " Operator"), DefaultValue(FastFilterOperator.GreaterThanOrEqualTo)>
        Public Property FOperator As FastFilterOperator
            Get
                Return mFilterOperator
            End Get
            Set(value As FastFilterOperator)
                mFilterOperator = value
            End Set
        End Property

        ''' <summary>
        ''' The minimum of zero matches CheckValue, which compares only absolute values and so never
        ''' sees anything below zero.
        ''' </summary>
        <PropertyConfig("Filter Value", " Filter Value",
                          MinValue:=0.0,
                          CustomEditor:="CommitOnlyNumSpin",
                          DisplayDecimals:=5), DefaultValue(0.0)>
        Public Property Value As Double
            Get
                Return mdValue
            End Get
            Set(value As Double)
                mdValue = value
            End Set
        End Property

        <PropertyConfig("Lower Bound", "Lower Bound",
                     MinValue:=0.0,
                     CustomEditor:="CommitOnlyNumSpin",
                     DisplayDecimals:=5), DefaultValue(0.0)>
        Public Property LowerBound As Double
            Get
                Return mdLBound
            End Get
            Set(value As Double)
                mdLBound = value
            End Set
        End Property

        <PropertyConfig("Upper Bound", "Upper Bound",
                    MinValue:=0.0,
                    CustomEditor:="CommitOnlyNumSpin",
                    DisplayDecimals:=5), DefaultValue(0.0)>
        Public Property UpperBound As Double
            Get
                Return mdUBound
            End Get
            Set(value As Double)
                mdUBound = value
            End Set
        End Property

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.FAST Board.Views"
            End Get
        End Property

        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            ' Returns True for the operand the current operator does not use: Value under Between
            ' or Excluding, and the two bounds otherwise. Any other property name yields False.
            FilterProperty = False
            Select Case FOperator

                Case FastFilterOperator.Between, FastFilterOperator.Excluding
                    Select Case propertyname
                        Case "Value"
                            FilterProperty = True
                        Case Else
                    End Select
                Case Else
                    Select Case propertyname
                        Case "UpperBound", "LowerBound"
                            FilterProperty = True
                        Case Else
                    End Select
            End Select
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "FilterEditor"
            End Get
        End Property

        Public Function CheckValue(obj As Object) As Boolean Implements IFilterEditor.CheckValue
            ' Starts as False, so an input that CDbl cannot convert is traced and rejected. An
            ' operator with no case below is also rejected.
            CheckValue = False
            Try
                Dim dVal As Double = CDbl(obj)
                ' For example, an input of -7.5 with GreaterThan and a Value of 5 becomes 7.5,
                ' which passes because 7.5 > 5.
                dVal = Math.Abs(dVal)
                Select Case FOperator
                    Case FastFilterOperator.Between
                        ' Between is inclusive at both ends, and Excluding is its exact
                        ' complement. With bounds 2 and 4, an input of 2 passes Between and fails
                        ' Excluding.
                        CheckValue = dVal >= LowerBound AndAlso dVal <= UpperBound
                    Case FastFilterOperator.EqualTo
                        ' This is an exact floating-point comparison, so values that differ only
                        ' in their last bits do not match.
                        CheckValue = dVal = Value
                    Case FastFilterOperator.GreaterThan
                        CheckValue = dVal > Value
                    Case FastFilterOperator.GreaterThanOrEqualTo
                        CheckValue = dVal >= Value
                    Case FastFilterOperator.LessThan
                        CheckValue = dVal < Value
                    Case FastFilterOperator.LessThanOrEqualTo
                        CheckValue = dVal <= Value
                    Case FastFilterOperator.Excluding
                        CheckValue = dVal < LowerBound OrElse dVal > UpperBound
                    Case FastFilterOperator.NotEqualTo
                        CheckValue = Not (dVal = Value)
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Function

        Public Function IsConfigured() As Boolean Implements IFilterEditor.IsConfigured
            IsConfigured = True
            Select Case FOperator
                Case FastFilterOperator.Between, FastFilterOperator.Excluding
                    ' A range needs LowerBound strictly below UpperBound. The default bounds are
                    ' both 0.0, so a new editor switched to Between or Excluding is unconfigured
                    ' until its bounds are set. Single-value operators always count as configured,
                    ' even with a Value of 0.
                    If LowerBound >= UpperBound Then IsConfigured = False
            End Select
        End Function

        Public Function CopyTo() As IFilterEditor Implements IFilterEditor.CopyTo
            ' Copies through the public properties, so the new instance keeps its own freshly
            ' generated config ID.
            Dim mFEditor As New AbsFilterEditor
            mFEditor.FOperator = FOperator
            mFEditor.Value = Value
            mFEditor.LowerBound = LowerBound
            mFEditor.UpperBound = UpperBound
            Return mFEditor
        End Function

        Public Overrides Function ToString() As String
            ' Starts empty, so if formatting throws, the exception is traced and an empty string
            ' is returned.
            ToString = ""
            Try
                Select Case FOperator
                    Case FastFilterOperator.Between, FastFilterOperator.Excluding
                        ' For example, Between with bounds 1 and 3 yields the operator symbol
                        ' followed by " [1,3]".
                        ToString = $"{GetOperatorSymbol(FOperator)} [{LowerBound},{UpperBound}]"
                    Case Else
                        ToString = $"{GetOperatorSymbol(FOperator)} {Value}"
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Function

    End Class
End Namespace
