/*
 * Summary values shown in general number format or as prices.
 */
namespace DALLEDEX.T4Chart
{
    enum SummaryPriceFormat
    {
        General,
        Price
    }
}
