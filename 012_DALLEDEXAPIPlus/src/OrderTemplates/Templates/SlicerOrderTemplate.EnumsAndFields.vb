Namespace OrderTemplates.Templates
    ' The slicer template's two enums, the fields behind its properties, and the most slices
    ' one template makes.
    Partial Public Class SlicerOrderTemplate

        ''' <summary>The most slices one template makes (the Slices editor's MaxValue).</summary>
        Public Const MAXBATCHSIZE As Integer = 32

        Public Enum SlicerPriceType As Integer
            Limit
            Join
            Hit
            Market
        End Enum

        Public Enum SlicerSliceType As Integer
            QtyAndNoSlices
            QtyAndAvgQtyPerSlice
        End Enum

        Private meSlicerPriceType As SlicerPriceType = SlicerPriceType.Limit
        Private meSlicerSliceType As SlicerSliceType = SlicerSliceType.QtyAndNoSlices
        Private miQuantity As Integer = 0
        Private miSlices As Integer = 2
        Private miAvgSliceSize As Integer = 1
        Private mblnGTC As Boolean
        Private miVolumeDeviationPercent As Integer = 0
        Private miTimeDeviationPercent As Integer = 0
        Private miMaxShowPercent As Integer = 0

    End Class
End Namespace
