/*
 * Renders output through PaintEventArgs and reports its pixel size.
 */
namespace DALLEDEX.T4Chart.Printing
{
    using System.Drawing;
using System.Windows.Forms;

    interface IOutputRenderer
    {
        void RenderToDevice(PaintEventArgs p);
        Size RenderSize { get;}
    }
}
