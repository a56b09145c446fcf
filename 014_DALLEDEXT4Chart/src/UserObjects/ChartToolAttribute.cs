using System;
using System.Reflection;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// Specifies the types of panels that a user object can be rendered on,
    /// and how its anchor points are snapped.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, Inherited = true, AllowMultiple = false)]
    class ChartToolAttribute : Attribute
    {
        private PanelType mPanelType = PanelType.Any;
        private SnapToBar mSnapToBar = SnapToBar.None;
        private SnapToScale mSnapToScale = SnapToScale.Both;

        /// <summary>
        /// Instantiates a new <see cref="ChartToolAttribute"/> instance with the
        /// default panel type and snapping settings.
        /// </summary>
        public ChartToolAttribute()
        {
        }

        /// <summary>
        /// The type of panel this chart tool is allowed to be shown on.
        /// </summary>
        public PanelType PanelType { get { return this.mPanelType; } set { this.mPanelType = value; } }

        /// <summary>
        /// Whether anchor points are to be snapped to the open/high/low/close
        /// points on the chart when drawn on a bar that it is over.
        /// </summary>
        public SnapToBar SnapToBar { get { return this.mSnapToBar; } set { this.mSnapToBar = value; } }

        /// <summary>
        /// Whether anchor points are to be snapped to the ticks on the value scale.
        /// </summary>
        public SnapToScale SnapToScale { get { return this.mSnapToScale; } set { this.mSnapToScale = value; } }

        /// <summary>
        /// This static method returns all of the user object metadata associated
        /// to the specified chart tool.
        /// </summary>
        public static ChartToolAttribute GetToolAttribute(ChartTool tool)
        {
            Type type = typeof(ChartTool);
            // Enum names map to fields of the same name, so the attribute is looked up on the enum
            // member matching the tool.
            FieldInfo field = type.GetField(tool.ToString());

            object[] result = field.GetCustomAttributes(typeof(ChartToolAttribute), false);
            if (result.Length == 1)
            {
                ChartToolAttribute attr = result[0] as ChartToolAttribute;
                if (attr != null)
                    return attr;
            }

            // A tool without the attribute falls back to the defaults: any panel, no bar snap, and
            // snapping to both scales.
            return new ChartToolAttribute();
        }
    }
}
