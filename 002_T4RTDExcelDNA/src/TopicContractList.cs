/*
 * Makes a topic for a request of exactly two strings whose second string is an exchange id,
 * exposed through ExchangeID. TryCreateTopic keeps the topic only if Init accepts the strings, and
 * the id also goes into UniqueID.
 */
using System;
using ExcelDna.Integration.Rtd;
using ExcelTopic = ExcelDna.Integration.Rtd.ExcelRtdServer.Topic;

namespace T4RTDExcelDNA
{
    public class TopicContractList : Topic
    {
        private string mstrExchangeID;
        public string ExchangeID => mstrExchangeID;

        public TopicContractList(ExcelTopic excelTopic) : base(excelTopic)
        {
        }

        internal protected override bool Init(Array strings)
        {
            bool bInit = false;
            if (SetStrings(strings))
            {
                // The first string is not checked here; any two-string array that SetStrings
                // accepts is taken.
                if (strings.Length == 2)
                {
                    // Whatever the second string holds, including an empty string, becomes
                    // ExchangeID.
                    mstrExchangeID = strings.GetValue(1).ToString();
                    bInit = true;
                }
            }

            return bInit;
        }

        public static bool TryCreateTopic(ExcelTopic excelTopic,
                                          Array strings,
                                          out Topic topic)
        {
            var topicContractList = new TopicContractList(excelTopic);
            if (topicContractList.Init(strings))
            {
                topic = topicContractList;
                return true;
            }

            topic = null;
            return false;
        }

        /// <summary>
        /// Returns the base field, which is not set in this class, joined with the exchange id, so
        /// topics for different exchanges have different ids.
        /// </summary>
        public override string UniqueID
        {
            get
            {
                return mstrField + "|" + mstrExchangeID;
            }
        }
    }
}
