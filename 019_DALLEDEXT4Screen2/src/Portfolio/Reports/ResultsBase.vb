' Holds report results as named series of nullable doubles, each series an array addressed by an
' external index range that starts at LowerBound and spans Length slots. Values come in one at a
' time through SetValue, or all at once through SumAndApply, which rebuilds every series as the
' element-wise sum of two dictionaries. They go out through TryGetValue and TryGetValueDisplay,
' and the latter formats through the overridable TryGetFieldDisplayFormat. GetInternalIndex turns
' external indexes into array positions, so reads and writes depend on the bounds being set first.
' Equality compares the series key by key and value by value, while the hash uses only the series
' count.
Imports DALLEDEX.T4Screen2.Portfolio.Config

Namespace Portfolio.Reports
Public MustInherit Class ResultsBase
    Implements IEquatable(Of ResultsBase)

    ''' <summary>
    ''' Bounds are inclusive external indexes with HigherBound = LowerBound + Length - 1, set only
    ''' by the sizing constructor. The fields are public and writable, so changing one neither
    ''' updates the others nor resizes existing arrays.
    ''' </summary>
    Public LowerBound As Integer = 0
    Public HigherBound As Integer = 0
    Public Length As Integer = 0
    Public IsEmpty As Boolean

    ''' <summary>
    ''' Maps a field name to its values: arrays allocated by SetValue have Length slots, with
    ''' position 0 holding the value for LowerBound, while arrays built by SumAndApply take the
    ''' longer input's length.
    ''' </summary>
    Private moResultsList As New Dictionary(Of String, Double?())
    ''' <summary>
    ''' Leaves Length at 0 and IsEmpty True, so SetValue stores nothing and TryGetValue returns
    ''' False until the bounds are set.
    ''' </summary>
    Protected Friend Sub New()
        IsEmpty = True
    End Sub
    ''' <summary>
    ''' Throws for a length below 1; for example, lowerbound -7 with length 15 gives HigherBound 7.
    ''' </summary>
    Public Sub New(ByVal lowerbound As Integer, ByVal length As Integer)
        If length < 1 Then Throw New Exception("Results Base::Error:  Length must be greater then zero.")
        Me.LowerBound = lowerbound
        Me.Length = length
        Me.HigherBound = lowerbound + length - 1
        Me.IsEmpty = False
    End Sub
    ''' <summary>
    ''' Returns the live dictionary rather than a copy, so callers can add or replace series
    ''' directly.
    ''' </summary>
    Public ReadOnly Property ResultList As Dictionary(Of String, Double?())
        Get
            Return moResultsList
        End Get
    End Property
    ''' <summary>
    ''' With LowerBound -7, index -7 maps to position 0 and index 7 to position 14; no range check
    ''' is made here.
    ''' </summary>
    Friend Function GetInternalIndex(ByVal index As Integer) As Integer
        Try
            GetInternalIndex = index - Me.LowerBound
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Function
    Friend Function GetExternalIndex(ByVal index As Integer) As Integer
        Try
            GetExternalIndex = index + Me.LowerBound
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Function
    Public Sub SetValue(ByVal field As String, ByVal index As Integer, ByVal value As Double?)
        Try
            If Me.Length > 0 Then
                Dim lists() As Double? = New Double?() {}

                ' The first write to a field allocates an all-Nothing array of Length slots, and
                ' later writes reuse it. An index outside LowerBound..HigherBound raises an
                ' out-of-range exception that is traced, so the value is not stored.
                If Not moResultsList.TryGetValue(field, lists) Then
                    ReDim lists(Me.Length - 1)
                    moResultsList(field) = lists
                End If

                Dim i As Integer = GetInternalIndex(index)
                lists(i) = value
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hands back the stored array itself, so writes to it change the results; a missing field
    ''' gives False with list set to Nothing.
    ''' </summary>
    Public Function TryGetList(ByVal field As String, ByRef list() As Double?) As Boolean
        Dim lb As Boolean = False
        Try
            lb = moResultsList.TryGetValue(field, list)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return lb
    End Function

    Public Function TryGetValue(ByVal field As String, ByVal index As Integer, ByRef value As Double?) As Boolean
        Dim lblnGotValue As Boolean = False
        Dim ldblValue As Double? = Nothing

        Try

            If Me.Length > 0 Then
                Dim lists() As Double? = New Double?() {}
                ' An index outside the bounds throws inside the Try, and the exception is traced;
                ' False is returned with value left as the caller passed it.
                If (moResultsList.TryGetValue(field, lists)) Then
                    Dim i As Integer = GetInternalIndex(index)
                    ldblValue = lists(i)
                    ' A stored Nothing also returns False, so callers cannot tell an unset slot
                    ' from a missing field.
                    If ldblValue.HasValue Then
                        value = ldblValue
                        lblnGotValue = True
                    Else
                        value = Nothing
                        lblnGotValue = False
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return lblnGotValue
    End Function

    ''' <summary>
    ''' The base format applies to every field: a dollar sign followed by grouped whole digits.
    ''' </summary>
    Public Overridable Function TryGetFieldDisplayFormat(ByVal field As String, ByRef value As String) As Boolean
        value = "${0:###,###,###,###}"
        Return True
    End Function

    Public Overridable Function TryGetValueDisplay(ByVal field As String, ByVal index As Integer, ByRef value As String) As Boolean
        Dim lblnGotValue As Boolean = False
        Dim ldblValue As Double? = Nothing
        Dim lstrFormat As String = ""

        Try
            If Me.TryGetValue(field, index, ldblValue) Then

                If Not TryGetFieldDisplayFormat(field, lstrFormat) Then lstrFormat = "${0:###,###,###,###}"
                Dim dblValue = ldblValue.GetValueOrDefault
                value = String.Format(lstrFormat, ldblValue.GetValueOrDefault)
                ' The # placeholders print no digit for zero, so under the base format 0 becomes a
                ' bare "$" and is reported as no value with an empty string; 1234567.4 gives
                ' "$1,234,567" and True.
                If value <> "$" Then
                    lblnGotValue = True
                Else
                    value = ""
                End If
            Else
                value = ""

            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return lblnGotValue
    End Function

    ''' <summary>
    ''' Produces an element-wise sum padded to the longer input, where a slot stays Nothing only
    ''' when neither side has a value. For example, {1, Nothing, 3} and {2, 5} give {3, 5, 3}.
    ''' Either input may be Nothing, and if both are, the result is an empty array.
    ''' </summary>
    Public Shared Function SumValues(ByVal values1() As Double?, ByVal values2() As Double?) As Double?()
        Dim ldblValues() As Double? = New Double?() {}
        Dim lc1 As Double? = Nothing
        Dim lc2 As Double? = Nothing


        Try

            'make the new array the length of the larger of the two passed in lists
            Dim lintLen As Integer = 0
            If values1 IsNot Nothing Then lintLen = values1.Length
            If values2 IsNot Nothing Then lintLen = Math.Max(lintLen, values2.Length)
            ReDim ldblValues(lintLen - 1)
            For index As Integer = 0 To lintLen - 1
                lc1 = Nothing
                lc2 = Nothing
                If values1 IsNot Nothing Then
                    If index <= values1.Length - 1 Then lc1 = values1(index)
                End If
                If values2 IsNot Nothing Then
                    If index <= values2.Length - 1 Then lc2 = values2(index)
                End If
                If lc1.HasValue AndAlso lc2.HasValue Then
                    ldblValues(index) = lc1 + lc2
                ElseIf lc1.HasValue Then
                    ldblValues(index) = lc1
                ElseIf lc2.HasValue Then
                    ldblValues(index) = lc2
                Else
                    ldblValues(index) = Nothing
                End If
            Next

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return ldblValues
    End Function

    ''' <summary>
    ''' Replaces all existing series with sums over the union of both key sets, so a key present on
    ''' one side only is copied through unchanged. If either dictionary is Nothing the results end
    ''' up empty. LowerBound and Length are not adjusted to the summed arrays.
    ''' </summary>
    Public Sub SumAndApply(ByVal results1 As Dictionary(Of String, Double?()), ByVal results2 As Dictionary(Of String, Double?()))
        Dim ldicSumOut As New Dictionary(Of String, Double?())
        Dim lvalues() As Double? = New Double?() {}
        Dim lvalues2() As Double? = New Double?() {}
        Dim lvaluesOut As Double?() = Nothing

        Try
            moResultsList.Clear()

            If results1 IsNot Nothing AndAlso results2 IsNot Nothing Then
                Dim lhashkeys As New HashSet(Of String)

                For Each lstrLeftKey In results1.Keys : lhashkeys.Add(lstrLeftKey) : Next
                For Each lstrRightKey In results2.Keys : lhashkeys.Add(lstrRightKey) : Next

                For Each lstrKey In lhashkeys
                    lvalues = New Double?() {}
                    lvalues2 = New Double?() {}
                    ' An absent key leaves the array Nothing, which SumValues treats as a missing
                    ' side.
                    results1.TryGetValue(lstrKey, lvalues)
                    results2.TryGetValue(lstrKey, lvalues2)
                    lvaluesOut = SumValues(lvalues, lvalues2)
                    moResultsList(lstrKey) = lvaluesOut

                Next
            End If


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals1(TryCast(obj, ResultsBase))
    End Function

    ''' <summary>
    ''' Two results are equal only when both hold the same keys in the same enumeration order and
    ''' each key's arrays match element by element, including Nothing slots. The bounds are not
    ''' compared.
    ''' </summary>
    Public Overloads Function Equals1(other As ResultsBase) As Boolean Implements IEquatable(Of ResultsBase).Equals
        Dim ldblValues1() As Double? = {}
        Dim ldblValues2() As Double? = {}
        Dim lblnEquals As Boolean = False

        If Me Is other Then
            lblnEquals = True
        ElseIf other IsNot Nothing AndAlso
               Me.moResultsList IsNot Nothing AndAlso
               other.moResultsList IsNot Nothing Then

            If Me.moResultsList.Keys.SequenceEqual(other.ResultList.Keys) Then
                lblnEquals = True
                ldblValues1 = Nothing
                ldblValues2 = Nothing
                For Each lstrkey In Me.moResultsList.Keys
                    ldblValues1 = Me.moResultsList(lstrkey)
                    ldblValues2 = other.ResultList(lstrkey)
                    If Not ldblValues1.SequenceEqual(ldblValues2) Then
                        lblnEquals = False
                        Exit For
                    End If
                Next
            End If
        End If
        Return lblnEquals
    End Function

    ''' <summary>
    ''' Equal instances share a series count, so hashing by count stays consistent with Equals1.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If moResultsList IsNot Nothing Then
            Return moResultsList.Count.GetHashCode
        Else
            Return MyBase.GetHashCode
        End If
    End Function


End Class
End Namespace
