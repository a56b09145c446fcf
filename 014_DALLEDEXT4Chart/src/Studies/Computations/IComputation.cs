/*
 * A data provider that can also recompute or update its data.
 */
namespace DALLEDEX.T4Chart.Studies.Computations
{
using DALLEDEX.T4Chart.DataProvider;

    interface IComputation : IDataProvider {
        void ReCompute();
        void Update();
    }

}
