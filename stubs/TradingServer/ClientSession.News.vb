' Stand-in trading server: news. A news subscription gets the categories and stories of the data
' file, then the end of the snapshot; a direct news subscription gets its economic calendar.

Partial Public Class ClientSession

    Private Sub ProcessNewsSubscribe(poMsg As MsgNewsSubscribe)
        If Not poMsg.Subscribe OrElse Not moUser.Roles.Contains("|News|") Then Return
        Dim oData As ServerData = moServer.Data
        If poMsg.DirectNews Then
            Dim oList As New MsgNewsIndicatorList With {.SourceID = "StandIn", .ReportID = "", .Title = "Economic calendar", .IsSnapshot = True}
            For Each oInd As DataIndicator In oData.Indicators
                oList.Indicators.Add(New MsgNewsIndicatorList.Indicator With {
                    .UID = oInd.UID, .ReportID = oInd.ReportID, .Name = oInd.Name, .Category = oInd.Category, .Country = oInd.Country,
                    .Unit = oInd.Unit, .SortKey = oInd.UID, .Consensus = oInd.Consensus, .Previous = oInd.Previous, .Current = oInd.Current,
                    .UpdateDateTime = oInd.Released, .DisplayLevelFlags = oInd.DisplayLevelFlags})
            Next
            Send(oList)
        Else
            Send(New MsgNewsCategoryList With {.Categories = oData.NewsStories.SelectMany(Function(s) s.Categories).Distinct.ToList})
            For Each oStory As DataNewsStory In oData.NewsStories
                Send(New MsgNewsStory With {
                    .ID = oStory.ID, .ID2 = oStory.ID, .SourceID = "StandIn", .Title = oStory.Title, .Description = oStory.Description, .Author = oStory.Author,
                    .Text = oStory.Text, .Categories = oStory.Categories.ToList, .DateCreated = oStory.Created, .IsSnapshot = True})
            Next
            Send(New MsgNewsComplete)
        End If
    End Sub

End Class
