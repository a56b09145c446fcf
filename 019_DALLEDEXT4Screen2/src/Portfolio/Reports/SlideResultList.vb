' Stores nullable doubles addressed by an integer step range from LowerBound to HigherBound,
' mapping each step to an array position by subtracting LowerBound. The sizing constructor copies
' the caller's array and GetValues hands back a copy. TryGetValue is the single lookup beneath Sum
' and all four display methods. Those methods format the found value as percent, price, ticks or
' dollars, and return an empty string with False when no value is stored. Sum combines two lists
' step by step when their ranges match. Equality compares stored values only, and hashing uses
' their count.
Imports System.Text

Namespace Portfolio.Reports
''' <summary>
''' Stores a list of Double? values that represent changes in a range of values represented by an indexer, typically  -7 to +7 and 0.
''' That is by X ticks or by Y dollars, lowerbound is a negative integer in this case
''' </summary>
Public Class SlideResultList
    Implements IEnumerable
    Implements IEquatable(Of SlideResultList)

    ''' <summary>
    ''' LowerBound, HigherBound and Length are fixed at construction; for example, LowerBound -7
    ''' with 15 values gives HigherBound 7.
    ''' </summary>
    Private moValues() As Double?
    Public ReadOnly LowerBound As Integer = 0
    Public ReadOnly HigherBound As Integer = 0
    Public ReadOnly Length As Integer = 0

    Private mblnIsEmpty As Boolean = False

    ''' <summary>
    ''' Creates the empty list: one Nothing slot, but Length 0 and IsEmpty True, which Sum treats as
    ''' absent.
    ''' </summary>
    Public Sub New()
        ReDim moValues(0)
        mblnIsEmpty = True
    End Sub
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return mblnIsEmpty
        End Get
    End Property

    ''' <summary>
    ''' Copies values so later changes to the caller's array do not reach this list. A Nothing or
    ''' zero-length array throws inside the Try and is only traced, leaving moValues Nothing, all
    ''' bounds 0 and IsEmpty False.
    ''' </summary>
    Public Sub New(ByVal lowerbound As Integer, ByVal values As Double?())
        Try
            If values Is Nothing OrElse values.Length = 0 Then Throw New Exception("ResultList::New Error: Result list has to be created with a non zero length list of values.")
            Me.LowerBound = lowerbound
            Me.Length = values.Length
            Me.HigherBound = lowerbound + Me.Length - 1

            ReDim moValues(values.Length - 1)
            For index As Integer = 0 To values.Length - 1
                moValues(index) = values(index)
            Next index
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a copy so callers cannot alter the stored values; a zero-length store gives Nothing.
    ''' </summary>
    Public Function GetValues() As Double?()
        Dim oValues() As Double? = Nothing
        Try
            If moValues.Length > 0 Then
                oValues = New Double?() {}
                ReDim oValues(moValues.Length - 1)
                moValues.CopyTo(oValues, 0)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return oValues
    End Function

    ''' <summary>
    ''' If only one side is non-empty, the result copies it; if both are non-empty, they must share
    ''' Length and LowerBound, or an empty list is returned. Per step, a missing side counts as 0,
    ''' and a slot stays Nothing only when both sides lack a value. For example, {1, Nothing,
    ''' Nothing} + {2, 4, Nothing} gives {3, 4, Nothing}.
    ''' </summary>
    Public Shared Function Sum(ByVal value1 As SlideResultList, ByVal value2 As SlideResultList) As SlideResultList
        Dim lresult As New SlideResultList
        Dim values1? As Double = Nothing
        Dim values2? As Double = Nothing

        Try
            If Not (value1 Is Nothing OrElse value1.IsEmpty) OrElse (value2 IsNot Nothing AndAlso Not value2.IsEmpty) Then
                If (value1 Is Nothing OrElse value1.IsEmpty) AndAlso (value2 IsNot Nothing AndAlso Not value2.IsEmpty) Then
                    lresult = New SlideResultList(value2.LowerBound, value2.GetValues)
                ElseIf value1 IsNot Nothing AndAlso Not value1.IsEmpty AndAlso (value2 Is Nothing OrElse value2.IsEmpty) Then
                    lresult = New SlideResultList(value1.LowerBound, value1.GetValues)
                ElseIf value1.Length = value2.Length AndAlso value1.LowerBound = value2.LowerBound Then
                    Dim ldblValues(value1.Length - 1) As Double?
                    Dim index As Integer = 0
                    For i As Integer = value1.LowerBound To value1.HigherBound
                        values1 = Nothing
                        values2 = Nothing

                        value1.TryGetValue(i, values1)
                        value2.TryGetValue(i, values2)
                        If values1.HasValue OrElse values2.HasValue Then

                            ldblValues.SetValue(values1.GetValueOrDefault + values2.GetValueOrDefault, index)
                        End If
                        index += 1
                    Next i
                    lresult = New SlideResultList(value1.LowerBound, ldblValues)
                End If
            End If


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return lresult
    End Function


    Friend Function GetInternalIndex(ByVal index As Integer) As Integer
        Try
            GetInternalIndex = index - Me.LowerBound
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Function

    ''' <summary>
    ''' With LowerBound -7 and 15 values, step -7 reads position 0, step 7 reads position 14, and
    ''' step 8 falls outside and returns False with value Nothing. A stored Nothing also returns
    ''' False.
    ''' </summary>
    Public Function TryGetValue(ByVal index As Integer, ByRef value As Double?) As Boolean
        Dim lblnHasValue As Boolean = False

        Try

            Dim lintindex As Integer = GetInternalIndex(index)

            If moValues IsNot Nothing AndAlso lintindex >= 0 And lintindex < moValues.Length Then
                value = moValues(lintindex)
                If value.HasValue Then lblnHasValue = True
            Else
                value = Nothing
                lblnHasValue = False
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return lblnHasValue
    End Function
    ''' <summary>
    ''' Yields the raw stored slots in position order, including Nothing entries.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moValues.GetEnumerator()
    End Function

    ''' <summary>
    ''' Validates a Result List, results that don't exist will be 0.    
    ''' </summary>
    ''' <param name="obj">all cycledate od</param>
    ''' <returns>True is the list is the same, false if not or if obj is invalid</returns>
    ''' <remarks>3$, x days returns 0.  E.g. TryGetValue may return no value but you can't test for 0</remarks>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals1(TryCast(obj, SlideResultList))
    End Function
    ''' <summary>
    ''' Lists are equal when the stored arrays match element by element; bounds are not compared, so
    ''' the same values over different ranges count as equal.
    ''' </summary>
    Public Overloads Function Equals1(ByVal other As SlideResultList) As Boolean Implements IEquatable(Of SlideResultList).Equals
        Dim lblnEqual As Boolean = False
        If Me Is other Then
            lblnEqual = True
        ElseIf other IsNot Nothing AndAlso
               Me.moValues IsNot Nothing AndAlso
               other.moValues IsNot Nothing Then
            If Me.moValues.SequenceEqual(other.moValues) Then
                lblnEqual = True
            End If
        End If
        Return lblnEqual
    End Function
    ''' <summary>
    ''' Equal lists hold the same number of values, so hashing by count stays consistent with
    ''' Equals1.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return moValues.Length.GetHashCode()
    End Function
    Public Function TryGetValueDisplayAsPercent(ByVal index As Integer, ByRef value As String) As Boolean
        Dim lblnHasValue As Boolean = False

        Try
            Dim ldblvalue As Double? = Nothing
            If Me.TryGetValue(index, ldblvalue) Then
                If (ldblvalue IsNot Nothing) Then
                    ' Values are fractions. Example: 0.005 shows as "0.5%", and zero as "0%".
                    If ldblvalue <> 0 Then
                        value = String.Format("{0:0.####}%", ldblvalue * 100)
                    Else
                        value = "0%"
                    End If
                Else
                    value = "n/a"
                End If
                lblnHasValue = True
            Else
                value = ""
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lblnHasValue
    End Function
    ''' <summary>
    ''' Treats the stored value as cash and passes it through Price.FromCash and then
    ''' Price.ToDisplay, with conv as the market conversion for both.
    ''' </summary>
    Friend Function TryGetValueDisplayAsPrice(ByVal conv As PriceConversionDefinition, ByVal index As Integer, ByRef value As String) As Boolean
        Dim lblnHasValue As Boolean = False

        Try
            Dim ldblvalue As Double? = Nothing
            If Me.TryGetValue(index, ldblvalue) Then
                value = Price.ToDisplay(CType(conv, Price.IMarketConversion), Price.FromCash(CType(conv, Price.IMarketConversion), ldblvalue.GetValueOrDefault))
                lblnHasValue = True
            Else
                value = ""
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lblnHasValue
    End Function


    Friend Function TryGetValueDisplayAsTicks(ByVal index As Integer, ByRef value As String) As Boolean
        Dim lblnHasValue As Boolean = False

        Try
            Dim ldblvalue As Double? = Nothing
            If Me.TryGetValue(index, ldblvalue) Then
                ' Formats with grouped digits, up to three decimals and at least one integer
                ' digit: 1234.5 shows as "1,234.5" and 0 as "0".
                value = String.Format("{0:###,###,###,##0.###}", ldblvalue)
                lblnHasValue = True
            Else
                value = ""
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lblnHasValue
    End Function
    Public Function TryGetValueDisplayAsDollars(ByVal index As Integer, ByRef value As String) As Boolean
        Dim lblnHasValue As Boolean = False

        Try
            Dim ldblvalue As Double? = Nothing
            If Me.TryGetValue(index, ldblvalue) Then
                ' Rounds to whole dollars with grouping; the final 0 placeholder makes zero show
                ' as "$0", and 1500.6 gives "$1,501".
                value = String.Format("{0:$###,###,###,##0}", ldblvalue)
                lblnHasValue = True
            Else
                value = ""
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lblnHasValue
    End Function

    ''' <summary>
    ''' List of values 0, 5, 10, 15, 20 etc.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Lists every slot separated by commas, with Nothing shown as "N/A", for example "-10,
        ' N/A, 0"; with no stored array it falls back to the type name.
        Dim lstrvalue As String = MyBase.ToString
        Try

            If moValues IsNot Nothing Then
                Dim lsb As New StringBuilder
                For Each value As Double? In moValues
                    If lsb.Length <> 0 Then lsb.Append(", ")
                    If value.HasValue Then
                        lsb.Append(value.Value.ToString)
                    Else : lsb.Append("N/A")
                    End If
                Next
                lstrvalue = lsb.ToString
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lstrvalue
    End Function
End Class
End Namespace
