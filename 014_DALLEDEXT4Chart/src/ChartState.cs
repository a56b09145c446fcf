/*
 * Chart display states, plus the delegate signature for handlers of chart state change events.
 */
namespace DALLEDEX.T4Chart
{
    public enum ChartState
    {
        NoData, 
        NoPermission,
        DisplayingData,
        LoadingData
    }

    public delegate void ChartStateChangedEventHandler(object sender, ChartStateChangedEventArgs e);
}
