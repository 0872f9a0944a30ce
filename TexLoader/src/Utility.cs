/*
 * Reads an image file into a byte array holding red, green, blue and alpha values for each pixel.
 */
using System.Drawing;
using System.IO;

namespace TexLoader
{
    public class Utility
    {
        public static byte[,,] loadTexture(string fName)
        {
            // A missing file gives null rather than an exception, so callers must check the
            // result.
            if (!File.Exists(fName))
                return null;
            
            Bitmap b = new Bitmap(fName);
            int height = b.Height;
            int width = b.Width;

            // Indexed as row, column, channel, so an image 4 pixels wide and 2 tall gives a 2 by 4
            // by 4 array.
            byte[,,] n = new byte[height, width, 4];

            for (int y = 0; y < height; y++)
            {
                for (int x = 0; x < width; x++)
                {
                    Color color = b.GetPixel(x, y);
                    n[y, x, 0] = color.R;
                    n[y, x, 1] = color.G;
                    n[y, x, 2] = color.B;
                    n[y, x, 3] = color.A;
                }
            }

            b.Dispose();
            return n;
        }
    }
}
