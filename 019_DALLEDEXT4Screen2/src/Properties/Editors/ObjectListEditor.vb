' Provides a popup editor that opens an ObjectListEditorPopupForm built from a list-producing
' function and an accept callback, and shows either a fixed caption or one computed on demand.
' Each constructor picks one combination: fixed caption with single-object accept, fixed caption
' with whole-list accept, or computed caption with single-object accept. Each constructor sets
' just one accept callback, and OnCreatePopupForm checks the single-object callback first.
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace Properties.Editors

    Friend Class ObjectListEditor
        Inherits PopupEditor

        ''' <summary>
        ''' Called with one chosen object; set by the first and third constructors.
        ''' </summary>
        Private mactionAccept As Action(Of Object)
        ''' <summary>
        ''' Called with the whole resulting list; set only by the second constructor.
        ''' </summary>
        Private mactionAcceptList As Action(Of List(Of Object))
        ''' <summary>
        ''' Supplies the objects the popup starts with; every constructor passes it on to the popup
        ''' form.
        ''' </summary>
        Private mactionInitList As Func(Of List(Of Object))
        Private mactionDisplay As Func(Of String)
        Private mstrDisplay As String = "Click..."

        '*********************************************************************************
        'Constructor
        '
        '*********************************************************************************
        Friend Sub New(ByVal display As String, _
                       ByVal initaction As Func(Of List(Of Object)), _
                       ByVal acceptaction As Action(Of Object))
            Me.mactionAccept = acceptaction
            Me.mactionInitList = initaction
            Me.mstrDisplay = display
        End Sub

        '*********************************************************************************
        'Constructor
        '
        '*********************************************************************************
        Friend Sub New(ByVal display As String, _
                       ByVal initaction As Func(Of List(Of Object)), _
                       ByVal acceptaction As Action(Of List(Of Object)))
            Me.mactionAcceptList = acceptaction
            Me.mactionInitList = initaction
            Me.mstrDisplay = display
        End Sub

        '*********************************************************************************
        'Constructor
        '
        '*********************************************************************************
        Friend Sub New(ByVal displayaction As Func(Of String), _
                       ByVal initaction As Func(Of List(Of Object)), _
                       ByVal acceptaction As Action(Of Object))
            ' Leaves mstrDisplay at its "Click..." default. That default shows only if
            ' displayaction is Nothing, because OnCustomDisplayText prefers the function.
            Me.mactionAccept = acceptaction
            Me.mactionInitList = initaction
            Me.mactionDisplay = displayaction
        End Sub

        '*********************************************************************************
        'Handles OnCreatePopupForm
        '
        '*********************************************************************************
        Protected Overrides Function OnCreatePopupForm() As System.Windows.Forms.Form
            ' Chooses the popup form overload by which accept callback is set; if both were passed
            ' as Nothing, no form is created.
            If Not Me.mactionAccept Is Nothing Then
                Return New ObjectListEditorPopupForm(Me.mactionInitList, Me.mactionAccept)
            ElseIf Not mactionAcceptList Is Nothing Then
                Return New ObjectListEditorPopupForm(Me.mactionInitList, Me.mactionAcceptList)
            Else
                Return Nothing
            End If
        End Function

        '*********************************************************************************
        'Handles OnCustomDisplayText
        '
        '*********************************************************************************
        Protected Overrides Function OnCustomDisplayText(ByVal editorValue As Object, _
                                                         ByVal displayText As String) As String
            ' Ignores editorValue and displayText, so the caption comes only from the display
            ' function, called on each request, or from the stored string.
            If Not Me.mactionDisplay Is Nothing Then
                Return Me.mactionDisplay()
            Else
                Return Me.mstrDisplay
            End If
        End Function
    End Class

End Namespace
