' Wraps a NumPicker2 so it can sit on a ToolStrip or StatusStrip. The constructor hands the base
' host a picker built by a shared factory, and the NumPicker property casts the hosted control
' back. OverrideGlobalFlatStyle is held in a field and copied onto the hosted picker each time it
' is set.
Imports DALLEDEX.T4Grid
<System.ComponentModel.DesignerCategory("code"), System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.StatusStrip Or System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)> Public Class ToolStripNumPicker
    Inherits System.Windows.Forms.ToolStripControlHost

    Private mblnOverrideGlobalFlatStyle As Boolean = False

    Public Sub New()
        ' CreateControlInstance must be Shared because it is evaluated as an argument to
        ' MyBase.New, before any instance members can be used.
        MyBase.New(CreateControlInstance)
    End Sub

    ReadOnly Property NumPicker() As NumPicker2
        Get
            ' Returns Nothing if the hosted control is not a NumPicker2.
            Return TryCast(Me.Control, NumPicker2)
        End Get
    End Property

    Private Shared Function CreateControlInstance() As NumPicker2
        Dim oNumPicker As New NumPicker2
        ' AutoSize is turned off so the picker does not resize itself away from the bounds the
        ' tool strip host gives it.
        oNumPicker.AutoSize = False
        oNumPicker.Maximum = 99999999
        Return oNumPicker
    End Function
    Protected Overrides ReadOnly Property DefaultSize() As System.Drawing.Size
        Get
            Return New Size(96, 17)
        End Get
    End Property

    <System.ComponentModel.DefaultValue(False)> Public Property OverrideGlobalFlatStyle() As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(ByVal value As Boolean)
            ' The value is kept here even when no NumPicker2 is hosted.
            mblnOverrideGlobalFlatStyle = value
            Dim ctl As NumPicker2 = TryCast(Me.Control, NumPicker2)
            If ctl IsNot Nothing Then
                ctl.OverrideGlobalFlatStyle = mblnOverrideGlobalFlatStyle
            End If
        End Set
    End Property

End Class
