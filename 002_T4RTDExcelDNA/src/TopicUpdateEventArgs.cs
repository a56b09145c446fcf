/*
 * Carries a batch of pending cell updates keyed by an integer, each UpdateData pairing a topic ID
 * with the value to show.
 */
using System;
using System.Collections.Generic;

namespace T4RTDExcelDNA;

public class TopicUpdateEventArgs : EventArgs
{
    public readonly Dictionary<int, UpdateData> UpdateData;

    public TopicUpdateEventArgs(Dictionary<int, UpdateData> updates)
    {
        this.UpdateData = updates;
    }
}

public class UpdateData
{
    public readonly object Value;
    public readonly int TopicID;

    public UpdateData(int topicID, object value)
    {
        this.TopicID = topicID;
        this.Value = value;
    }
}
