Imports System.Windows.Forms
Imports DALLEDEX.T4Grid
Imports System.ComponentModel

''' <summary>
''' Wraps a PriceVolume so a grid cell shows formatted volume text but sorts by the volume number.
''' </summary>
Public Class VolumeGridValue
    Implements IComparable

    ''' <summary>
    ''' A single shared instance wraps PriceVolume.Empty, so every use refers to the same object.
    ''' </summary>
    Public Shared Empty As New VolumeGridValue(APIPlus.PriceVolume.Empty)

    Public ReadOnly PriceVolume As APIPlus.PriceVolume
    Public Sub New(poVol As APIPlus.PriceVolume)
        Me.PriceVolume = poVol
    End Sub

    Public Overrides Function ToString() As String
        If PriceVolume.Implied Then
            ' If the market supports implied volume, we indicate implied volume as "(vol)", otherwise 
            ' we use "*(vol)" to indicate that the volume is inferred by our API through the 
            ' combination of multiple orders.
            If PriceVolume.Market IsNot Nothing AndAlso PriceVolume.Market.IsOrderTypeSupported(APIPlus.OrderType.ImpliedLimit) Then
                Return String.Format("({0})", PriceVolume.Volume)
            Else
                Return String.Format("*({0})", PriceVolume.Volume)
            End If
        Else
            Return PriceVolume.Volume.ToString()
        End If
    End Function

    ''' <summary>
    ''' Sorting compares numbers, not display text, so "*(5)" sorts as 5. Anything that is not a
    ''' VolumeGridValue, including Nothing, counts as volume 0.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim o = TryCast(obj, VolumeGridValue)
        Dim nOtherVol = 0
        If o IsNot Nothing Then nOtherVol = o.PriceVolume.Volume
        Return PriceVolume.Volume.CompareTo(nOtherVol)
    End Function

End Class
