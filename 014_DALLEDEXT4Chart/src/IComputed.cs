/*
 * Implemented by types that rebuild their values when Recompute is called.
 */
namespace DALLEDEX.T4Chart
{
    interface IComputed
    {
        void Recompute();
    }
}
