/*
 * Reads field values indirectly, by integer index or by string name.
 */
namespace DALLEDEX.T4Chart.DataProvider.Specialized {
    interface IIndirectFieldDataSource {
        object GetFieldValue(int index);
        object GetFieldValue(string name);
    }

}
