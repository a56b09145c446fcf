/*
 * A layout element whose width and height sizing modes control how it is resolved into a bounding
 * rectangle.
 */
namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Layout
{
    using System.Drawing;

    interface ILayoutItem
    {
        SizeType HSizeType { get; }
        SizeType WSizeType { get; }
        bool IsResolved { get; }
        /// <summary>
        /// Resolve takes an Extent, GetExtent returns one, and IsResolved reports whether
        /// resolution has happened.
        /// </summary>
        void Resolve(Extent e);
        Extent GetExtent();
        RectangleF BoundingRect { get; set; }
    }
}
