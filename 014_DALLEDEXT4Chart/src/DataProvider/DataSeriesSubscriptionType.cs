/*
 * Two-state subscription status that IDataSource.GetSubscriptionState reports.
 */
namespace DALLEDEX.T4Chart.DataProvider
{
    enum DataSeriesSubscriptionType {
        Subscribed,
        Unsubscribed
    }
}
