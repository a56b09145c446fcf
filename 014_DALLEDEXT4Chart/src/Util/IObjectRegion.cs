/*
 * Hit-test regions in three forms: an untyped item, a typed value, or a typed value with a typed
 * tag.
 */
namespace DALLEDEX.T4Chart.Util
{
    interface IObjectRegion
    {
        bool HitTest(int x, int y);
        object Item { get; }
    }

    interface IObjectRegion<T>
    {
        bool HitTest(int x, int y);
        T   Value { get; }
    }

    interface IObjectRegion<T, R>
    {
        bool HitTest(int x, int y);
        T   Value { get; }
        R   Tag { get; }
    }
}
