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
        /// Returns true when the request strings are accepted and the topic is initialised.
        /// </summary>
        internal protected override bool Init(Array strings)
        {
            bool bInit = false;
            if (SetStrings(strings))
            {
                var strTopicType = strings.GetValue(0).ToString();
                mstrField = strTopicType;
                bInit = true;
            }

            return bInit;
        }

        /// <summary>
        /// Creates the topic and initialises it from the request strings.
        /// </summary>
        public static bool TryCreateTopic(ExcelTopic excelTopic,
                                          Array strings,
                                          out Topic topic)
        {
            var newTopic = new TopicExchangeList(excelTopic);
            if (newTopic.Init(strings))
            {
                topic = newTopic;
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
