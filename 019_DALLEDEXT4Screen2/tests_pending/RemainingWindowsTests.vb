Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' 019 (the front-end), the option boards' ticket pickers and the account activity window: to run
''' with tests/VBTests once the files are in the build.
''' </summary>
Public Class RemainingWindowsTests

    ''' <summary>"+"/"-" step the picker one increment, Page Up/Down ten, never past its range.</summary>
    <Fact>
    Public Sub NumPicker_StepsByIncrementAndPageWithinItsRange()
        Using loPicker As New NumPicker2
            loPicker.Minimum = 0D
            loPicker.Maximum = 100D
            loPicker.Increment = 5D
            loPicker.Value = 10D
            Dim liUps As Integer = 0, liDowns As Integer = 0
            AddHandler loPicker.TickUp, Sub() liUps += 1
            AddHandler loPicker.TickDown, Sub() liDowns += 1

            loPicker.UpButton()
            Assert.Equal(15D, loPicker.Value)
            loPicker.PageUpButton()
            Assert.Equal(65D, loPicker.Value)
            loPicker.PageUpButton()
            Assert.Equal(100D, loPicker.Value)
            loPicker.PageDownButton()
            loPicker.DownButton()
            Assert.Equal(45D, loPicker.Value)
            loPicker.PageDownButton()
            loPicker.PageDownButton()
            Assert.Equal(0D, loPicker.Value)
            Assert.Equal(3, liUps)
            Assert.Equal(4, liDowns)
        End Using
    End Sub

    ''' <summary>The account activity window's title follows the kind of activity it lists.</summary>
    <Fact>
    Public Sub AccountActivity_TitleFollowsTheView()
        Using loGrid As New AccountActivity.AccountActivityGrid
            Dim lsTitle As String = Nothing
            AddHandler loGrid.ViewDescription, Sub(s) lsTitle = s
            loGrid.ActivityView = AccountActivity.AccountActivityGrid.ActivityViewType.Fills
            Assert.Equal("Account Activity - Fills", lsTitle)
            ' Undefined falls back to everything.
            loGrid.ActivityView = AccountActivity.AccountActivityGrid.ActivityViewType.Undefined
            Assert.Equal(AccountActivity.AccountActivityGrid.ActivityViewType.All, loGrid.ActivityView)
            Assert.Equal("Account Activity", lsTitle)
        End Using
    End Sub

End Class
