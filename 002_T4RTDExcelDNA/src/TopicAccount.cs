/*
 * Turns a request of the form Account, account number, field name into a topic that streams one
 * field of an Account to Excel, and pushes a value only when it differs from the last one pushed.
 * TryCreateTopic builds the topic and keeps it only if Init accepts the strings. Each later
 * TryRaiseNewValue call goes through TryGetTopicUpdate, which maps the field name to one Account
 * property. A type-specific TryCreateUpdateData overload then compares that value with a cached
 * last value. RaiseEmptyValue clears those caches, so the next value after it is pushed even if it
 * equals the old one.
 */
using System;
using ExcelDna.Integration.Rtd;
using ExcelTopic = ExcelDna.Integration.Rtd.ExcelRtdServer.Topic;

namespace T4RTDExcelDNA
{
    internal class TopicAccount : Topic
    {
        /// <summary>
        /// Marker pushed in place of null or whitespace strings and by RaiseEmptyValue, so a blank
        /// value still reaches the cell as visible text.
        /// </summary>
        private const string EMPTYVALUE = "--";
        /// <summary>
        /// Built in Init from the topic type and the two request strings joined by dots; it is set
        /// even when Init then returns false.
        /// </summary>
        private string mstrUniqueID;
        /// <summary>
        /// Set to true whenever the request has exactly three strings, before the account and field
        /// are checked for blanks, so it can be true on a topic whose Init returned false.
        /// </summary>
        private bool     mbSubscribed;
        private string   mstrAccountNumber;
        /// <summary>
        /// Last decimal pushed. It is shared by the int, decimal, decimal? and DateTime? overloads,
        /// and the DateTime? overload stores a tick count here, so a value from one overload can
        /// suppress an equal value from another.
        /// </summary>
        private decimal? mdecLastValue = null;
        /// <summary>
        /// Last string pushed, holding EMPTYVALUE rather than the blank when a blank string was
        /// sent.
        /// </summary>
        private string   mstrLastValue = null;
        /// <summary>
        /// Last double pushed, shared by the double and double? overloads.
        /// </summary>
        private double?  mdblLastValue = null;
        /// <summary>
        /// Last bool pushed, used only by the bool? overload.
        /// </summary>
        private bool?    mblnLastValue = null;

        /// <summary>
        /// Protected, so outside code creates instances through TryCreateTopic, which discards any
        /// topic whose Init fails.
        /// </summary>
        protected TopicAccount(ExcelTopic excelTopic) : base(excelTopic)
        {
        }

        internal protected override bool Init(Array strings)
        {
            bool bInit = false;
            // SetStrings belongs to the base class; if it rejects the array, nothing else here
            // runs and Init returns false.
            if (SetStrings(strings))
            {
                var strTopicType  = strings.GetValue(0).ToString();
                // Any other first string is rejected, including one that differs only in letter
                // case, because string == compares ordinally and is case-sensitive.
                if (strTopicType == "Account")
                {
                    var strAccountType = "";
                    var strFieldType = "";
                    var blnProcess   = true;
                    // Exactly three strings are needed: topic type, account number and field name.
                    // Two or four strings fall to the else branch and Init returns false.
                    if (strings.Length == 3)
                    {
                        //This describes an instance of an Account
                        strAccountType = Strings.GetValue(1).ToString();
                        strFieldType   = Strings.GetValue(2).ToString();
                        mbSubscribed   = true;
                        // A blank account or field still leaves mbSubscribed true and still builds
                        // the unique id, but Init returns false.
                        if (string.IsNullOrWhiteSpace(strAccountType) ||
                            string.IsNullOrWhiteSpace(strFieldType))
                        {
                            blnProcess = false;
                        }
                    }
                    else
                    {
                        blnProcess = false;
                    }
                    // Example: Account, A1, Balance gives Account.A1.Balance. With the wrong
                    // string count both parts stay empty and the id becomes Account followed by
                    // two dots.
                    mstrUniqueID = $"{strTopicType}.{strAccountType}.{strFieldType}";
                    if (blnProcess)
                    {
                        mstrAccountNumber = strAccountType;
                        // The field name is stored in the inherited field without being checked
                        // against the known names, so an unknown name is still accepted here.
                        mstrField         = strFieldType;

                        bInit             = true;
                    }
                }
            }

            return bInit;
        }

