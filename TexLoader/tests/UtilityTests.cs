/*
 * Saves a small PNG with known pixels, loads it through loadTexture and checks the array's shape
 * and channel bytes; a second test checks that an absent path gives null.
 */
using System.Drawing;
using System.IO;
using TexLoader;
using Xunit;

namespace TexLoader.Tests
{
    public class UtilityTests
    {
        [Fact]
        public void loadTextureGivesRowColumnRgbaBytes()
        {
            string fName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".png");
            using (Bitmap b = new Bitmap(3, 2))
            {
                b.SetPixel(0, 0, Color.FromArgb(255, 10, 20, 30));
                // SetPixel takes x then y, so pixel (2,1) is read back as n[1,2,...], the
                // bottom-right cell.
                b.SetPixel(2, 1, Color.FromArgb(128, 200, 100, 50));
                b.Save(fName, System.Drawing.Imaging.ImageFormat.Png);
            }
            try
            {
                byte[,,] n = Utility.loadTexture(fName);

                // A 3-wide, 2-high image gives lengths 2, 3 and 4.
                Assert.Equal(new[] { 2, 3, 4 }, new[] { n.GetLength(0), n.GetLength(1), n.GetLength(2) });
                Assert.Equal(new byte[] { 10, 20, 30, 255 }, new[] { n[0, 0, 0], n[0, 0, 1], n[0, 0, 2], n[0, 0, 3] });
                Assert.Equal(new byte[] { 200, 100, 50, 128 }, new[] { n[1, 2, 0], n[1, 2, 1], n[1, 2, 2], n[1, 2, 3] });
            }
            finally
            {
                // Deletes the temporary file even when an assertion fails.
                File.Delete(fName);
            }
        }

        [Fact]
        public void loadTextureGivesNullForAMissingFile()
        {
            // No file is created at this random path, so the call takes the missing-file branch.
            Assert.Null(Utility.loadTexture(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())));
        }
    }
}
