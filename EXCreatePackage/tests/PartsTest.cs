/*
 * Checks each part's byte layout through Written, which captures one part's Write output in
 * memory. Every record carries its length as a UInt32 at offset 2, and text and image parts add
 * framed blocks after that record. Parts with nothing to draw drop out of groups, and
 * PackageItem.CreateImage renders parts with colours read as 0x00BBGGRR.
 */
using System;
using System.Drawing;
using System.IO;
using EXCreatePackage.Parts;
using Xunit;

namespace EXCreatePackage.Tests
{
    /// <summary>
    /// Each part's record, the parts left out, and the preview image.
    /// </summary>
    public class PartsTest
    {
        static byte[] Written(AbstractParts part)
        {
            using (MemoryStream stream = new MemoryStream())
            using (BinaryWriter writer = new BinaryWriter(stream))
            {
                part.Write(writer);
                return stream.ToArray();
            }
        }

        [Fact]
        public void EachRecordLengthAgreesWithTheBytesWritten()
        {
            // Both constructor points are (0,0), so after (10,0) is added the line holds three
            // points, one of them a repeat.
            ShapeLine line = new ShapeLine(0, 0, 0, 0);
            line.AddPosition(10, 0);
            ShapePolygon polygon = new ShapePolygon(0, 0, 10, 0, 10, 10);
            polygon.AddPosition(0, 10);
            AbstractParts[] parts = { line, new ShapeRect(0, 0, 10, 10), polygon, new ShapeCircle(0, 0, 10, 20) };
            foreach (AbstractParts part in parts)
            {
                byte[] bytes = Written(part);
                // Offset 2 follows the 0x1B and 101 bytes, where data_size sits. The circle gives
                // 40 and the four-point polygon 28 + 8 + 16 = 52.
                Assert.Equal(bytes.Length, (int)BitConverter.ToUInt32(bytes, 2));
            }
            // The repeated first point of the line is written once.
            Assert.Equal(2, BitConverter.ToInt16(Written(line), 34));

            // Text: the record, then the 100-byte LOGFONT block.
            byte[] text = Written(new ShapeText(5, 5, "AB\rCD", "DejaVu Sans", 16, 1033));
            Assert.Equal(text.Length, (int)BitConverter.ToUInt32(text, 2) + 100);
            // Offset 2 of the trailing block holds that block's own length, 100.
            Assert.Equal(100, BitConverter.ToInt32(text, text.Length - 100 + 2));

            // Image: the plugin header spans the tag and metadata blocks; the object header follows.
            string file = Path.GetTempFileName();
            new Bitmap(3, 2).Save(file);
            byte[] image = Written(new ShapeImage(0, 0, 30, 20, file));
            // all is the record length from offset 2.
            int all = BitConverter.ToInt32(image, 2);
            // tag is the length at offset 16; a 3 × 2 bitmap is expected to give 60 + 12 = 72.
            int tag = BitConverter.ToInt32(image, 16);
            Assert.Equal(60 + 3 * 2 * 2, tag);
            // The block after 14 + tag bytes holds its length at its own offset 2, and adding that
            // length must land exactly on all. The object header after all then reaches the end of
            // the bytes.
            Assert.Equal(all, 14 + tag + BitConverter.ToInt32(image, 14 + tag + 2));
            Assert.Equal(image.Length, all + BitConverter.ToInt32(image, all + 2));
        }

        [Fact]
        public void PartsThatDrawNothingAreLeftOut()
        {
            ShapeLine hidden = new ShapeLine(0, 0, 10, 10);
            // 0x4000000 is CAGPColor.NoColor, so this line has no colour to draw.
            hidden.SetFgColor(0x4000000);
            ShapeRect empty = new ShapeRect(0, 0, 10, 10);
            empty.SetFgColor(0x4000000);
            ShapeRect filled = new ShapeRect(0, 0, 10, 10);
            filled.SetFgColor(0x4000000);
            // 0x0000FF is red in 0x00BBGGRR, and a fill alone is enough to keep the rectangle.
            filled.SetFillFgColor(0x0000FF);
            Assert.False(hidden.IsAvailableObject());
            Assert.False(empty.IsAvailableObject());
            Assert.True(filled.IsAvailableObject());
            // Text made only of carriage returns has nothing visible, so it drops out.
            Assert.False(new ShapeText(0, 0, "\r\r", "DejaVu Sans", 16, 1033).IsAvailableObject());

            ShapeGroup group = new ShapeGroup();
            group.AddObject(hidden);
            group.AddObject(filled);
            byte[] bytes = Written(group);
            // One plugin row (id, size) after the group header and the table's own header.
            int table = BitConverter.ToInt32(bytes, 18);
            // The table is its 8-byte header plus one 6-byte row, because the hidden line is left
            // out. The row is a UInt16 plugin id at offset 24 and an Int32 size at offset 26.
            Assert.Equal(8 + 6, table);
            Assert.Equal(filled.PluginID, BitConverter.ToUInt16(bytes, 24));
            Assert.Equal(Written(filled).Length, BitConverter.ToInt32(bytes, 26));
            // The last term adds one pad byte when the table and the part together have an odd
            // length.
            Assert.Equal(bytes.Length, 16 + table + Written(filled).Length + 10 + (table + Written(filled).Length) % 2);

            ShapeGroup emptyGroup = new ShapeGroup();
            emptyGroup.AddObject(hidden);
            // A group whose only member is left out is itself not available.
            Assert.False(emptyGroup.IsAvailableObject());
        }

        [Fact]
        public void CreateImageDrawsTheParts()
        {
            PackageItem item = new PackageItem();
            ShapeRect solid = new ShapeRect(0, 0, 20, 20);
            solid.SetFillFgColor(0x0000FF);
            ShapeRect pattern = new ShapeRect(40, 0, 60, 20);
            pattern.SetFillFgColor(0x000000);
            pattern.SetFillBgColor(0xFFFFFF);
            pattern.SetFillPattern(6);
            ShapeText text = new ShapeText(0, 40, "Hello", "DejaVu Sans", 20, 1033);
            text.SetFgColor(0xFF0000);
            item.Add(solid);
            item.Add(pattern);
            item.Add(text);

            Bitmap bitmap = (Bitmap)item.CreateImage();

            // The bound starts at (0, 0), less the five-pixel margin.
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), bitmap.GetPixel(15, 15).ToArgb());
            // The second rectangle uses pattern 6 with a black foreground and a white background,
            // and two neighbouring pixels inside it are expected to differ.
            Assert.NotEqual(bitmap.GetPixel(50, 10).ToArgb(), bitmap.GetPixel(51, 10).ToArgb());
            // 0xFF0000 is blue in 0x00BBGGRR, so the text is counted as pure blue pixels below y
            // 45, past the rectangles and the margin.
            int blue = 0;
            for (int y = 45; y < bitmap.Height; y++)
                for (int x = 5; x < bitmap.Width; x++)
                    if (bitmap.GetPixel(x, y).ToArgb() == Color.Blue.ToArgb()) blue++;
            Assert.True(blue > 20);
        }
    }
}
