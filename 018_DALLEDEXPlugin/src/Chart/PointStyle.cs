namespace DALLEDEX.Plugin.Chart
{
    /// <summary>
    /// Describes different point styles used in plotting.
    /// </summary>
    public enum PointStyle
    {
        /// <summary>
        /// A solid circle.
        /// </summary>
        Circle,

        /// <summary>
        /// An open circle.
        /// </summary>
        OpenCircle,

        /// <summary>
        /// A solid square.
        /// </summary>
        Square,

        /// <summary>
        /// An open square.
        /// </summary>
        OpenSquare,
        
        /// <summary>
        /// A solid triangle.
        /// </summary>
        Triangle,

        /// <summary>
        /// An open triangle.
        /// </summary>
        OpenTriangle,
        
        /// <summary>
        /// A solid up arrow.
        /// </summary>
        UpArrow,
        
        /// <summary>
        /// A solid down arrow.
        /// </summary>
        DownArrow,
        
        /// <summary>
        /// A solid left arrow.
        /// </summary>
        LeftArrow,
        
        /// <summary>
        /// A solid right arrow.
        /// </summary>
        RightArrow,
    }
}
