/*
 * Carries a question to the listeners of a data source about whether it is still subscribed.
 * Subscription starts as Unsubscribed and its setter only accepts Subscribed, so a single handler
 * voting subscribed fixes the answer.
 */
using System;

namespace DALLEDEX.T4Chart.DataProvider
{
    internal class CheckSubscriptionEventArgs : EventArgs
    {
        public readonly IDataSource DataSource;

        /// <summary>
        /// What the asker expects; BarDataProvider drops its series when this is Unsubscribed.
        /// </summary>
        public readonly DataSeriesSubscriptionType ExpectedSubscription;
        private DataSeriesSubscriptionType mSubscriptionType = DataSeriesSubscriptionType.Unsubscribed;

        public CheckSubscriptionEventArgs(IDataSource source, DataSeriesSubscriptionType expectedsubscription)
        {
            DataSource = source;
            ExpectedSubscription = expectedsubscription;
        }

        public DataSeriesSubscriptionType Subscription
        {
            get { return mSubscriptionType; }
            set
            {
                if (value == DataSeriesSubscriptionType.Subscribed)
                    mSubscriptionType = value;
            }
        }
    }
}
