''' <summary>
''' Keeps IRDTopic objects keyed by an increasing integer ID, which AddTopic assigns and writes back
''' into each topic. Adding, removing and clearing run under one lock, while lookups and snapshots
''' read the dictionary without it.
''' </summary>
Friend Class rdTopicManager

    Public Sub New()
    End Sub

    Private LastTopicID As Integer
    Private CriticalLock As New Object
    Private Topics As New Dictionary(Of Integer, IRDTopic)

    Friend Function TopicCount() As Integer
        Return Topics.Count
    End Function

    Friend Function AddTopic(topic As IRDTopic) As Integer
        ' Return Nothing in an Integer function yields 0, so 0 means a null topic; assigned IDs
        ' start at 1.
        If topic Is Nothing Then Return Nothing

        ' The ID counter, insertion, removal and clearing are done under CriticalLock.
        SyncLock CriticalLock
            LastTopicID += 1
            topic.TopicID = LastTopicID
            Topics(topic.TopicID) = topic

            Return topic.TopicID
        End SyncLock
    End Function
    Friend Function TryGetTopic(topicID As Integer, ByRef topic As IRDTopic) As Boolean
        Return Topics.TryGetValue(topicID, topic)
    End Function
    Friend Sub RemoveTopic(topicID As Integer)
        SyncLock CriticalLock
            Topics.Remove(topicID)
        End SyncLock
    End Sub

    Friend Function GetTopics() As IRDTopic()
        Return Topics.Values.ToArray()
    End Function

    Friend Sub ClearTopics()
        SyncLock CriticalLock
            For Each t In Topics.Values.ToArray()
                If t Is Nothing Then Continue For
                ' Setting TopicID to Nothing resets it to 0, the same value that marks no ID.
                t.TopicID = Nothing
            Next
            Topics.Clear()
        End SyncLock
    End Sub

End Class