        public override string UniqueID
        {
            get { return mstrUniqueID; }
        }

        /// <summary>
        /// True once Init has seen a request with exactly three strings; see mbSubscribed for the
        /// case where Init still fails.
        /// </summary>
        public bool Subscribe     
        {
            get { return  mbSubscribed;}
        }

        public string AccountNumber
        {
            get { return mstrAccountNumber; }
        }

        /// <summary>
        /// Returns true with the initialised topic, or false with null when Init rejects the
        /// strings. The out type is TopicAccount rather than the base Topic, so callers can reach
        /// AccountNumber and TryRaiseNewValue.
        /// </summary>
        public static bool TryCreateTopic(ExcelTopic      excelTopic,
                                          Array           strings,
                                          out TopicAccount topic)
        {
            TopicAccount topicAccount = new TopicAccount(excelTopic);
            if (topicAccount.Init(strings))
            {
                topic = topicAccount;
                return true;
            }
            topic = null;
            return false;
        }
 
        /// <summary>
        /// Compares the int as a decimal against the shared decimal cache. Example: pushing 5
        /// caches 5m; a second 5 returns false with null update data; a 6 is pushed and cached.
        /// </summary>
        private  bool TryCreateUpdateData(int topicid, int value, out UpdateData updatedata)
        {
            updatedata = null;
            var bResult = false;
            if (mdecLastValue == null || !mdecLastValue.Value.Equals((decimal)value))
            {
                mdecLastValue = value;
                updatedata = new UpdateData(topicid, value);
                bResult = true;
            }
            return bResult;
        }  

        /// <summary>
        /// A null value never pushes and leaves the cache unchanged, so the topic keeps showing its
        /// last pushed number.
        /// </summary>
        private bool TryCreateUpdateData(int topicid, double? value, out UpdateData updatedata)
        {
            updatedata = null;
            var bResult = false;
            if (value != null)
            {
                if (mdblLastValue == null || !mdblLastValue.Value.Equals(value.Value))
                {
                    mdblLastValue = value;
                    updatedata = new UpdateData(topicid, value);
                    bResult = true;
                }
            }
            return bResult;
        }  

        /// <summary>
        /// Same check as the double? overload for a value that is always present; both read and
        /// write mdblLastValue.
        /// </summary>
        private bool TryCreateUpdateData(int topicid, double value, out UpdateData updatedata)
        {
            updatedata = null;
            var bResult = false;
            if (mdblLastValue == null || !mdblLastValue.Equals(value))
            {
                mdblLastValue = value;
                updatedata = new UpdateData(topicid, value);
                bResult = true;
            }
            return bResult;
        }     
        
        /// <summary>
        /// A null decimal is skipped without touching the cache; otherwise the value is pushed only
        /// when it differs from mdecLastValue.
        /// </summary>
        private bool TryCreateUpdateData(int          topicid, 
                                         decimal?     value, 
                                         out UpdateData updatedata)
        {
            updatedata = null;
            var bResult = false;
            if (value != null)
            {
                if (mdecLastValue == null || !mdecLastValue.Value.Equals(value.Value))
                {
                    mdecLastValue = value;
                    updatedata = new UpdateData(topicid, value);
                    bResult = true;
                }
            }
            return bResult;
        }  
        
        /// <summary>
        /// Equality uses decimal.Equals, which compares numeric value, so 1.0m and 1.00m count as
        /// equal and the second does not push.
        /// </summary>
        private bool TryCreateUpdateData(int       topicid,
                                         decimal   value, 
                                         out UpdateData updatedata)
        {
            updatedata = null;
            var bResult = false;
            if (mdecLastValue == null || !mdecLastValue.Value.Equals(value))
            {
                mdecLastValue = value;
                updatedata = new UpdateData(topicid, value);
                bResult = true;
            }
            return bResult;
         }     
        
