using System.Drawing;
using CharmCommonMethod;
using Xunit;

public class ImageOperationTests
{
    [Fact]
    public void CutsAPartAndAveragesItsColour()
    {
        // Left half red, right half blue.
        var source = new Bitmap(8, 4);
        for (int x = 0; x < 8; x++)
            for (int y = 0; y < 4; y++)
                source.SetPixel(x, y, x < 4 ? Color.FromArgb(255, 200, 0, 0) : Color.FromArgb(255, 0, 0, 100));

        Bitmap part = ImageOperation.GetPartOfImage(source, 2, 2, 5, 1);
        Assert.Equal(new Size(2, 2), part.Size);
        Assert.Equal(Color.FromArgb(255, 0, 0, 100).ToArgb(), part.GetPixel(0, 0).ToArgb());
        Assert.Equal(Color.FromArgb(255, 0, 0, 100).ToArgb(), part.GetPixel(1, 1).ToArgb());

        // Step 3 samples columns 0, 3 and 6: two red, one blue.
        Assert.Equal(Color.FromArgb(255, 133, 0, 33).ToArgb(), ImageOperation.CalImageAverageColor(source, 3).ToArgb());

        // A photo of about 8.5 megapixels, each step one: its sums pass int's range.
        var photo = new Bitmap(2920, 2920);
        using (var g = Graphics.FromImage(photo))
            g.Clear(Color.White);
        Assert.Equal(Color.White.ToArgb(), ImageOperation.CalImageAverageColor(photo, 1).ToArgb());
    }
}
