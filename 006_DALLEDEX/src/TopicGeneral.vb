''' <summary>
''' Represents a topic that is tied to no account and is accepted only for four fixed names given as
''' the first request string. TryCreateTopic builds it through the protected constructor and Init,
''' and the accepted name itself serves as UniqueID.
''' </summary>
Friend Class TopicGeneral : Inherits Topic
#Region "Class Scope"
    Protected Sub New(topicid As Integer)
        MyBase.New(topicid)
    End Sub
#End Region
#Region "Public Interface"
    Protected Friend Overrides Function Init(strings As Array) As Boolean
        Dim success As Boolean = False
        Dim xCatagory As String = ""
        If SetStrings(strings) Then
            Dim xField As String = strings.GetValue(0).ToString
            ' Any other name makes Init return False, so TryCreateTopic returns Nothing.
            Select Case xField
                Case "Notifications", "Connection", "ConnectionLogs", "TraceLogs"
                    mstrCatagory = xCatagory
                    mstrField = xField
                    success = True
            End Select
        End If
        Return success
    End Function

    Public Shared Function TryCreateTopic(TopicID As Integer, strings As Array, ByRef topic As Topic) As Boolean
        Dim xNewTopic As Topic = Nothing
        xNewTopic = New TopicGeneral(TopicID)
        If xNewTopic.Init(strings) Then
            topic = xNewTopic
            Return True
        Else
            topic = Nothing
            Return False
        End If
    End Function
    Public Overrides ReadOnly Property UniqueID As String
        Get
            ' Two topics created from the same name share one UniqueID.
            Return mstrField
        End Get
    End Property
#End Region
End Class
