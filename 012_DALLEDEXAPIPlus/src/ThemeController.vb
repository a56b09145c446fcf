' Copies colors, font styles, font sizes and margins from the shared Theme.Instance.Styles object
' onto grid controls, tool tips, list boxes, text boxes and splitters. The three ApplyThemeToGrid
' overloads and ApplyThemeToPickerGrid follow one pattern. Colors are assigned every time, while
' font styles and sizes are compared with the grid's current values and written only when
' different. A local flag remembers whether any font value changed, and BestFit runs once at the
' end if it did. The edit-mode overload hands off to the plain T4Grid overload when editmode is
' False. The derived controls at the end override color properties so they always report and store
' the theme's colors.
Imports System.Object
Imports System.Drawing
Imports System.Windows.Forms

Imports DALLEDEX

''' <summary>
''' Holds only Shared methods and keeps no state of its own. Every value is read from Theme.Instance
''' at call time, so calling a method again after the theme changes re-applies the new values to the
''' same control.
''' </summary>
Public Class ThemeController

    ''' <summary>
    ''' Themes a T4Grid from the GridDisplay, GridHeaderDisplay, GridGroupRowDisplay,
    ''' GridRowSelectedDisplay and GridAppWorkspace styles. When fontsizeoverride has a value it
    ''' replaces all three section sizes. For example, an override of 8.5 sets the grid, column
    ''' header and group header sizes to 8.5 whatever the theme holds. When the override is Nothing,
    ''' each section takes its own theme size.
    ''' </summary>
    Public Shared Sub ApplyThemeToGrid(ByVal [grid] As T4Grid.T4Grid, Optional ByVal fontsizeoverride As Single? = Nothing)

        Try
            ' A missing grid is ignored silently, before any property is touched.
            If [grid] Is Nothing Then Exit Sub

            ' Set only when a font style or size actually changes. Colors and margins never set
            ' it, so they alone do not trigger a refit.
            Dim bRedraw As Boolean = False

            With [grid]
                .BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.GridDisplay.FontColor

                ' Comparing first keeps an unchanged style from being reassigned, so re-applying
                ' the same theme does not force a refit.
                If .DefaultGridStyles.Grid.FontStyle <> Theme.Instance.Styles.GridDisplay.FontStyle Then
                    bRedraw = True
                    .DefaultGridStyles.Grid.FontStyle = Theme.Instance.Styles.GridDisplay.FontStyle
                End If

                ' This starting value is always replaced by one of the two branches below, so it
                ' never reaches the grid.
                Dim FontSize As Single = 10.0F
                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridDisplay.FontSize
                End If
                ' With a theme size of 10 and a grid already at 10, nothing is written and the
                ' flag stays as it was. With a theme size of 12, the size is written and the flag
                ' becomes True.
                If FontSize <> .DefaultGridStyles.Grid.FontSize Then
                    .DefaultGridStyles.Grid.FontSize = FontSize
                    bRedraw = True
                End If


                ' Header colors are set unconditionally because they do not affect row or column
                ' sizing.
                .DefaultGridStyles.ColumnHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor

                .DefaultGridStyles.ColumnHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                .ColumnHeaderBorderColor = Theme.Instance.Styles.GridHeaderDisplay.BorderColor

                ' The same compare-then-set rule as the grid body, applied to the column header
                ' style.
                If .DefaultGridStyles.ColumnHeader.FontStyle <> Theme.Instance.Styles.GridHeaderDisplay.FontStyle Then
                    .DefaultGridStyles.ColumnHeader.FontStyle = Theme.Instance.Styles.GridHeaderDisplay.FontStyle
                    bRedraw = True
                End If

                ' FontSize is reused for each section and must be recomputed here. Otherwise the
                ' column header would inherit the grid body's size instead of the
                ' GridHeaderDisplay size.
                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridHeaderDisplay.FontSize
                End If
                ' The column header size is compared against its own current value, not against
                ' the grid body size just set.
                If FontSize <> .DefaultGridStyles.ColumnHeader.FontSize Then
                    .DefaultGridStyles.ColumnHeader.FontSize = FontSize
                    bRedraw = True
                End If


                ' Row headers take the header palette rather than the body palette, so they match
                ' the column headers.
                .DefaultGridStyles.RowHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                .DefaultGridStyles.RowHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor

                .DefaultGridStyles.Row.BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                .DefaultGridStyles.Row.ForeColor = Theme.Instance.Styles.GridDisplay.FontColor

                .DefaultGridStyles.GroupHeader.ForeColor = Theme.Instance.Styles.GridGroupRowDisplay.FontColor
                .DefaultGridStyles.GroupHeader.BackColor = Theme.Instance.Styles.GridGroupRowDisplay.BackColor
                ' In this overload the group header font style is assigned without comparison, so
                ' a change in that style alone leaves bRedraw untouched.
                .DefaultGridStyles.GroupHeader.FontStyle = Theme.Instance.Styles.GridGroupRowDisplay.FontStyle

                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridGroupRowDisplay.FontSize
                End If
                ' Only the group header size can set the flag in this section.
                If FontSize <> .DefaultGridStyles.GroupHeader.FontSize Then
                    .DefaultGridStyles.GroupHeader.FontSize = FontSize
                    bRedraw = True
                End If


                .DefaultGridStyles.SelectedRow.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                .DefaultGridStyles.SelectedRow.ForeColor = Theme.Instance.Styles.GridRowSelectedDisplay.FontColor

                ' The area beyond the last row and column takes its color from its own style
                ' entry.
                .GridAppWorkspace = Theme.Instance.Styles.GridAppWorkspace.BackColor

                .GridlineColor = Theme.Instance.Styles.GridDisplay.BorderColor

                ' Margins are written after the font work and do not influence the refit decision.
                .DefaultGridStyles.Row.MarginLeft = Theme.Instance.Styles.GridDisplay.MarginLeft
                .DefaultGridStyles.Row.MarginRight = Theme.Instance.Styles.GridDisplay.MarginRight
                .DefaultGridStyles.Row.MarginTop = Theme.Instance.Styles.GridDisplay.MarginTop
                .DefaultGridStyles.Row.MarginBottom = Theme.Instance.Styles.GridDisplay.MarginBottom

                .DefaultGridStyles.ColumnHeader.MarginLeft = Theme.Instance.Styles.GridHeaderDisplay.MarginLeft
                .DefaultGridStyles.ColumnHeader.MarginRight = Theme.Instance.Styles.GridHeaderDisplay.MarginRight
                .DefaultGridStyles.ColumnHeader.MarginTop = Theme.Instance.Styles.GridHeaderDisplay.MarginTop
                .DefaultGridStyles.ColumnHeader.MarginBottom = Theme.Instance.Styles.GridHeaderDisplay.MarginBottom

                ' BestFit runs once, after every font change has been applied, with the grid's own
                ' AutoSizeOnFontChange passed through. Refitting after each individual change
                ' would size the grid repeatedly.
                If bRedraw Then
                    Call .BestFit(.AutoSizeOnFontChange)
                End If
            End With


        Catch ex As Exception
            ' The exception is written to the trace only when the switch's TraceError level is on,
            ' and it is not rethrown. Any assignments made before the failure stay on the grid.
            Trace.WriteLineIf(goSwitchTrace.TraceError, String.Format("ThemeController::ApplyThemeToGrid Error:{0}", ex.ToString))
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' With editmode False this behaves exactly like the first overload. With editmode True, the
    ''' grid body and rows take EditorDisplay colors. Font styles are neither compared nor set, so
    ''' only font sizes can trigger BestFit. Group header margins are applied, and only the selected
    ''' row's back color is changed.
    ''' </summary>
    Public Shared Sub ApplyThemeToGrid(ByVal [grid] As T4Grid.T4Grid, ByVal editmode As Boolean, Optional ByVal fontsizeoverride As Single? = Nothing)

        Try
            If [grid] Is Nothing Then Exit Sub

            ' In the delegated branch this flag stays False; the called overload tracks its own.
            Dim bRedraw As Boolean = False

            If editmode = False Then
                ' The called overload repeats the null check and has its own Try block, so its
                ' failures are logged there and do not reach the Catch below.
                Call ApplyThemeToGrid([grid], fontsizeoverride)
            Else
                With [grid]
                    .BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
                    .ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

                    'Font Size
                    Dim FontSize As Single = 10.0F
                    If fontsizeoverride.HasValue Then
                        FontSize = fontsizeoverride.Value
                    Else
                        ' The body size still comes from GridDisplay, even though the body colors
                        ' come from EditorDisplay.
                        FontSize = Theme.Instance.Styles.GridDisplay.FontSize
                    End If
                    If FontSize <> .DefaultGridStyles.Grid.FontSize Then
                        .DefaultGridStyles.Grid.FontSize = FontSize
                        bRedraw = True
                    End If


                    .DefaultGridStyles.ColumnHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor
                    .DefaultGridStyles.ColumnHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                    .ColumnHeaderBorderColor = Theme.Instance.Styles.GridHeaderDisplay.BorderColor

                    ' As in the first overload, the override, if given, replaces the header's own
                    ' theme size.
                    If fontsizeoverride.HasValue Then
                        FontSize = fontsizeoverride.Value
                    Else
                        FontSize = Theme.Instance.Styles.GridHeaderDisplay.FontSize
                    End If
                    If FontSize <> .DefaultGridStyles.ColumnHeader.FontSize Then
                        .DefaultGridStyles.ColumnHeader.FontSize = FontSize
                        bRedraw = True
                    End If

                    ' Rows use the editor colors so the cells match the editing surface set on the
                    ' grid body above.
                    .DefaultGridStyles.Row.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor

                    .DefaultGridStyles.Row.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
                    .GridlineColor = Theme.Instance.Styles.GridDisplay.BorderColor

                    ' Row headers keep the header palette in edit mode as well.
                    .DefaultGridStyles.RowHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                    .DefaultGridStyles.RowHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor

                    .DefaultGridStyles.GroupHeader.ForeColor = Theme.Instance.Styles.GridGroupRowDisplay.FontColor
                    .DefaultGridStyles.GroupHeader.BackColor = Theme.Instance.Styles.GridGroupRowDisplay.BackColor

                    ' Group header margins are set only in this edit-mode branch; the other
                    ' methods leave them as they are.
                    .DefaultGridStyles.GroupHeader.MarginTop = Theme.Instance.Styles.GridGroupRowDisplay.MarginTop
                    .DefaultGridStyles.GroupHeader.MarginRight = Theme.Instance.Styles.GridGroupRowDisplay.MarginRight
                    .DefaultGridStyles.GroupHeader.MarginBottom = Theme.Instance.Styles.GridGroupRowDisplay.MarginBottom
                    .DefaultGridStyles.GroupHeader.MarginLeft = Theme.Instance.Styles.GridGroupRowDisplay.MarginLeft


                    ' The override applies to the group header in edit mode as well.
                    If fontsizeoverride.HasValue Then
                        FontSize = fontsizeoverride.Value
                    Else
                        FontSize = Theme.Instance.Styles.GridGroupRowDisplay.FontSize
                    End If
                    If FontSize <> .DefaultGridStyles.GroupHeader.FontSize Then
                        .DefaultGridStyles.GroupHeader.FontSize = FontSize
                        bRedraw = True
                    End If

                    .DefaultGridStyles.ColumnHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                    .DefaultGridStyles.ColumnHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor

                    ' Only the selected row's back color is assigned here, so its fore color keeps
                    ' whatever value it already had.
                    .DefaultGridStyles.SelectedRow.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                    .GridAppWorkspace = Theme.Instance.Styles.GridAppWorkspace.BackColor
                    .GridlineColor = Theme.Instance.Styles.GridDisplay.BorderColor

                    ' Row and column header margins come from the same styles as in the non-edit
                    ' path.
                    .DefaultGridStyles.Row.MarginLeft = Theme.Instance.Styles.GridDisplay.MarginLeft
                    .DefaultGridStyles.Row.MarginRight = Theme.Instance.Styles.GridDisplay.MarginRight
                    .DefaultGridStyles.Row.MarginTop = Theme.Instance.Styles.GridDisplay.MarginTop
                    .DefaultGridStyles.Row.MarginBottom = Theme.Instance.Styles.GridDisplay.MarginBottom

                    .DefaultGridStyles.ColumnHeader.MarginLeft = Theme.Instance.Styles.GridHeaderDisplay.MarginLeft
                    .DefaultGridStyles.ColumnHeader.MarginRight = Theme.Instance.Styles.GridHeaderDisplay.MarginRight
                    .DefaultGridStyles.ColumnHeader.MarginTop = Theme.Instance.Styles.GridHeaderDisplay.MarginTop
                    .DefaultGridStyles.ColumnHeader.MarginBottom = Theme.Instance.Styles.GridHeaderDisplay.MarginBottom

                    ' As elsewhere, one refit after all size changes, and only if one occurred.
                    If bRedraw Then
                        Call .BestFit(.AutoSizeOnFontChange)
                    End If
                End With

            End If


        Catch ex As Exception
            ' Logged and swallowed in the same way as the first overload.
            Trace.WriteLineIf(goSwitchTrace.TraceError, String.Format("ThemeController::ApplyThemeToGrid Error:{0}", ex.ToString))
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Applies the same sequence as the first T4Grid overload to a StackedGridView. The difference
    ''' is that the group header font style is compared before being set, so a change in that style
    ''' alone does set bRedraw here.
    ''' </summary>
    Public Shared Sub ApplyThemeToGrid(ByVal [grid] As T4Grid.StackedGrid.StackedGridView, Optional ByVal fontsizeoverride As Single? = Nothing)

        Try
            ' Declared before the null check, which has no effect on the result because the method
            ' exits before using it.
            Dim bRedraw As Boolean = False
            If [grid] Is Nothing Then Exit Sub
            With [grid]

                ' Always replaced below by either the override or the GridDisplay size.
                Dim FontSize As Single = 10.0
                .BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.GridDisplay.FontColor

                ' The compare-then-set rule keeps an unchanged style from forcing a refit.
                If .DefaultGridStyles.Grid.FontStyle <> Theme.Instance.Styles.GridDisplay.FontStyle Then
                    bRedraw = True
                    .DefaultGridStyles.Grid.FontStyle = Theme.Instance.Styles.GridDisplay.FontStyle
                End If

                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridDisplay.FontSize
                End If

                If FontSize <> .DefaultGridStyles.Grid.FontSize Then
                    .DefaultGridStyles.Grid.FontSize = FontSize
                    bRedraw = True
                End If

                .DefaultGridStyles.ColumnHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor

                .DefaultGridStyles.ColumnHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                .ColumnHeaderBorderColor = Theme.Instance.Styles.GridHeaderDisplay.BorderColor

                If .DefaultGridStyles.ColumnHeader.FontStyle <> Theme.Instance.Styles.GridHeaderDisplay.FontStyle Then
                    .DefaultGridStyles.ColumnHeader.FontStyle = Theme.Instance.Styles.GridHeaderDisplay.FontStyle
                    bRedraw = True
                End If

                ' FontSize is recomputed for the header section, with the override taking
                ' precedence.
                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridHeaderDisplay.FontSize
                End If
                If FontSize <> .DefaultGridStyles.ColumnHeader.FontSize Then
                    .DefaultGridStyles.ColumnHeader.FontSize = FontSize
                    bRedraw = True
                End If


                .DefaultGridStyles.RowHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                .DefaultGridStyles.RowHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor

                .DefaultGridStyles.Row.BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                .DefaultGridStyles.Row.ForeColor = Theme.Instance.Styles.GridDisplay.FontColor

                .DefaultGridStyles.GroupHeader.ForeColor = Theme.Instance.Styles.GridGroupRowDisplay.FontColor
                .DefaultGridStyles.GroupHeader.BackColor = Theme.Instance.Styles.GridGroupRowDisplay.BackColor

                ' Unlike the T4Grid overload, the group header style is compared here and counts
                ' toward the refit decision.
                If .DefaultGridStyles.GroupHeader.FontStyle <> Theme.Instance.Styles.GridGroupRowDisplay.FontStyle Then
                    .DefaultGridStyles.GroupHeader.FontStyle = Theme.Instance.Styles.GridGroupRowDisplay.FontStyle
                    bRedraw = True
                End If

                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridGroupRowDisplay.FontSize
                End If
                ' With an override of 9 and a group header already at 9, nothing changes and the
                ' flag is unaffected by this section.
                If FontSize <> .DefaultGridStyles.GroupHeader.FontSize Then
                    .DefaultGridStyles.GroupHeader.FontSize = FontSize
                    bRedraw = True
                End If


                .DefaultGridStyles.SelectedRow.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                .DefaultGridStyles.SelectedRow.ForeColor = Theme.Instance.Styles.GridRowSelectedDisplay.FontColor
                ' The workspace area uses the GridAppWorkspace style, the same as the non-picker
                ' T4Grid overload.
                .GridAppWorkspace = Theme.Instance.Styles.GridAppWorkspace.BackColor
                .GridlineColor = Theme.Instance.Styles.GridDisplay.BorderColor

                .DefaultGridStyles.Row.MarginLeft = Theme.Instance.Styles.GridDisplay.MarginLeft
                .DefaultGridStyles.Row.MarginRight = Theme.Instance.Styles.GridDisplay.MarginRight
                .DefaultGridStyles.Row.MarginTop = Theme.Instance.Styles.GridDisplay.MarginTop
                .DefaultGridStyles.Row.MarginBottom = Theme.Instance.Styles.GridDisplay.MarginBottom

                .DefaultGridStyles.ColumnHeader.MarginLeft = Theme.Instance.Styles.GridHeaderDisplay.MarginLeft
                .DefaultGridStyles.ColumnHeader.MarginRight = Theme.Instance.Styles.GridHeaderDisplay.MarginRight
                .DefaultGridStyles.ColumnHeader.MarginTop = Theme.Instance.Styles.GridHeaderDisplay.MarginTop
                .DefaultGridStyles.ColumnHeader.MarginBottom = Theme.Instance.Styles.GridHeaderDisplay.MarginBottom

                ' BestFit runs only when at least one of the three font styles or three sizes
                ' changed.
                If bRedraw Then
                    Call .BestFit(.AutoSizeOnFontChange)
                End If

            End With

        Catch ex As Exception
            ' Logged when TraceError is on, then swallowed, and earlier assignments remain.
            Trace.WriteLineIf(goSwitchTrace.TraceError, String.Format("ThemeController::ApplyThemeToGrid Error:{0}", ex.ToString))
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Themes a T4Grid in the same way as the first overload, with two differences. Rows take the
    ''' header back color, and the empty workspace also takes the header back color, so the body and
    ''' surrounding area share the header palette. The group header font style is assigned without
    ''' comparison, so it does not affect the refit.
    ''' </summary>
    Public Shared Sub ApplyThemeToPickerGrid(ByVal [grid] As T4Grid.T4Grid, Optional ByVal fontsizeoverride As Single? = Nothing)
        Try
            Dim bRedraw As Boolean = False

            If [grid] Is Nothing Then Exit Sub

            ' Always overwritten by one of the branches below before it is compared.
            Dim FontSize As Single = 10.0
            With [grid]
                .BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.GridDisplay.FontColor

                ' The compare-then-set rule for the body font style, as in the other grid methods.
                If .DefaultGridStyles.Grid.FontStyle <> Theme.Instance.Styles.GridDisplay.FontStyle Then
                    bRedraw = True
                    .DefaultGridStyles.Grid.FontStyle = Theme.Instance.Styles.GridDisplay.FontStyle
                End If

                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridDisplay.FontSize
                End If
                If FontSize <> .DefaultGridStyles.Grid.FontSize Then
                    .DefaultGridStyles.Grid.FontSize = FontSize
                    bRedraw = True
                End If


                .DefaultGridStyles.ColumnHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor

                .DefaultGridStyles.ColumnHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                .ColumnHeaderBorderColor = Theme.Instance.Styles.GridHeaderDisplay.BorderColor
                If .DefaultGridStyles.ColumnHeader.FontStyle <> Theme.Instance.Styles.GridHeaderDisplay.FontStyle Then
                    .DefaultGridStyles.ColumnHeader.FontStyle = Theme.Instance.Styles.GridHeaderDisplay.FontStyle
                    bRedraw = True
                End If

                ' The header size is recomputed, with any override taking precedence over the
                ' GridHeaderDisplay size.
                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridHeaderDisplay.FontSize
                End If
                If FontSize <> .DefaultGridStyles.ColumnHeader.FontSize Then
                    .DefaultGridStyles.ColumnHeader.FontSize = FontSize
                    bRedraw = True
                End If

                .DefaultGridStyles.RowHeader.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                .DefaultGridStyles.RowHeader.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor

                ' The back color comes from GridHeaderDisplay while the fore color still comes
                ' from GridDisplay, so text color matches the other grids while the background
                ' does not.
                .DefaultGridStyles.Row.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor
                .DefaultGridStyles.Row.ForeColor = Theme.Instance.Styles.GridDisplay.FontColor

                .DefaultGridStyles.GroupHeader.ForeColor = Theme.Instance.Styles.GridGroupRowDisplay.FontColor
                .DefaultGridStyles.GroupHeader.BackColor = Theme.Instance.Styles.GridGroupRowDisplay.BackColor
                .DefaultGridStyles.GroupHeader.FontStyle = Theme.Instance.Styles.GridGroupRowDisplay.FontStyle

                ' Only the group header size, not its style, can raise the flag in this section.
                If fontsizeoverride.HasValue Then
                    FontSize = fontsizeoverride.Value
                Else
                    FontSize = Theme.Instance.Styles.GridGroupRowDisplay.FontSize
                End If
                If FontSize <> .DefaultGridStyles.GroupHeader.FontSize Then
                    .DefaultGridStyles.GroupHeader.FontSize = FontSize
                    bRedraw = True
                End If


                ' Selected rows keep the normal selection colors, so selection still stands out
                ' against the header-colored rows.
                .DefaultGridStyles.SelectedRow.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                .DefaultGridStyles.SelectedRow.ForeColor = Theme.Instance.Styles.GridRowSelectedDisplay.FontColor

                ' Uses the header back color instead of the GridAppWorkspace style used by the
                ' other grid methods.
                .GridAppWorkspace = Theme.Instance.Styles.GridHeaderDisplay.BackColor
                .GridlineColor = Theme.Instance.Styles.GridDisplay.BorderColor

                ' Margins never affect the refit decision.
                .DefaultGridStyles.Row.MarginLeft = Theme.Instance.Styles.GridDisplay.MarginLeft
                .DefaultGridStyles.Row.MarginRight = Theme.Instance.Styles.GridDisplay.MarginRight
                .DefaultGridStyles.Row.MarginTop = Theme.Instance.Styles.GridDisplay.MarginTop
                .DefaultGridStyles.Row.MarginBottom = Theme.Instance.Styles.GridDisplay.MarginBottom

                .DefaultGridStyles.ColumnHeader.MarginLeft = Theme.Instance.Styles.GridHeaderDisplay.MarginLeft
                .DefaultGridStyles.ColumnHeader.MarginRight = Theme.Instance.Styles.GridHeaderDisplay.MarginRight
                .DefaultGridStyles.ColumnHeader.MarginTop = Theme.Instance.Styles.GridHeaderDisplay.MarginTop
                .DefaultGridStyles.ColumnHeader.MarginBottom = Theme.Instance.Styles.GridHeaderDisplay.MarginBottom
                ' A single refit after all font changes, only when something changed.
                If bRedraw Then .BestFit(.AutoSizeOnFontChange)

            End With

        Catch ex As Exception
            ' Failures are logged under the same label as the grid overloads and then swallowed.
            Trace.WriteLineIf(goSwitchTrace.TraceError, String.Format("ThemeController::ApplyThemeToGrid Error:{0}", ex.ToString))
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Sets the tool tip's colors from NoticeDisplay, writing each one only when it differs from
    ''' the current value. A missing tool tip is ignored. There is no Try block, so any exception
    ''' from the theme lookup reaches the caller.
    ''' </summary>
    Public Shared Sub ApplyThemeToTip(ByVal tip As ToolTip)
        If (tip Is Nothing) Then Exit Sub

        With tip
            If (.BackColor <> Theme.Instance.Styles.NoticeDisplay.BackColor) Then _
            .BackColor = Theme.Instance.Styles.NoticeDisplay.BackColor

            If (.ForeColor <> Theme.Instance.Styles.NoticeDisplay.FontColor) Then _
                .ForeColor = Theme.Instance.Styles.NoticeDisplay.FontColor
        End With
    End Sub

