/*
 * Drawing object handle that can hit test, paint itself and report its Id.
 */
namespace DALLEDEX.T4Chart.UserObjects
{
    using System.Drawing;

    interface IObjectHandle
    {
        bool HitTest(int x, int y);
        void PaintHandle(Graphics g, ObjectState state);
        object Id();
    }
}
