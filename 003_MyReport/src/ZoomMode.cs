namespace MyReport
{
    enum ZoomMode
    {
        ActualSize,    // 1:1 zoom
        FullPage,      // Whole page
        PageWidth,     // Width of page
        TwoPages,      // Two pages
        /// <summary>
        /// Custom takes no preset fit; the zoom level is supplied separately.
        /// </summary>
        Custom
    }
}