        /// <summary>
        /// Skips null and DateTime.MinValue, so an unset date never reaches the cell. The date is
        /// cached as its tick count in the decimal cache, but the DateTime itself, not the ticks,
        /// is pushed.
        /// </summary>
        private bool TryCreateUpdateData(int        topicid,
                                         DateTime?   value, 
                                         out UpdateData updatedata)
        {
            updatedata = null;
            var bResult = false;
            if (value != null)
            {
                if (value.Value != DateTime.MinValue)
                {
                    if (mdecLastValue == null || !mdecLastValue.Value.Equals((decimal)value.Value.Ticks))
                    {
                        mdecLastValue = (decimal)value.Value.Ticks;
                        updatedata = new UpdateData(topicid, value.Value);
                        bResult = true;
                    }
                }
            }
            return bResult;
        }  
        /// <summary>
        /// Null is skipped; true or false is pushed only when it differs from the cached bool.
        /// </summary>
        private bool TryCreateUpdateData(int          topicid, 
                                         bool?        value, 
                                         out UpdateData updatedata)
        {
            updatedata = null;
            var bResult = false;
            if (value != null)
            {
                if (mblnLastValue == null || !mblnLastValue.Value.Equals(value.Value))
                {
                    mblnLastValue = value.Value;
                    updatedata = new UpdateData(topicid, value.Value);
                    bResult = true;
                }
            }
            return bResult;
        }  
       
        /// <summary>
        /// Null, empty and whitespace strings become EMPTYVALUE before the comparison, so a run of
        /// blanks pushes the marker only once. The comparison is ordinal and case-sensitive.
        /// </summary>
        private bool TryCreateUpdateData(int          topicid, 
                                         string       value, 
                                         out UpdateData updatedata)
        {
            updatedata = null;
            var bResult = false;
            if (string.IsNullOrWhiteSpace(value))
            {
                value = EMPTYVALUE;
            }
            if (mstrLastValue == null || !mstrLastValue.Equals(value))
            {
                mstrLastValue = value;
                updatedata = new UpdateData(topicid, value);
                bResult = true;
            }
            return bResult;
        }

        /// <summary>
        /// Pushes the empty marker and clears the cached values, so the next real value is
        /// always pushed.
        /// </summary>
        public void RaiseEmptyValue()
        {
            // All four caches are cleared because the overloads share them; clearing only one
            // could leave another cache that suppresses the next value.
            mdecLastValue = null;
            mstrLastValue = null;
            mdblLastValue = null;
            mblnLastValue = null;
            RaiseNewValue(new UpdateData(TopicID, EMPTYVALUE));
        }
     
