' Decides whether an object passes a filter by comparing two of its own properties with each
' other, both read through reflection by name. ColumnBelongs reads both values and chooses a typed
' Check overload from the first value's type. It converts both values to that type and applies the
' relational operator once, with no list of values involved. The operator, both property names and
' the case-sensitivity flag are fields set by the constructor; the first property name, the
' operator and the flag can be changed later through properties.
Imports System.Collections.Generic
Imports System.Reflection
Public Class FilterDynamic
    Implements IFilter
	'---------------------------------------------------------------------------------------------------------
    'List of items to compare against
    '---------------------------------------------------------------------------------------------------------
    Private mstrProperty As String
    Private mstrName As String
    Private meRelationalOperator As RelationalOperatorType
    ''' <summary>
    ''' Name of the second property on the same item; it supplies the right-hand side of every
    ''' comparison.
    ''' </summary>
    Private mstrPropertyCompare As String
    Private mblnCaseSensative As Boolean

	'---------------------------------------------------------------------------------------------------------
    'Constructors
    '---------------------------------------------------------------------------------------------------------
    Public Sub New()
		
	End Sub
    Public Sub New(ByVal pstrProperty As String _
                    , ByVal pstrName As String _
                    , ByVal peRelationalOperator As RelationalOperatorType _
                    , ByVal pblnCaseSensative As Boolean _
                    , ByVal pstrPropertyCompare As String)

        mstrProperty = pstrProperty
        mstrName = pstrName
        meRelationalOperator = peRelationalOperator
        mblnCaseSensative = pblnCaseSensative
        mstrPropertyCompare = pstrPropertyCompare
    End Sub

	'---------------------------------------------------------------------------------------------------------
    'Check if this column is has including this value based on compare operator
    '---------------------------------------------------------------------------------------------------------
    Friend Function ColumnBelongs(ByVal poItem As Object) As Boolean Implements IFilter.ColumnBelongs
        ' Both names are looked up on the item's runtime type. If either is missing, the function
        ' ends without a Return and yields False.
        Dim lo1Property As PropertyInfo = poItem.GetType().GetProperty(mstrProperty)
        Dim lo2Property As PropertyInfo = poItem.GetType().GetProperty(mstrPropertyCompare)

        If Not lo1Property Is Nothing AndAlso Not lo2Property Is Nothing Then
            Dim lo1PropertyValue As Object = lo1Property.GetValue(poItem, Nothing)
            Dim lo2PropertyValue As Object = lo2Property.GetValue(poItem, Nothing)
            ' When the first value is Nothing, its declared type decides the overload, so a
            ' Nothing String still reaches the String Check. The second value is converted to the
            ' first one's type, and a Nothing second value becomes that type's default (0, False,
            ' Nothing string or default Date).
            Dim lo1Type As Type = If(lo1PropertyValue Is Nothing, lo1Property.PropertyType, lo1PropertyValue.GetType)

            'Check if contains a value
            Select Case True
                ' No Try block surrounds these conversions, so a second value that can't be
                ' converted, such as text that isn't a date, raises an exception to the caller.
                Case GetType(DateTime) Is lo1Type
                    Return Me.Check(CDate(lo1PropertyValue), CDate(lo2PropertyValue))
                Case GetType(String) Is lo1Type
                    Return Me.Check(CStr(lo1PropertyValue), CStr(lo2PropertyValue))
                Case GetType(Int32) Is lo1Type
                    Return Me.Check(CInt(lo1PropertyValue), CInt(lo2PropertyValue))
                Case GetType(Boolean) Is lo1Type
                    Return Me.Check(CBool(lo1PropertyValue), CBool(lo2PropertyValue))
                Case GetType(Double) Is lo1Type
                    Return Me.Check(CDbl(lo1PropertyValue), CDbl(lo2PropertyValue))
                ' Enums take the Int32 overload only when both values are enums, and they are
                ' compared by their integer values.
                Case lo1Type.IsEnum AndAlso lo2PropertyValue.GetType.IsEnum
                    Return Me.Check(CInt(lo1PropertyValue), CInt(lo2PropertyValue))
                Case Else
                    ' Other types, such as Int64 or Decimal, never pass.
                    Return False
            End Select
        End If
    End Function

	'---------------------------------------------------------------------------------------------------------
    'Properties
    '---------------------------------------------------------------------------------------------------------
    Public Property CaseSensative() As Boolean
        Get
            Return mblnCaseSensative
        End Get
        Set(ByVal Value As Boolean)
            mblnCaseSensative = Value
        End Set
    End Property

	'---------------------------------------------------------------------------------------------------------
    'Check value based on operator
    '---------------------------------------------------------------------------------------------------------
    Private Function Check(ByVal pValue As Date, ByVal pValue2 As Date) As Boolean
        ' A single comparison decides the result here. IsLike compares culture-dependent text
        ' forms of the two dates.
        Select Case meRelationalOperator
            Case RelationalOperatorType.Equal
                Return pValue = pValue2
            Case RelationalOperatorType.GreaterOrEqual
                Return pValue >= pValue2
            Case RelationalOperatorType.GreaterThen
                Return pValue > pValue2
            Case RelationalOperatorType.LessOrEqual
                Return pValue <= pValue2
            Case RelationalOperatorType.LessThen
                Return pValue < pValue2
            Case RelationalOperatorType.NotEqual
                Return pValue <> pValue2
            Case RelationalOperatorType.IsLike
                Return CStr(pValue) Like "*" & CStr(pValue2) & "*"
            Case Else
                Return False
        End Select
    End Function

    Private Function Check(ByVal pValue As String, ByVal pValue2 As String) As Boolean
        ' Nothing on either side becomes an empty string, so two Nothing values count as Equal.
        If pValue Is Nothing Then pValue = ""
        If pValue2 Is Nothing Then pValue2 = ""
		Dim lstrValue As String
		Dim lstrValue2 As String
		' Case-insensitive mode upper-cases both sides with the current culture. Ordering
		' operators follow the project's Option Compare setting.
		If Not mblnCaseSensative Then
			lstrValue = pValue.ToUpper()
			lstrValue2 = pValue2.ToUpper()
		Else
			lstrValue = pValue
			lstrValue2 = pValue2
		End If
		
        Select Case meRelationalOperator
            Case RelationalOperatorType.Equal
                Return lstrValue = lstrValue2
            Case RelationalOperatorType.GreaterOrEqual
                Return lstrValue >= lstrValue2
            Case RelationalOperatorType.GreaterThen
                Return lstrValue > lstrValue2
            Case RelationalOperatorType.LessOrEqual
                Return lstrValue <= lstrValue2
            Case RelationalOperatorType.LessThen
                Return lstrValue < lstrValue2
            Case RelationalOperatorType.NotEqual
                Return lstrValue <> lstrValue2
            Case RelationalOperatorType.IsLike
                ' The second value becomes a substring pattern: first "XABY" with second "AB"
                ' passes. Wildcard characters inside the second value keep their Like meaning.
                Return lstrValue Like "*" & lstrValue2 & "*"
            Case Else
                Return False
        End Select
    End Function

    Private Function Check(ByVal pValue As Int32, ByVal pValue2 As Int32) As Boolean
        ' The Or and And flag operators are not handled here, so in this class they fall to Case
        ' Else and fail.
        Select Case meRelationalOperator
            Case RelationalOperatorType.Equal
                Return pValue = pValue2
            Case RelationalOperatorType.GreaterOrEqual
                Return pValue >= pValue2
            Case RelationalOperatorType.GreaterThen
                Return pValue > pValue2
            Case RelationalOperatorType.LessOrEqual
                Return pValue <= pValue2
            Case RelationalOperatorType.LessThen
                Return pValue < pValue2
            Case RelationalOperatorType.NotEqual
                Return pValue <> pValue2
            Case RelationalOperatorType.IsLike
                Return CStr(pValue) Like "*" & CStr(pValue2) & "*"
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Equal is an exact floating-point comparison; IsLike uses culture-dependent text forms.
    ''' </summary>
    Private Function Check(ByVal pValue As Double, ByVal pValue2 As Double) As Boolean
        Select Case meRelationalOperator
            Case RelationalOperatorType.Equal
                Return pValue = pValue2
            Case RelationalOperatorType.GreaterOrEqual
                Return pValue >= pValue2
            Case RelationalOperatorType.GreaterThen
                Return pValue > pValue2
            Case RelationalOperatorType.LessOrEqual
                Return pValue <= pValue2
            Case RelationalOperatorType.LessThen
                Return pValue < pValue2
            Case RelationalOperatorType.NotEqual
                Return pValue <> pValue2
            Case RelationalOperatorType.IsLike
                Return CStr(pValue) Like "*" & CStr(pValue2) & "*"
            Case Else
                Return False
        End Select
    End Function

    Private Function Check(ByVal pValue As Boolean, ByVal pValue2 As Boolean) As Boolean
        ' True converts to -1 and False to 0, so GreaterThen with True and False gives -1 > 0,
        ' which is False.
        Select Case meRelationalOperator
            Case RelationalOperatorType.Equal
                Return pValue = pValue2
            Case RelationalOperatorType.GreaterOrEqual
                Return CInt(pValue) >= CInt(pValue2)
            Case RelationalOperatorType.GreaterThen
                Return CInt(pValue) > CInt(pValue2)
            Case RelationalOperatorType.LessOrEqual
                Return CInt(pValue) <= CInt(pValue2)
            Case RelationalOperatorType.LessThen
                Return CInt(pValue) < CInt(pValue2)
            Case RelationalOperatorType.NotEqual
                Return pValue <> pValue2
            Case RelationalOperatorType.IsLike
                Return CStr(pValue) Like "*" & CStr(pValue2) & "*"
            Case Else
                Return False
        End Select
    End Function
    '---------------------------------------------------------------------------------------------------------
    'Properties
    '---------------------------------------------------------------------------------------------------------
    Public Property Name() As String Implements IFilter.Name
        Get
            Name = mstrName
        End Get
        Set(ByVal Value As String)
            mstrName = Value
        End Set
    End Property
    Public Property ColumnPropertyName() As String Implements IFilter.ColumnPropertyName
        Get
            ColumnPropertyName = mstrProperty
        End Get
        Set(ByVal Value As String)
            mstrProperty = Value
        End Set
    End Property
    ''' <summary>
    ''' Read on each comparison, so a change takes effect on the next ColumnBelongs call.
    ''' </summary>
    Public Property RelationalOperator() As RelationalOperatorType
        Get
            RelationalOperator = meRelationalOperator
        End Get
        Set(ByVal Value As RelationalOperatorType)
            meRelationalOperator = Value
        End Set
    End Property

End Class
