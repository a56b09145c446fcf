' Lets the user pick an ending expiry for a strip that begins at a given expiry of a contract,
' then reports the chosen span through a callback. The constructor stores the start, contract and
' callback before Init runs, because Init and the drop-down builder read them. Choosing a menu
' item collects every expiry of the contract from the start through the chosen one and passes that
' list to the callback.
Imports DALLEDEX.GenericUtils
Imports DALLEDEX.APIPlus

Namespace OptionStrategySolver.GridEditors
Public Class frmStripEditor

#Region " Class Variables "

    Private miStartingExpiry As Integer = 0
    Private moContract As Contract
    Private moCallBack As Action(Of List(Of Integer))

#End Region

#Region " Constructor "

    Friend Sub New(ByVal iStartingExpiry As Integer, ByVal poContract As APIPlus.Contract, ByVal callback As Action(Of List(Of Integer)))
        MyBase.New()
        miStartingExpiry = iStartingExpiry
        moContract = poContract
        moCallBack = callback
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        Call Init()
    End Sub

#End Region

#Region " Implementation "

    ''' <summary>
    ''' Makes the form a fixed-size, topmost window with no taskbar button. It labels the start
    ''' expiry followed by the localized "to" text, then fills the drop-down.
    ''' </summary>
    Private Sub Init()
        Try
            tsStripEditor.Renderer = StandardRenderer.DefaultRenderer
            Me.AutoSize = True
            Me.FormBorderStyle = FormBorderStyle.FixedSingle
            Me.ShowInTaskbar = False
            Me.TopMost = True
            Me.Text = ""
            lblStartMonth.Text = String.Format(" {0} {1} ", GetExpiryDateDisplay(miStartingExpiry), ResourceManager.GetResourceString(Me.GetType(), "to"))
            Call BuildEndingMonthDropDown()
        Catch ex As Exception
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub BuildEndingMonthDropDown()
        Try
            ddbEndMonth.DropDownItems.Clear()
            Dim bPastStartMonth As Boolean = False
            ' Only expiries listed after the one equal to the start become items, so if no expiry
            ' matches the start the menu stays empty. The flag flips on the matching entry itself,
            ' so the start is never offered as an end.
            For Each oExp As APIPlus.ContractExpiry In moContract.Expiries
                If Not bPastStartMonth Then
                    bPastStartMonth = (oExp.ExpiryDate = miStartingExpiry)
                Else
                    Dim sLabel As String = ""
                    sLabel = oExp.ExpiryDateDisplay
                    Dim oTBE As New ToolStripMenuItem(sLabel)
                    With oTBE
                        .Name = sLabel
                        .Tag = oExp.ExpiryDate
                        .Width = 50
                    End With
                    ' The handler is wired to MouseDown, so the list is sent as soon as the mouse
                    ' button is pressed on an item.
                    AddHandler oTBE.MouseDown, AddressOf Menu_Click
                    ddbEndMonth.DropDownItems.Add(oTBE)
                End If
            Next
        Catch ex As Exception
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub Menu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim oMenu As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If oMenu Is Nothing Then Exit Sub
            Dim iExpiry As Integer = CInt(oMenu.Tag)
            Dim oList As New List(Of Integer)
            For Each oExp As APIPlus.ContractExpiry In moContract.Expiries
                ' Selection is by numeric range, not list position: with expiries 10, 20 and 30,
                ' start 10 and chosen 30, the callback gets 10, 20, 30 in the contract's order.
                If oExp.ExpiryDate >= miStartingExpiry AndAlso oExp.ExpiryDate <= iExpiry Then
                    oList.Add(oExp.ExpiryDate)
                End If
            Next
            moCallBack(oList)
        Catch ex As Exception
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


#End Region

End Class
End Namespace
