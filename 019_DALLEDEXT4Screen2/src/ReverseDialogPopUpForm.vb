' A themed pop-up shows the reverse-strategy details passed in for a spreader order. OK just
' closes it, while the leg-contracts button first opens a contract window for each leg of the
' order's market and then closes. A flag set when any leg window opens stops a second launch and
' disables the button. Launch errors are traced as warnings and the form still closes.
Imports System.Type
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms.Form
Imports T4.API
Imports DALLEDEX.APIPlus

Public Class ReverseDialogPopUpForm
    Inherits DALLEDEX.APIPlus.frmTheme

    Private moSpreaderOrder As DALLEDEX.APIPlus.Order
    Private msReverseStrategyDetails As String
    Private mbLegContractWindowsLaunched As Boolean
    <CLSCompliant(False)>
    Public Sub New(ByVal poOrder As DALLEDEX.APIPlus.Order, ByVal psReverseStrategyDetails As String)
        MyBase.New()
        InitializeComponent()
        moSpreaderOrder = poOrder
        msReverseStrategyDetails = psReverseStrategyDetails
        mbLegContractWindowsLaunched = False

        ' Set after InitializeComponent so these colors override the designer values.
        Me.BackColor = Color.PaleGoldenrod
        ReverseStrategyDetails.BackColor = Color.PaleGoldenrod
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ReverseStrategyDetails.Text = msReverseStrategyDetails
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub

    Private Sub btnLegContracts_Click(sender As System.Object, e As System.EventArgs) Handles btnLegContracts.Click
        If Not mbLegContractWindowsLaunched Then
            LaunchOrderLegContracts()
        End If
        ' Closes whether the launch succeeded, failed or was skipped.
        Me.Close()
    End Sub


    Private Sub LaunchOrderLegContracts()
        If moSpreaderOrder IsNot Nothing Then
            Dim loOrder As DALLEDEX.APIPlus.Order = moSpreaderOrder
            If loOrder IsNot Nothing Then
                Try
                    For legIndex As Integer = 0 To loOrder.Market.Legs.Count - 1
                        Dim loLeg As DALLEDEX.APIPlus.MarketLeg = loOrder.Market.Legs(legIndex)
                        ' Legs that are Nothing are skipped. The flag is set on the first window
                        ' opened, so an exception on a later leg still leaves it set.
                        If loLeg IsNot Nothing Then
                            modMain.GlobalCore.NewWindow(T4ClientWindow.Contract, loLeg.Market.Contract, loLeg.Market.MarketID, Nothing, Nothing)

                            Tracing.InfoTrace(
                                "ReverseDialogPopUpForm.LaunchOrderLegContracts(), Custom Strategies Backout [{0}]. Launched Leg Contract Window [{1}] [{2}] for OrderID [{3}]",
                                loOrder.Market.Display.Description(True), loLeg.Market.Display.Description(True), loLeg.Market.MarketID,
                                loOrder.UniqueID)
                            mbLegContractWindowsLaunched = True
                        End If
                    Next

                    If mbLegContractWindowsLaunched Then
                        ' Disabled only when at least one leg window opened.
                        btnLegContracts.Enabled = False
                    End If
                Catch ex As Exception
                    Tracing.WarnTrace("ReverseDialogPopUpForm.LaunchOrderLegContracts(), Error launching Leg Contract Window for Order[{0}] Exception [{1}]",
                                             loOrder.Market.Display.Description(True), ex.ToString)
                End Try
            End If
        End If
    End Sub
End Class
