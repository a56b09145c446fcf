Imports System.Xml
Imports System.Windows.Forms
Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' 019 (the front-end): the workspace a closing front-end saves is what the next start restores,
''' (the New-window button's test is in tests/VBTests/FrontEndTests.vb).
''' </summary>
Public Class FrontEndTests

    ''' <summary>Every window the main window opens is saved under an element the restore reads back.</summary>
    <Fact>
    Public Sub Workspace_EveryWindowKindIsSavedUnderAnElementTheRestoreReads()
        ' The element names ProcessUserSettings restores (Core.vb's Select Case).
        Dim loRestored As New HashSet(Of String) From {
            Core.cstrCONTRACT, Core.cstrORDERBOOK, Core.cstrALERTMANAGER, Core.cstrFILLBOOK, Core.cstrACCOUNTBOARD2,
            Core.cstrFIRMBOARD2, Core.cstrMARKETHISTORY, Core.cstrOPTIONHISTORY, Core.cstrQUOTEBOARD, Core.cstrOPTIONBOARD,
            Core.cstrOPTIONBOARDCALLPUT, Core.cstrOPTIONSHEET, Core.cstrOPTIONSTRATEGYSOLVER, Core.cstrOPTIONSAVEDSTRATEGY,
            Core.cstrOPTIONSTRATEGYSOLVER2, Core.cstrACCOUNTCONTRACT, Core.cstrACCOUNTACTIVITY, Core.cstrCHART,
            Core.cstrMARKETPROFILE, Core.cstrNews, Core.cstrNewsIndicatorCalendar, Core.cstrWindowManagement,
            Core.cstrSPREADERMANAGER, Core.cstrSPREADMATRIX, Core.cstrFORWARDCURVES, Core.cstrACCOUNTREPORT,
            Core.cstrOPTIONSANALYZER, Core.cstrFASTBOARD, Core.cstrMODELBUILDER}
        For Each leWindow As T4ClientWindow In New T4ClientWindow() {
                T4ClientWindow.Contract, T4ClientWindow.Chart, T4ClientWindow.AccountBoard, T4ClientWindow.QuoteBoard,
                T4ClientWindow.OrderBook, T4ClientWindow.MarketHistory, T4ClientWindow.News, T4ClientWindow.AccountContract,
                T4ClientWindow.AccountActivity, T4ClientWindow.AccountReport, T4ClientWindow.WindowManagement,
                T4ClientWindow.MarketProfile, T4ClientWindow.FirmBoard, T4ClientWindow.OptionBoard, T4ClientWindow.AdvOptionBoard,
                T4ClientWindow.SpreaderManager, T4ClientWindow.OptionHistory, T4ClientWindow.SpreadMatrix,
                T4ClientWindow.OptionsSheet, T4ClientWindow.OptionStrategySolver, T4ClientWindow.OptionSavedStrategy,
                T4ClientWindow.PortfolioAnalyzer, T4ClientWindow.ModelManagement, T4ClientWindow.FastBoard,
                T4ClientWindow.FillBook, T4ClientWindow.ForwardCurves, T4ClientWindow.AlertManager,
                T4ClientWindow.NewsIndicatorCalendar, T4ClientWindow.OptionStrategySolver2}
            Assert.Contains(Core.GetSettingsNodeName(leWindow), loRestored)
        Next
        ' The main window and the support window are not part of the saved windows.
        Assert.Equal("", Core.GetSettingsNodeName(T4ClientWindow.Undefined))
        Assert.Equal("", Core.GetSettingsNodeName(T4ClientWindow.Support))
    End Sub

    ''' <summary>The Window Manager's saved windows come back from the workspace with their default flags.</summary>
    <Fact>
    Public Sub SavedWindows_RoundTripAndTheDefaultOfAKindIsTheOneNewWindowsStartFrom()
        Dim loDoc As New XmlDocument
        loDoc.LoadXml("<SavedWindows>" &
                      "<SW Window=""2"" Text=""Wide chart"" State=""1"" Default=""False""><Window W=""900"" /></SW>" &
                      "<SW Window=""2"" Text=""Default Chart"" State=""4"" Default=""True""><Window W=""400"" /></SW>" &
                      "<SW Window=""8"" Text=""Quotes"" State=""3"" Default=""True""><Window W=""300"" /></SW>" &
                      "</SavedWindows>")
        Dim loList As New SavedWindowList
        loList.LoadSettings(loDoc.DocumentElement)
        Assert.Equal(3, loList.Count)
        Assert.Equal("400", loList.GetDefaultWindowSettings(T4ClientWindow.Chart).Attributes("W").Value)
        Assert.Equal("300", loList.GetDefaultWindowSettings(T4ClientWindow.QuoteBoard).Attributes("W").Value)
        Assert.Null(loList.GetDefaultWindowSettings(T4ClientWindow.OrderBook))

        ' Saved and loaded again: the same entries.
        Dim loOut As New XmlDocument
        loOut.AppendChild(loOut.CreateElement("SavedWindows"))
        loList.SaveSettings(loOut.DocumentElement)
        Dim loAgain As New SavedWindowList
        loAgain.LoadSettings(loOut.DocumentElement)
        Dim loTexts = loAgain.Select(Function(s) s.Text & "|" & s.SavedWindowState.ToString & "|" & s.IsDefault.ToString).ToList()
        Assert.Equal(New String() {"Wide chart|Saved|False", "Default Chart|Quick|True", "Quotes|Manual|True"}, loTexts)

        ' Removing the default leaves a kind without one.
        Dim lsRemoved As String = Nothing
        AddHandler loAgain.SavedWindowRemoved, Sub(s) lsRemoved = s.Text
        loAgain.Remove(loAgain.First(Function(s) s.Text = "Default Chart").UniqueID)
        Assert.Equal("Default Chart", lsRemoved)
        Assert.Null(loAgain.GetDefaultWindowSettings(T4ClientWindow.Chart))
    End Sub

End Class
