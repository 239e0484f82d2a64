/*
 * Defines a converter class that holds one private GDI+ bitmap field.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;


namespace dllConvert
{
    public class Converter
    {
        private System.Drawing.Bitmap m_pImage;
        /// <summary>
        /// The constructor assigns nothing, so the bitmap field stays null after construction.
        /// </summary>
        public Converter()
        {
        }

        
    }
}
