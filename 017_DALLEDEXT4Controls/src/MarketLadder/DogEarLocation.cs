namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Location of the DogEar
    /// </summary>
    public enum DogEarLocation
    {
        /// <summary>
        /// DogEar located top left
        /// </summary>
        TopLeft,
        /// <summary>
        /// DogEar located top right
        /// </summary>
        TopRight,
        /// <summary>
        /// DogEar located bottom left
        /// </summary>
        BottomLeft,
        /// <summary>
        /// DogEar located bottom right
        /// </summary>
        BottomRight,
        /// <summary>
        /// No dog ear; Top and Bottom are the strategy ladder's marks above and below the price row (top and bottom right)
        /// </summary>
        None = -1, Top = TopRight, Bottom = BottomRight
    }
}
