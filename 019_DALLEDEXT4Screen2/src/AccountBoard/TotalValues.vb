' Copies an account's day buy and sell fill counts and its working order count and quantity from
' its Display when constructed, so they can be shown as text and sorted through IComparable.
Option Explicit On

Imports DALLEDEX.APIPlus

Namespace AccountBoard
    Public Class TotalFills
        Implements IComparable

        Private miTotalDayBuys As Integer
        Private miTotalDaySells As Integer

        ''' <summary>
        ''' The counts are copied once, so later changes on the account do not update this object.
        ''' </summary>
        Public Sub New(ByVal poAccount As Account)
            miTotalDayBuys = poAccount.Display.TotalDayBuys
            miTotalDaySells = poAccount.Display.TotalDaySells
        End Sub

        Public ReadOnly Property Total() As Integer
            Get
                Return miTotalDayBuys + miTotalDaySells
            End Get
        End Property

        ''' <summary>
        ''' Orders by buys plus sells. Nothing or a non-TotalFills argument falls through and
        ''' returns the Integer default 0, which means equal.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            If Not obj Is Nothing AndAlso obj.GetType Is GetType(TotalFills) Then
                Return Total.CompareTo(DirectCast(obj, TotalFills).Total)
            End If
        End Function

        Public Overrides Function ToString() As String
            ' For example, 1234 buys and 56 sells give "1,234-56".
            Return String.Format("{0:#,##0}-{1:#,##0}", miTotalDayBuys, miTotalDaySells)
        End Function

    End Class

    Public Class TotalWorking
        Implements IComparable

        Private miTotalOrders As Integer
        Private miTotalQuantity As Integer

        Public Sub New(ByVal poAccount As Account)
            miTotalOrders = poAccount.Display.TotalWorkingOrders
            miTotalQuantity = poAccount.Display.TotalWorkingVolume
        End Sub

        ''' <summary>
        ''' Sorts by working quantity only, so equal quantities compare equal whatever the order
        ''' counts. Nothing or another type returns 0.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            If Not obj Is Nothing AndAlso obj.GetType Is GetType(TotalWorking) Then
                Return miTotalQuantity.CompareTo(DirectCast(obj, TotalWorking).miTotalQuantity)
            End If
        End Function

        Public Overrides Function ToString() As String
            ' For example, 3 orders totalling 500 give "3 (500)".
            Return String.Format("{0} ({1})", miTotalOrders, miTotalQuantity)
        End Function
    End Class
End Namespace