        /// <summary>
        /// Returns false and raises nothing when the account is null, the field name matches no
        /// case, or the value equals the cached one.
        /// </summary>
        public bool TryRaiseNewValue(Account account)
        {
            if (TryGetTopicUpdate(account, out var updateData))
            {
                RaiseNewValue(updateData);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Builds the update data for this topic's field from the account without raising it;
        /// TryRaiseNewValue does the raising.
        /// </summary>
        private bool TryGetTopicUpdate(Account account, out UpdateData updatedata)
        {
            updatedata = null;
            var b = false;
            if (account != null)
            {
                // Until the details request completes, the stored response is sent on every call
                // with no change check and no cache update. The first real value after that is
                // therefore compared only with values cached earlier.
                if (!account.LastDetailsRequestComplete)
                {
                    updatedata = new UpdateData(TopicID, account.LastDetailsRequestResponse);
                    b = true;
                }
                else
                {
                    // Each case reads one Account property, and the overload called is chosen by
                    // that property's compile-time type. Changing a property's type therefore
                    // moves it to another cache and change check. A field name with no case leaves
                    // b false and updatedata null.
                    switch (Field)
                    {
                        // Notifications and the later Notification case both read
                        // LastNotification.
                        case "Notifications":
                            b = TryCreateUpdateData(TopicID, account.LastNotification, out updatedata);
                            break;
                        case "AccountID":
                            b = TryCreateUpdateData(TopicID, account.AccountID, out updatedata);
                            break;
                        case "Name":
                            b = TryCreateUpdateData(TopicID, account.Name, out updatedata);
                            break;
                        case "Number":
                            b = TryCreateUpdateData(TopicID, account.AccountNumber, out updatedata);
                            break;
                        case "Balance":
                            b = TryCreateUpdateData(TopicID, account.Balance, out updatedata);
                            break;
                        case "Margin":
                            b = TryCreateUpdateData(TopicID, account.Margin, out updatedata);
                            break;
                        case "WorkingDelta":
                            b = TryCreateUpdateData(TopicID, account.WorkingDelta, out updatedata);
                            break;
                        case "FilledDelta":
                            b = TryCreateUpdateData(TopicID, account.FilledDelta, out updatedata);
                            break;
                        case "PL":
                            b = TryCreateUpdateData(TopicID, account.PL, out updatedata);
                            break;
                        case "OvernightUPL":
                            b = TryCreateUpdateData(TopicID, account.OvernightUPL, out updatedata);
                            break;
                        case "RPL":
                            b = TryCreateUpdateData(TopicID, account.RPL, out updatedata);
                            break;
                        case "UPL":
                            b = TryCreateUpdateData(TopicID, account.UPL, out updatedata);
                            break;
                        case "Status":
                            // Status and Mode are turned into text with ToString and go through
                            // the string overload, so they are compared as text.
                            b = TryCreateUpdateData(TopicID, account.Status.ToString(), out updatedata);
                            break;
                        case "Cash":
                            b = TryCreateUpdateData(TopicID, account.Cash, out updatedata);
                            break;
                        case "NetEquity":
                            b = TryCreateUpdateData(TopicID, account.NetEquity, out updatedata);
                            break;
                        case "MinBalance":
                            b = TryCreateUpdateData(TopicID, account.MinBalance, out updatedata);
                            break;
                        case "LossLimitPercent":
                            b = TryCreateUpdateData(TopicID, account.LossLimitPC, out updatedata);
                            break;
                        case "LossLimit":
                            b = TryCreateUpdateData(TopicID, account.LossLimit, out updatedata);
                            break;
                        case "Firm":
                            b = TryCreateUpdateData(TopicID, account.Firm, out updatedata);
                            break;
                        case "WarningMargin":
                            b = TryCreateUpdateData(TopicID, account.WarningMargin, out updatedata);
                            break;
                        case "WarningPL":
                            b = TryCreateUpdateData(TopicID, account.WarningPL, out updatedata);
                            break;
                        case "WarningLL":
                            b = TryCreateUpdateData(TopicID, account.WarningLL, out updatedata);
                            break;
                        case "WarningSummary":
                            b = TryCreateUpdateData(TopicID, account.WarningSummary, out updatedata);
                            break;
                        case "WarningWorst":
                            b = TryCreateUpdateData(TopicID, account.WarningWorst, out updatedata);
                            break;
                        case "WarningThresholdMargin":
                            b = TryCreateUpdateData(TopicID, account.WarningThresholdMargin, out updatedata);
                            break;
                        case "WarningThresholdPL":
                            b = TryCreateUpdateData(TopicID, account.WarningThresholdPL, out updatedata);
                            break;
                        case "WarningThresholdLL":
                            b = TryCreateUpdateData(TopicID, account.WarningThresholdLL, out updatedata);
                            break;
                        case "WarningThresholdWorst":
                            b = TryCreateUpdateData(TopicID, account.WarningThresholdWorst, out updatedata);
                            break;
                        case "TotalWorkingOrders":
                            b = TryCreateUpdateData(TopicID, account.TotalWorkingOrders, out updatedata);
                            break;
                        case "TotalWorkingQuantity":
                            b = TryCreateUpdateData(TopicID, account.TotalWorkingQuantity, out updatedata);
                            break;
                        case "TotalDayBuys":
                            b = TryCreateUpdateData(TopicID, account.TotalDayBuys, out updatedata);
                            break;
                        case "TotalDaySells":
                            b = TryCreateUpdateData(TopicID, account.TotalDaySells, out updatedata);
                            break;
                        case "Mode":
                            b = TryCreateUpdateData(TopicID, account.Mode.ToString(), out updatedata);
                            break;
                        case "MaxPosition":
                            b = TryCreateUpdateData(TopicID, account.MaxPosition, out updatedata);
                            break;
                        case "Premium":
                            b = TryCreateUpdateData(TopicID, account.Premium, out updatedata);
                            break;
                        case "SettlementPL":
                            b = TryCreateUpdateData(TopicID, account.SettlementPL, out updatedata);
                            break;
                        case "PLPercent":
                            b = TryCreateUpdateData(TopicID, account.PLPercent, out updatedata);
                            break;
                        case "FeesAndCommissions":
                            b = TryCreateUpdateData(TopicID, account.FeesAndCommissions, out updatedata);
                            break;
                        case "NetSettlementPL":
                            b = TryCreateUpdateData(TopicID, account.NetSettlementPL, out updatedata);
                            break;
                        case "NetPL":
                            b = TryCreateUpdateData(TopicID, account.NetPL, out updatedata);
                            break;
                        case "DayPL":
                            b = TryCreateUpdateData(TopicID, account.DayPL, out updatedata);
                            break;
                        case "NetLiq":
                            b = TryCreateUpdateData(TopicID, account.NetLiq, out updatedata);
                            break;
                        case "ImportedNetLiq":
                            b = TryCreateUpdateData(TopicID, account.ImportedNetLiq, out updatedata);
                            break;
                        case "ImportedNetLiqDate":
                            b = TryCreateUpdateData(TopicID, account.ImportedNetLiqDate, out updatedata);
                            break;
                        case "PrevImportedNetLiq":
                            b = TryCreateUpdateData(TopicID, account.PrevImportedNetLiq, out updatedata);
                            break;
                        case "PrevImportedNetLiqDate":
                            b = TryCreateUpdateData(TopicID, account.PrevImportedNetLiqDate, out updatedata);
                            break;
                        case "NetEquitySettle":
                            b = TryCreateUpdateData(TopicID, account.NetEquitySettle, out updatedata);
                            break;
                        case "NetEquityMidPoint":
                            b = TryCreateUpdateData(TopicID, account.NetEquityMidPoint, out updatedata);
                            break;
                        case "NetEquityTheo":
                            b = TryCreateUpdateData(TopicID, account.NetEquityTheo, out updatedata);
                            break;
                        case "UPLPrevDayHeldSettleSettle":
                            b = TryCreateUpdateData(TopicID, account.UPLPrevDayHeldSettleSettle, out updatedata);
                            break;
                        case "UPLCurDayHeldSettle":
                            b = TryCreateUpdateData(TopicID, account.UPLCurDayHeldSettle, out updatedata);
                            break;
                        case "UPLTotalSettle":
                            b = TryCreateUpdateData(TopicID, account.UPLTotalSettle, out updatedata);
                            break;
                        case "UPLPrevDayMidPrice":
                            b = TryCreateUpdateData(TopicID, account.UPLPrevDayMidPrice, out updatedata);
                            break;
                        case "UPLCurDayMidPrice":
                            b = TryCreateUpdateData(TopicID, account.UPLCurDayMidPrice, out updatedata);
                            break;
                        case "UPLTotalMidPrice":
                            b = TryCreateUpdateData(TopicID, account.UPLTotalMidPrice, out updatedata);
                            break;
                        case "UPLPrevDayTheo":
                            b = TryCreateUpdateData(TopicID, account.UPLPrevDayTheo, out updatedata);
                            break;
                        case "UPLCurDayTheo":
                            b = TryCreateUpdateData(TopicID, account.UPLCurDayTheo, out updatedata);
                            break;
                        case "UPLTotalTheo":
                            b = TryCreateUpdateData(TopicID, account.UPLTotalTheo, out updatedata);
                            break;
                        case "Notification":
                            b = TryCreateUpdateData(TopicID, account.LastNotification, out updatedata);
                            break;
                        case "NotificationIsImportant":
                            b = TryCreateUpdateData(TopicID, account.LastImportant, out updatedata);
                            break;
                    }
                }
            }
            return b;
        }
    }
}
