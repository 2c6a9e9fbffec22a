/*
 * Holds System.Drawing images in a plain generic list, adding no behavior of its own.
 */
using System.Collections.Generic;
using System.Drawing;

namespace MyReport
{
    class PageImageList : List<Image>
    {
        public PageImageList() : base()
        {
        }
    }
}
