' Hosts an AccountComboSearch control as a tool strip item and passes its inner combo's items,
' selection, drop-down size and style through as item properties. The constructor hands a new
' control to the base host, caches it in a WithEvents field and sets up its search button.
' Selection changes in the hosted control come back through that field and are raised again with
' the host as sender.
Imports System.ComponentModel

<System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)>
Public Class ToolStripAccountComboHost
    Inherits System.Windows.Forms.ToolStripControlHost

#Region " Public "

    Public Sub New()
        MyBase.New(New AccountComboSearch)

        ' Control is the instance given to MyBase.New. Storing it in the WithEvents field is what
        ' connects moAccountSearch_SelectedIndexChanged.
        moAccountSearch = Control


        moAccountSearch.Combo.Text = "" 'given control sizing issues
        ' The search button is shown by its image alone, which is set below and follows the
        ' dynamic image mode.
        moAccountSearch.Search.Text = ""
        moAccountSearch.Search.ImageResource = PngResource.search_search
        moAccountSearch.Search.DynamicImageMode = DynamicImageMode.DynamicAll

    End Sub

    ''' <summary>
    ''' The base host is disposed first, and the flag is then set whether or not disposing is True.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)

        If disposing And Not mbDisposed Then
        End If
        mbDisposed = True
    End Sub

    Public ReadOnly Property AccountSearch As AccountComboSearch
        Get
            Return moAccountSearch
        End Get
    End Property

    Public ReadOnly Property Items As ComboBox.ObjectCollection
        Get
            Return moAccountSearch.Combo.Items
        End Get
    End Property

    Public Property MaxDropDownItems As Integer
        Get
            Return moAccountSearch.Combo.MaxDropDownItems
        End Get
        Set(value As Integer)
            moAccountSearch.Combo.MaxDropDownItems = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only here, so callers change the selection through SelectedItem.
    ''' </summary>
    Public ReadOnly Property SelectedIndex As Integer
        Get
            Return moAccountSearch.Combo.SelectedIndex
        End Get

    End Property

    Public Property SelectedItem As Object
        Get
            Return moAccountSearch.Combo.SelectedItem
        End Get
        Set(value As Object)
            moAccountSearch.Combo.SelectedItem = value
        End Set
    End Property

    Public Property DropDownStyle As ComboBoxStyle
        Get
            Return moAccountSearch.Combo.DropDownStyle
        End Get
        Set(value As ComboBoxStyle)
            moAccountSearch.Combo.DropDownStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Raised with the host as sender rather than the inner control.
    ''' </summary>
    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region " Private "
    Private mbDisposed As Boolean = False
    Private WithEvents moAccountSearch As AccountComboSearch

    ''' <summary>
    ''' The control's own sender is replaced with Me, so handlers can cast sender to this host.
    ''' </summary>
    Private Sub moAccountSearch_SelectedIndexChanged(sender As Object, e As EventArgs) Handles moAccountSearch.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged(Me, e)
    End Sub


#End Region

End Class
