Imports System.Windows.Forms
Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' 019 (the front-end): the "New window" button the grids and windows use to open other windows.
''' (The tests of the workspace save and restore wait in 019_DALLEDEXT4Screen2/tests_pending.)
''' </summary>
Public Class FrontEndTests

    ''' <summary>The "New window" button lists single window kinds and opens the one last picked.</summary>
    <Fact>
    Public Sub NewWindowButton_ListsTheKindsOfTheFlagsAndOpensTheDefault()
        Dim loButton As New WindowSplitButton2
        ' Menu-only flags (Minichart, keyNews) are not window kinds.
        loButton.ShowWindowMenus(T4ClientWindow.Chart Or T4ClientWindow.Minichart Or T4ClientWindow.keyNews Or T4ClientWindow.MarketHistory)
        Assert.Equal(New String() {"Chart", "MarketHistory"}, loButton.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Name).ToArray())

        ' A set of kinds lists its members, not itself.
        loButton.ShowWindowMenus(T4ClientWindow.StartPageSheetTradingWindows)
        Dim loNames = loButton.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Name).ToList()
        Assert.Contains("Contract", loNames)
        Assert.Contains("OptionBoard", loNames)
        Assert.DoesNotContain("StartPageSheetTradingWindows", loNames)

        ' Picking a kind opens it and makes it the button's default.
        Dim leOpened As T4ClientWindow = T4ClientWindow.Undefined
        AddHandler loButton.WindowClick, Sub(s, e) leOpened = e.Window
        loButton.DropDownItems("OptionBoard").PerformClick()
        Assert.Equal(T4ClientWindow.OptionBoard, leOpened)
        Assert.Equal(T4ClientWindow.OptionBoard, loButton.DefaultWindowMenu)
        leOpened = T4ClientWindow.Undefined
        loButton.PerformButtonClick()
        Assert.Equal(T4ClientWindow.OptionBoard, leOpened)

        ' The default survives the window's settings.
        Dim loDoc As New Xml.XmlDocument
        loDoc.AppendChild(loDoc.CreateElement("Window"))
        loButton.SaveSettings(loDoc.DocumentElement)
        Dim loRestored As New WindowSplitButton2
        loRestored.LoadSettings(loDoc.DocumentElement)
        Assert.Equal(T4ClientWindow.OptionBoard, loRestored.DefaultWindowMenu)
    End Sub

    ''' <summary>Window hot keys: Ctrl and Alt keys reach the window; plain keys do, but not while a text field has the focus.</summary>
    <Fact>
    Public Sub HotKeys_ModifiedKeysGoToTheWindowAndPlainKeysSkipTextFields()
        Using loForm As New Form
            Dim loBox As New TextBox
            Dim loButton As New Button
            loForm.Controls.Add(loBox)
            loForm.Controls.Add(loButton)
            Dim loHits As New List(Of String)
            Dim loKeys As New HotKeyController(loForm)
            loKeys.OnKey = Function(k)
                                           loHits.Add("key " & k.ToString)
                                           Return True
                                       End Function
            loKeys.OnControlAndKey = Function(k)
                                           loHits.Add("ctrl " & k.ToString)
                                           Return True
                                       End Function
            loKeys.OnAltAndKey = Function(k)
                                           loHits.Add("alt " & k.ToString)
                                           Return True
                                       End Function

            loForm.ActiveControl = loButton
            Assert.True(loKeys.ProcessCmdKey(Keys.Control Or Keys.X))
            Assert.True(loKeys.ProcessCmdKey(Keys.Alt Or Keys.T))
            ' The modifier key alone and a shifted key are no hot keys.
            Assert.False(loKeys.ProcessCmdKey(Keys.ControlKey Or Keys.Control))
            Assert.False(loKeys.ProcessCmdKey(Keys.Shift Or Keys.A))
            Assert.True(loKeys.ProcessKeyDown(Keys.R, Keys.None))
            Assert.False(loKeys.ProcessKeyDown(Keys.R, Keys.Shift))

            loForm.ActiveControl = loBox
            Assert.False(loKeys.ProcessKeyDown(Keys.R, Keys.None))
            Assert.True(loKeys.ProcessCmdKey(Keys.Control Or Keys.S))

            Assert.Equal(New String() {"ctrl X", "alt T", "key R", "ctrl S"}, loHits.ToArray())
        End Using
    End Sub

End Class
