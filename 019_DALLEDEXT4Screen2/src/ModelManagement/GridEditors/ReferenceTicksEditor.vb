' Formats a grid cell's nullable double as a market price and opens a popup form for whatever
' market the supplied delegate returns at that moment.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace ModelManagement.GridEditors

    Public Class ReferenceTicksEditor
        Inherits PopupEditor
        
        ''' <summary>
        ''' Called on each popup and each display rather than cached, so the editor follows the
        ''' current market; the delegate may be Nothing.
        ''' </summary>
        Private moGetMarket As Func(Of Market)
        
        Friend Sub New(getmarket As Func(Of Market))
            moGetMarket = getmarket
        End Sub
        
        Protected Overrides Function OnCreatePopupForm() As Form
            Dim market As Market = Nothing
            ' Without a delegate the popup is still created, with Nothing as its market.
            If moGetMarket IsNot Nothing Then market = moGetMarket()
            Return New ReferenceTicksEditorPopupForm(market)
        End Function
        
        Protected Overrides Function OnCustomDisplayText(
                editorValue As Object, 
                displayText As String) As String
            
            Dim defaultText = "Click to edit..."
            Try
                If moGetMarket IsNot Nothing Then
                    Dim market As Market = moGetMarket()
                    If market IsNot Nothing Then
                        Dim val = CType(editorValue, Double?)
                        ' An empty value or a missing market leaves the prompt text in place.
                        If val.HasValue Then
                            Dim p = Price.FromCash(market, val.Value)
                            defaultText = Price.ToDisplay(market, p)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception from the cast or the price conversion is traced, and the prompt
                ' text is returned instead.
                TraceException(System.Diagnostics.TraceLevel.Error, ex, "", "")
            End Try
            Return defaultText
        End Function
    End Class
End Namespace
