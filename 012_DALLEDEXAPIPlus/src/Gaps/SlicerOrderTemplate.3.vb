Namespace OrderTemplates.Templates
    Partial Public Class SlicerOrderTemplate
        ''' <summary>The most slices one template makes (the Slices editor's MaxValue).</summary>
        Public Const MAXBATCHSIZE As Integer = 32

        ' The two enums below stand only in the older SlicerOrderTemplate.vb, which is kept out.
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
    End Class
End Namespace
