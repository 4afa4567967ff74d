/*
 * Pins down the helper rules the writers and parts depend on: rectangle normalizing and union,
 * patching an earlier placeholder, string encoding, the reversible cipher and the NoColor bit.
 */
using System.IO;
using Xunit;

namespace EXCreatePackage.Tests
{
    /// <summary>
    /// The rules that writing packages and drawing parts rest on.
    /// </summary>
    public class RulesTest
    {
        [Fact]
        public void RectanglesNormalizeAndUnite()
        {
            // Both pairs are reversed, so normalizing swaps Left with Right and Top with Bottom.
            CRect rect = new CRect(10, 20, 0, 5);
            rect.NormalizeRect();
            Assert.Equal(new[] { 0, 5, 10, 20 }, new[] { rect.Left, rect.Top, rect.Right, rect.Bottom });
            Assert.Equal(10, rect.Width());

            // Rectangles of no size, such as points, still widen the union.
            CRect union = new CRect();
            // The union takes the least and greatest value on each axis: x from -2 and 3, y from 3
            // and 8.
            union.UnionRect(new CRect(3, 3, 3, 3), new CRect(-2, 8, -2, 8));
            Assert.Equal(new[] { -2, 3, 3, 8 }, new[] { union.Left, union.Top, union.Right, union.Bottom });
        }

        [Fact]
        public void OverwritePatchesAndReturns()
        {
            using (MemoryStream stream = new MemoryStream())
            using (BinaryWriter writer = new BinaryWriter(stream))
            {
                writer.Write(0);
                writer.Write((byte)7);
                // BinaryWriter is little-endian, so 0x01020304 lands as 4, 3, 2, 1 over the zero
                // Int32. The position then returns to 5, after the byte 7.
                IOUtils.Overwrite(writer, 0, 0x01020304);
                Assert.Equal(5, stream.Position);
                Assert.Equal(new byte[] { 4, 3, 2, 1, 7 }, stream.ToArray());
            }
        }

        [Fact]
        public void StringsAreUtf16WithATerminatorAndTheCipherReverses()
        {
            Assert.Equal(new byte[] { 0x41, 0, 0x42, 0, 0, 0 }, IOUtils.StrToBytes("AB"));
            // An empty string still gets its two-byte terminator.
            Assert.Equal(new byte[] { 0, 0 }, IOUtils.StrToBytes(""));

            byte[] plain = { 1, 2, 3, 4, 5, 6 };
            byte[] ciphered = new byte[6];
            byte[] back = new byte[6];
            IOUtils.Cipher(plain, ciphered, 6, 12345);
            // XOR with the same key stream twice cancels out, which restores the plain bytes.
            IOUtils.Cipher(ciphered, back, 6, 12345);
            Assert.NotEqual(plain, ciphered);
            Assert.Equal(plain, back);
        }

        [Fact]
        public void NoColorIsTransparent()
        {
            CAGPColor none = new CAGPColor(0x4000000);
            CAGPColor red = new CAGPColor(0x0000FF);
            Assert.True(none.IsTransparent());
            // NoColor maps to Color.Transparent, whose alpha is 0.
            Assert.Equal(0, none.GetDisplayColor().A);
            Assert.False(red.IsTransparent());
            // The low byte is red in 0x00BBGGRR, so 0x0000FF shows as pure red and its COLORREF
            // stays 0xFF.
            Assert.Equal(System.Drawing.Color.FromArgb(255, 0, 0).ToArgb(), red.GetDisplayColor().ToArgb());
            Assert.Equal(0x0000FF, red.GetDisplayColorRGB());
        }
    }
}
