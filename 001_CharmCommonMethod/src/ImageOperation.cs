namespace CharmCommonMethod
{
    /// <summary>
    /// Summary description for image operation.
    /// </summary>
    public class ImageOperation
    {
        /// <summary>
        /// Initializes a new instance of the ImageOperation class.
        /// </summary>
        /// <param name="image">The Image. </param>
        public ImageOperation(System.Drawing.Image image)
        {
            this.image = image;
        }

        private System.Drawing.Image image;
        /// <summary>
        /// Gets the image.
        /// </summary>
        /// <value>The Image.</value>
        public System.Drawing.Image Image
        {
            get { return this.image; }
        }

        /// <summary>
        /// Gets part of image.
        /// </summary>
        /// <param name="sourceImg">Sourceimg. </param>
        /// <param name="width">The width (pixels). </param>
        /// <param name="height">The height (pixels)</param>
        /// <param name="offsetX">The OffsetX (pixels)</param>
        /// <param name="offsetY">The OffsetY (pixels). </param>
        /// <returns></returns>
        public static System.Drawing.Bitmap GetPartOfImage(System.Drawing.Image sourceImg, int width, int height, int offsetX, int offsetY)
        {
            System.Drawing.Bitmap partImg = new System.Drawing.Bitmap(width, height);
            using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(partImg))
            {
                System.Drawing.Rectangle destRect = new System.Drawing.Rectangle(0, 0, width, height);
                System.Drawing.Rectangle srcRect = new System.Drawing.Rectangle(offsetX, offsetY, width, height);
                g.DrawImage(sourceImg, destRect, srcRect, System.Drawing.GraphicsUnit.Pixel);
            }
            return partImg;
        }

        /// <summary>
        /// Calculates the image average color.
        /// </summary>
        /// <param name="imgSource">The Source image. </param>
        /// <param name="step"> The step.</param>
        /// <returns></returns>
        public static System.Drawing.Color CalImageAverageColor(System.Drawing.Bitmap imgSource, int step)
        {
            int width = imgSource.Width;
            int height = imgSource.Height;
            long r = 0;
            long g = 0;
            long b = 0;
            long alpha = 0;
            int num = 0;
            System.Drawing.Color pix = System.Drawing.Color.Empty;

            for (int x = 0; x < width; x += step)
            {
                for (int y = 0; y < height; y += step)
                {
                    pix = imgSource.GetPixel(x, y);
                    r += pix.R;
                    g += pix.G;
                    b += pix.B;
                    alpha += pix.A;
                    num++;
                }
            }

            r /= num;
            g /= num;
            b /= num;
            alpha /= num;
            pix = System.Drawing.Color.FromArgb((int)alpha, (int)r, (int)g, (int)b);
            return pix;
        }
    }
}
