Imports System.Threading
Imports DALLEDEX.Connections
Imports DALLEDEX.Messages

Partial Friend Class HostConnectionReplay

  Partial Private Class ReplayLog

    ''' <summary>
    ''' The player: reads the recorded files in order (the records Connections' ConnectionLog
    ''' writes), raises each received message as it was received, keeping the recorded gaps divided
    ''' by ReplaySpeed (no waiting when ReplaySpeed is 0 or not set), and leaves out market depth
    ''' recorded before ReplaySkipDepthUntil. Sent messages and the recorded link's heartbeats are
    ''' not played. Raises Disconnected at the end of the last file.
    ''' </summary>
    Private Sub OnThread()
      Dim dPrevious As Date = Date.MinValue
      Try
        For iFile As Integer = 0 To msFiles.Count - 1
          miCurrentFile = iFile
          For Each loRecord As ConnectionLogRecord In ConnectionLogRecord.ReadFile(msFiles(iFile))
            If loRecord.IsHeader OrElse loRecord.Type <> LogMessageType.Receive Then Continue For
            ' Connection-level messages (heartbeats) belong to the recorded link, not to this one.
            If loRecord.MessageType <= CShort(MessageType.Ack) Then Continue For

            If miReplaySpeed > 0 AndAlso dPrevious <> Date.MinValue Then
              Dim dblWait As Double = (loRecord.Time - dPrevious).TotalMilliseconds / miReplaySpeed
              If dblWait > 0 Then Thread.Sleep(CInt(Math.Min(dblWait, Integer.MaxValue)))
            End If
            dPrevious = loRecord.Time

            If loRecord.Time.Ticks < mdSkipDepthUntil.Ticks AndAlso IsDepth(CType(loRecord.MessageType, MessageType)) Then Continue For

            Dim loMessage As DALLEDEX.Messages.Message = Nothing
            Try
              loMessage = loRecord.GetMessage()
            Catch ex As Exception
              Tracing.WarnTrace("HostConnectionReplay.ReplayLog.OnThread(), unreadable message {0} in {1}: {2}", loRecord.MessageType, msFiles(iFile), ex.Message)
            End Try
            If loMessage IsNot Nothing Then RaiseEvent Message(loMessage)
          Next
        Next
        RaiseEvent Disconnected("End of replay")
      Catch ex As ThreadInterruptedException
      Catch ex As ThreadAbortException
      Catch ex As Exception
        Tracing.ErrorTrace("HostConnectionReplay.ReplayLog.OnThread(), Error: {0}", ex)
        RaiseEvent Disconnected(ex.Message)
      End Try
    End Sub

    Private Shared Function IsDepth(ByVal penType As MessageType) As Boolean
      Select Case penType
        Case MessageType.MarketDepth, MessageType.MarketDepthTrade
          Return True
      End Select
      Return False
    End Function

  End Class

End Class