End Class


''' <summary>
''' A ListBox whose colors are pinned to EditorDisplay. The getter always reports the theme color.
''' The setter ignores the value passed in and stores the theme color in the base control, so
''' assignments in code or the designer have no visible effect.
''' </summary>
Public Class ThemeEditorListBox
    Inherits ListBox

    ''' <summary>
    ''' Reads return the theme color at the moment of the read. The base control's stored color
    ''' changes only when this setter runs again.
    ''' </summary>
    Public Overrides Property ForeColor As Color
        Get
            Return Theme.Instance.Styles.EditorDisplay.FontColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
        End Set
    End Property

    ''' <summary>
    ''' The same pinning as ForeColor, applied to the background color.
    ''' </summary>
    Public Overrides Property BackColor As Color
        Get
            Return Theme.Instance.Styles.EditorDisplay.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        End Set
    End Property
End Class

''' <summary>
''' A TextBox that pins its colors to EditorDisplay in the same way as ThemeEditorListBox. Any
''' assigned color is replaced by the theme color.
''' </summary>
Public Class ThemeEditorTextbox
    Inherits TextBox

    ''' <summary>
    ''' Always reports the EditorDisplay font color. Any value assigned is replaced by that color in
    ''' the base control.
    ''' </summary>
    Public Overrides Property ForeColor As Color
        Get
            Return Theme.Instance.Styles.EditorDisplay.FontColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
        End Set
    End Property

    ''' <summary>
    ''' Always reports the EditorDisplay back color. Any value assigned is replaced by that color in
    ''' the base control.
    ''' </summary>
    Public Overrides Property BackColor As Color
        Get
            Return Theme.Instance.Styles.EditorDisplay.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        End Set
    End Property
End Class

''' <summary>
''' A Splitter whose BackColor always reports, and on assignment stores, the SplitterDisplay back
''' color regardless of the value given.
''' </summary>
Public Class ThemeSplitter
    Inherits Splitter
    ''' <summary>
    ''' Only the background is pinned; ForeColor keeps the base Splitter behavior.
    ''' </summary>
    Public Overrides Property BackColor As Color
        Get
            Return Theme.Instance.Styles.SplitterDisplay.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = Theme.Instance.Styles.SplitterDisplay.BackColor
        End Set
    End Property
End Class
