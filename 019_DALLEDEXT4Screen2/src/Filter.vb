' Decides whether an object passes a filter by reading one of its properties through reflection
' and comparing that value against a list of fixed values with a chosen relational operator.
' ColumnBelongs reads the property named by ColumnPropertyName and picks a typed Check overload
' from the runtime type of the value. That overload walks the value list and returns True on the
' first value that satisfies the operator. The operator, property name, case-sensitivity flag and
' value list are fields set by the constructor and changeable through the properties, so the next
' ColumnBelongs call uses whatever is stored at that moment.
Imports System.Collections.Generic
Imports System.Reflection
Public Class Filter
    Implements IFilter
	'---------------------------------------------------------------------------------------------------------
    'List of items to compare against
    '---------------------------------------------------------------------------------------------------------
    Private mstrProperty As String
    Private mstrName As String
    Private meRelationalOperator As RelationalOperatorType
    ''' <summary>
    ''' Values the property is compared with. It stays Nothing when the constructor gets no values.
    ''' Each element is converted to the loop type of the Check overload that runs (Date, String,
    ''' Int32, Double or Boolean).
    ''' </summary>
    Private moFilterValues As ArrayList
    ''' <summary>
    ''' When False, the String overload upper-cases both sides before comparing; the other overloads
    ''' ignore this flag.
    ''' </summary>
    Private mblnCaseSensative As Boolean

	'---------------------------------------------------------------------------------------------------------
    'Constructors
    '---------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal pstrProperty As String _
                    , ByVal pstrName As String _
                    , ByVal peRelationalOperator As RelationalOperatorType _
                    , ByVal pblnCaseSensative As Boolean _
                    , ByVal ParamArray poFilterValues() As Object)

        mstrProperty = pstrProperty
        mstrName = pstrName
        meRelationalOperator = peRelationalOperator
        mblnCaseSensative = pblnCaseSensative
        ' An empty ParamArray leaves the list as Nothing rather than an empty ArrayList. The Check
        ' loops then raise an exception, which their Catch logs, and the result is False.
        If Not poFilterValues Is Nothing AndAlso poFilterValues.Length > 0 Then
            moFilterValues = New ArrayList(poFilterValues)
        End If
    End Sub

	'---------------------------------------------------------------------------------------------------------
    'Check if this column is has including this value based on compare operator
    '---------------------------------------------------------------------------------------------------------
    Friend Function ColumnBelongs(ByVal poItem As Object) As Boolean Implements IFilter.ColumnBelongs
        ' The property is looked up by name on the item's runtime type, so one filter works on any
        ' class exposing that name. If no such property exists, the function ends without a Return
        ' and yields False.
        Dim loProperty As PropertyInfo = poItem.GetType().GetProperty(mstrProperty)
        If Not loProperty Is Nothing Then
            Dim loPropertyValue As Object = loProperty.GetValue(poItem, Nothing)
            ' A Nothing value has no runtime type to dispatch on. Only a String-typed property
            ' goes on to Check, with the value treated as an empty string; any other Nothing value
            ' fails the filter.
            If loPropertyValue Is Nothing Then
                If loProperty.PropertyType Is GetType(String) Then Return Me.Check(CStr(loPropertyValue))
                Return False
            End If

            'Check if contains a value
            Select Case True
                ' Dispatch is on the exact runtime type, so an Int64 or Decimal value falls
                ' through to Case Else and fails instead of being converted.
                Case GetType(DateTime) Is loPropertyValue.GetType
                    Return Me.Check(CDate(loPropertyValue))
                Case GetType(String) Is loPropertyValue.GetType
                    Return Me.Check(CStr(loPropertyValue))
                Case GetType(Int32) Is loPropertyValue.GetType
                    Return Me.Check(CInt(loPropertyValue))
                Case GetType(Boolean) Is loPropertyValue.GetType
                    Return Me.Check(CBool(loPropertyValue))
                Case GetType(Double) Is loPropertyValue.GetType
                    Return Me.Check(CDbl(loPropertyValue))
                ' Enums are compared by their integer value through the Int32 overload, which is
                ' the only overload offering the Or and And bit tests.
                Case loPropertyValue.GetType.IsEnum
                    Return Me.Check(CInt(loPropertyValue))
                Case Else
                    ' Unsupported types are traced under the Error category and never pass.
                    Trace.WriteLine("OrderFilter::CheckBelongs Filtering on an unrecognized type - " & loPropertyValue.GetType.ToString, "Error")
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
    Private Function Check(ByVal pValue As Date) As Boolean
        ' The function name holds the result: each filter value overwrites it, and the loop stops
        ' at the first True. The filter therefore passes if any one value satisfies the operator.
        Try
            ' Each element is converted to Date as it is read, so an element of another type
            ' raises an exception here.
            For Each lValue As Date In moFilterValues
                Select Case meRelationalOperator
                    Case RelationalOperatorType.Equal
                        Check = pValue = lValue
                    Case RelationalOperatorType.GreaterOrEqual
                        Check = pValue >= lValue
                    Case RelationalOperatorType.GreaterThen
                        Check = pValue > lValue
                    Case RelationalOperatorType.LessOrEqual
                        Check = pValue <= lValue
                    Case RelationalOperatorType.LessThen
                        Check = pValue < lValue
                    Case RelationalOperatorType.NotEqual
                        Check = pValue <> lValue
                    Case RelationalOperatorType.IsLike
                        ' IsLike compares text forms, which follow the current culture's date
                        ' format, and passes when the filter text appears anywhere inside the
                        ' value's text.
                        Dim lstrValue As String = CStr(lValue)
                        Dim lstrString As String = CStr(pValue)
                        Check = lstrString Like "*" & lstrValue & "*"
                    Case Else
                        Check = False
                End Select
                If Check Then Exit For
            Next
        Catch ex As Exception
            ' The exception is only traced. Since a True result always ends the loop first,
            ' reaching here leaves the result False.
            Trace.WriteLine("Filter::Check Error " & ex.ToString, "Error")
        End Try
    End Function

    Private Function Check(ByVal pValue As String) As Boolean
        Try
            Dim lstrValue As String
			Dim lstrString As String
			
			' A Nothing property value from ColumnBelongs is treated as an empty string, so Equal
			' with a filter value of "" passes it.
			If pValue Is Nothing Then pValue = ""
			' Case-insensitive mode upper-cases with the current culture: the item value once
			' here, and each filter value inside the loop.
			If Not mblnCaseSensative Then
				 lstrString = pValue.ToUpper()
			Else
				lstrString = pValue
			End If

            For Each lValue As String In moFilterValues
				If Not mblnCaseSensative Then
					lstrValue = lValue.ToUpper()
				Else
					lstrValue = lValue
				End If
                Select Case meRelationalOperator
                    Case RelationalOperatorType.Equal
                        ' Equality and ordering use Visual Basic string comparison, so their
                        ' behaviour follows the project's Option Compare setting.
                        Check = lstrString = lstrValue
                    Case RelationalOperatorType.GreaterOrEqual
                        Check = lstrString >= lstrValue
                    Case RelationalOperatorType.GreaterThen
                        Check = lstrString > lstrValue
                    Case RelationalOperatorType.LessOrEqual
                        Check = lstrString <= lstrValue
                    Case RelationalOperatorType.LessThen
                        Check = lstrString < lstrValue
                    Case RelationalOperatorType.NotEqual
                        Check = lstrString <> lstrValue
                    Case RelationalOperatorType.IsLike
                        ' The filter value is wrapped in * wildcards, so it matches as a
                        ' substring: filter "AB" passes "XABY". Characters such as ?, # or [
                        ' inside the filter value still act as Like pattern characters.
                        Check = lstrString Like "*" & lstrValue & "*"
                    Case Else
                        Check = False
                End Select
                If Check Then Exit For
            Next
        Catch ex As Exception
            Trace.WriteLine("Filter::Check Error " & ex.ToString, "Error")
        End Try
    End Function

    Private Function Check(ByVal pValue As Int32) As Boolean
        Try
            ' Any-match rule example: NotEqual with values 1 and 2 and item 1 gives 1<>1 False,
            ' then 1<>2 True, so the item passes.
            For Each lValue As Int32 In moFilterValues
                Select Case meRelationalOperator
                    Case RelationalOperatorType.Equal
                        Check = pValue = lValue
                    Case RelationalOperatorType.GreaterOrEqual
                        Check = pValue >= lValue
                    Case RelationalOperatorType.GreaterThen
                        Check = pValue > lValue
                    Case RelationalOperatorType.LessOrEqual
                        Check = pValue <= lValue
                    Case RelationalOperatorType.LessThen
                        Check = pValue < lValue
                    Case RelationalOperatorType.NotEqual
                        Check = pValue <> lValue
                    Case RelationalOperatorType.IsLike
                        Dim lstrValue As String = CStr(lValue)
                        Dim lstrString As String = CStr(pValue)
                        Check = lstrString Like "*" & lstrValue & "*"
                    Case RelationalOperatorType.Or
                        ' Or passes when every bit of the item is contained in the filter value.
                        ' Item 5 (101) with filter 7 (111) gives 5 Or 7 = 7, True; item 8 gives
                        ' 15, False.
                        Check = (pValue Or lValue) = lValue
                    Case RelationalOperatorType.And
                        ' And passes when every bit of the filter value is set in the item. Item 7
                        ' with filter 5 gives 7 And 5 = 5, True; item 4 gives 4, False. The other
                        ' overloads send these two operators to Case Else, so they fail there.
                        Check = (pValue And lValue) = lValue
                    Case Else
                        Check = False
                End Select
                If Check Then Exit For
            Next
        Catch ex As Exception
            Trace.WriteLine("Filter::Check Error " & ex.ToString, "Error")
        End Try
    End Function

    Private Function Check(ByVal pValue As Double) As Boolean
        Try
            ' Equal and NotEqual compare doubles exactly, so 0.1 + 0.2 does not equal 0.3. IsLike
            ' uses the culture-dependent text form of each number.
            For Each lValue As Double In moFilterValues
                Select Case meRelationalOperator
                    Case RelationalOperatorType.Equal
                        Check = pValue = lValue
                    Case RelationalOperatorType.GreaterOrEqual
                        Check = pValue >= lValue
                    Case RelationalOperatorType.GreaterThen
                        Check = pValue > lValue
                    Case RelationalOperatorType.LessOrEqual
                        Check = pValue <= lValue
                    Case RelationalOperatorType.LessThen
                        Check = pValue < lValue
                    Case RelationalOperatorType.NotEqual
                        Check = pValue <> lValue
                    Case RelationalOperatorType.IsLike
                        Dim lstrValue As String = CStr(lValue)
                        Dim lstrString As String = CStr(pValue)
                        Check = lstrString Like "*" & lstrValue & "*"
                    Case Else
                        Check = False
                End Select
                If Check Then Exit For
            Next
        Catch ex As Exception
            Trace.WriteLine("Filter::Check Error " & ex.ToString, "Error")
        End Try
    End Function

    Private Function Check(ByVal pValue As Boolean) As Boolean
        Try
            For Each lValue As Boolean In moFilterValues
                Select Case meRelationalOperator
                    Case RelationalOperatorType.Equal
                        Check = pValue = lValue
                    Case RelationalOperatorType.GreaterOrEqual
                        ' Booleans are ordered through CInt, where True is -1 and False is 0, so
                        ' True ranks below False. GreaterThen with item True and filter False
                        ' gives -1 > 0, which is False.
                        Check = CInt(pValue) >= CInt(lValue)
                    Case RelationalOperatorType.GreaterThen
                        Check = CInt(pValue) > CInt(lValue)
                    Case RelationalOperatorType.LessOrEqual
                        Check = CInt(pValue) <= CInt(lValue)
                    Case RelationalOperatorType.LessThen
                        Check = CInt(pValue) < CInt(lValue)
                    Case RelationalOperatorType.NotEqual
                        Check = pValue <> lValue
                    Case RelationalOperatorType.IsLike
                        Dim lstrValue As String = CStr(lValue)
                        Dim lstrString As String = CStr(pValue)
                        Check = lstrString Like "*" & lstrValue & "*"
                    Case Else
                        Check = False
                End Select
                If Check Then Exit For
            Next
        Catch ex As Exception
            Trace.WriteLine("Filter::Check Error " & ex.ToString, "Error")
        End Try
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
    ''' Read by every Check call, so a change takes effect on the next ColumnBelongs call.
    ''' </summary>
    Public Property RelationalOperator() As RelationalOperatorType
        Get
            RelationalOperator = meRelationalOperator
        End Get
        Set(ByVal Value As RelationalOperatorType)
            meRelationalOperator = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored list itself, so adding or removing items changes what later ColumnBelongs
    ''' calls compare against. Setting Nothing makes every check fail through the Catch.
    ''' </summary>
    Public Property Values() As ArrayList
        Get
            Return moFilterValues
        End Get
        Set(ByVal Value As ArrayList)
            moFilterValues = Value
        End Set
    End Property
End Class
