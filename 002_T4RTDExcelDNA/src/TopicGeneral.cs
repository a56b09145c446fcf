/*
 * Makes a topic for one of four fixed request types: Notifications, Connection, ConnectionLogs and
 * TraceLogs. The type string is stored as the field and also serves as the unique id.
 * TryCreateTopic returns the topic only if Init accepts the first string.
 */
using System;
using ExcelDna.Integration;
using ExcelDna.Integration.Rtd;
using ExcelTopic = ExcelDna.Integration.Rtd.ExcelRtdServer.Topic;

namespace T4RTDExcelDNA
{
    public class TopicGeneral : Topic
    {
        public TopicGeneral(ExcelTopic excelTopic) : base(excelTopic)
        {
        }

        internal protected override bool Init(Array strings)
        {
            bool bInit = false;
            if (SetStrings(strings))
            {
                var strTopicType = strings.GetValue(0).ToString();
                // Matching is case-sensitive; any other type leaves bInit false, so TryCreateTopic
                // returns null.
                switch (strTopicType)
                {
                    case "Notifications":
                    case "Connection":
                    case "ConnectionLogs":
                    case "TraceLogs":
                        // These topics have no category; the type string alone identifies them, as
                        // UniqueID shows.
                        mstrCatagory = string.Empty;
                        mstrField    = strTopicType;
                        bInit        = true;
                        break;
                }
            }

            return bInit;
        }

        public static bool TryCreateTopic(ExcelTopic excelTopic,
                                          object[] strings,
                                          out Topic topic)
        {
            Topic topicGeneral = new TopicGeneral(excelTopic);
            if (topicGeneral.Init(strings))
            {
                topic = topicGeneral;
                return true;
            }

            topic = null;
            return false;
        }

        public override string UniqueID
        {
            get
            {
                return mstrField;
            }
        }
    }
}
