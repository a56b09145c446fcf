namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Selects whether DOM quotes are painted via an in-memory buffer or straight to the screen.
    /// </summary>
    enum DisplayBufferMode
    {
        /// <summary>
        /// Double pass is used during repaint which is buffered in memory using a smart invalidation using DepthRowChange structure
        /// </summary>
        DoubleBuffered,
        /// <summary>
        /// DOM quotes are painted directly to the output graphics
        /// </summary>
        UnBuffered
    }
}
