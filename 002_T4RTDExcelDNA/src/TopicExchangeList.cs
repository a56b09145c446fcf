using System;
using ExcelDna.Integration.Rtd;
using ExcelTopic = ExcelDna.Integration.Rtd.ExcelRtdServer.Topic;

namespace T4RTDExcelDNA
{
    public class TopicExchangeList : Topic
    {

        public TopicExchangeList(ExcelTopic excelTopic) : base(excelTopic)
        {
        }

        /// <summary>
        /// Always returns false, so this never initialises a topic.
        /// </summary>
        internal protected override bool Init(Array strings)
        {
            bool bInit = false;
            if (SetStrings(strings))
            {
                var strTopicType = strings.GetValue(0).ToString();
            }

            return bInit;
        }

        /// <summary>
        /// Succeeds without calling Init, so the request strings are never parsed or stored.
        /// </summary>
        public static bool TryCreateTopic(ExcelTopic excelTopic,
                                          Array strings,
                                          out Topic topic)
        {
            topic = new TopicExchangeList(excelTopic);
            return true;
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
