' Extends the grid column with a caption prefix, a hidden flag, a group-summary flag and a
' tooltip. It also re-declares Visible and IsGrouped so that setting either one to a new value
' raises an event carrying the column. Writes made through a GridColumn-typed reference reach the
' base property and raise no event.
Option Explicit On
Imports System
Imports System.ComponentModel
Imports DALLEDEX.T4Grid

Public Class PerfGridColumn
    Inherits GridColumn

    Public Event VisibleColChanged(ByVal poCol As PerfGridColumn)
    Public Event GroupedColChanged(ByVal poCol As PerfGridColumn)
    Private mblnHidden As Boolean
    Private mblnGroupHasSummary As Boolean
    Private mstrTip As String
    Private mstrCaptionPrefix As String

    Sub New(ByVal name As String, ByVal caption As String, ByVal dataindex As Integer, ByVal formattype As [T4Grid].FormatType, ByVal formatstring As String, ByVal visible As Boolean, ByVal width As Integer, Optional ByVal captionprefix As String = "")
        MyBase.New(name, caption, dataindex, formattype, formatstring, visible, width)
        mstrCaptionPrefix = captionprefix
    End Sub

    ''' <summary>
    ''' Short form for columns created by name only: data index 0, no formatting, visible, width 80.
    ''' </summary>
    Sub New(ByVal name As String, ByVal caption As String, Optional ByVal captionprefix As String = "")
        MyBase.New(name, caption, 0, FormatType.ftNoFormat, "", True, 80)
        mstrCaptionPrefix = captionprefix
    End Sub

    Public ReadOnly Property CaptionPrefix() As String
        Get
            Return mstrCaptionPrefix
        End Get
    End Property

    Public Property Hidden() As Boolean
        Get
            Return mblnHidden
        End Get
        Set(ByVal Value As Boolean)
            mblnHidden = Value
        End Set
    End Property

    Public Property GroupHasSummary() As Boolean
        Get
            Return mblnGroupHasSummary
        End Get
        Set(ByVal Value As Boolean)
            mblnGroupHasSummary = Value
        End Set
    End Property

    Public Property Tip() As String
        Get
            Return mstrTip
        End Get
        Set(ByVal Value As String)
            mstrTip = Value
        End Set
    End Property

    ''' <summary>
    ''' The display text is the caption alone when there is no prefix; prefix "Avg" with caption
    ''' "Time" gives "Avg Time". ColumnComparer sorts columns on this text.
    ''' </summary>
    Public Overrides Function ToString() As String
        If String.IsNullOrEmpty(CaptionPrefix) Then
            Return MyBase.Caption
        Else
            Return String.Format("{0} {1}", CaptionPrefix, MyBase.Caption)
        End If

    End Function

    ''' <summary>
    ''' Shadows rather than overrides, so the event fires only when the column is set through a
    ''' PerfGridColumn reference. The change is detected before the base write and the event is
    ''' raised after it, so handlers see the new value; assigning the current value raises nothing.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            Dim fChanged As Boolean = False
            If Value <> MyBase.Visible Then
                fChanged = True
            End If
            MyBase.Visible = Value
            If fChanged Then
                RaiseEvent VisibleColChanged(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Visible: GroupedColChanged fires only on an actual change, and only after
    ''' the base property has been updated.
    ''' </summary>
    Public Shadows Property IsGrouped As Boolean
        Get
            Return MyBase.IsGrouped
        End Get
        Set(ByVal Value As Boolean)
            Dim fChanged As Boolean = False
            If Value <> MyBase.IsGrouped Then
                fChanged = True
            End If
            MyBase.IsGrouped = Value
            If fChanged Then
                RaiseEvent GroupedColChanged(Me)
            End If
        End Set
    End Property


End Class
