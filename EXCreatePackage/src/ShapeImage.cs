/*
 * Draws a bitmap scaled into a rectangle and serializes it as a plugin record. The image is loaded
 * into a 24-bit RGB copy when the part is created or the file is changed. Write converts every
 * pixel to 16-bit 5-6-5 color. It then emits a plugin header, an image tag carrying the pixels, a
 * metadata record and an object header holding the placement rectangle. Each length field counts
 * its record's own marker and length bytes.
 */
using System;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace EXCreatePackage {
    namespace Parts {
        public class ShapeImage : AbstractParts {
            private CRect m_imageR;
            private Bitmap m_Image;
            public ShapeImage(int x1, int y1, int x2, int y2, string image_file_name) {
                m_imageR = new CRect(x1, y1, x2, y2);
                SetImageFile(image_file_name);
            }
            /// <summary>
            /// The new bitmap is created with Format24bppRgb and the file is drawn into it, so the
            /// stored image always has that pixel format and no alpha channel. Disposing the loaded
            /// file bitmap afterwards releases the file, which GDI+ keeps open for a bitmap created
            /// from a path.
            /// </summary>
            public void SetImageFile(string image_file_name) {
                if (m_Image != null) {
                    m_Image.Dispose();
                }
                Bitmap noalpha = new Bitmap(image_file_name);
                m_Image = new Bitmap(noalpha.Width, noalpha.Height, PixelFormat.Format24bppRgb);
                using (Graphics g = Graphics.FromImage(m_Image)) {
                    g.DrawImage(noalpha, 0, 0);
                    g.Dispose();
                }
                noalpha.Dispose();
            }
            public void SetPosition(int x1, int y1, int x2, int y2) {
                m_imageR.Left = x1;
                m_imageR.Top = y1;
                m_imageR.Right = x2;
                m_imageR.Bottom = y2;
                m_imageR.NormalizeRect();
            }
            public void GetPosition(ref int x1, ref int y1, ref int x2, ref int y2) {
                x1 = m_imageR.Left;
                y1 = m_imageR.Top;
                x2 = m_imageR.Right;
                y2 = m_imageR.Bottom;
            }
            public override void Write(BinaryWriter writer) {
                int magic = 30000;
                byte[] meta = IOUtils.StrToBytes("");
                // One 16-bit value per pixel, stored row by row, with index x + y * Width.
                UInt16[] fimage = new UInt16[m_Image.Width * m_Image.Height];
                if (m_Image.PixelFormat == PixelFormat.Format24bppRgb) {
                    // Rows are addressed by Stride, not Width * 3, because each GDI+ row can carry
                    // padding bytes. Within a row, each pixel is 3 bytes in blue, green, red
                    // order.
                    BitmapData bitmapData = m_Image.LockBits(new Rectangle(0, 0, m_Image.Width, m_Image.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
                    int length = bitmapData.Stride * m_Image.Height;
                    byte[] bytes = new byte[length];
                    Marshal.Copy(bitmapData.Scan0, bytes, 0, length);

                    for (int yy = 0; yy < m_Image.Height; yy++) {
                        // 1ラインの長さ
                        uint linelength = (uint)bitmapData.Stride;
                        uint line_head_addr = (uint)(yy * linelength);
                        for (int xx = 0; xx < m_Image.Width; xx++) {
                            uint addr = line_head_addr + (uint)xx * (3);
                            byte blue = bytes[addr + 0];
                            byte green = bytes[addr + 1];
                            byte red = bytes[addr + 2];
                            blue = (byte)((blue >> 3) & 0x1F);//青色を11111
                            green = (byte)((green >> 2) & 0x3F);//緑を111111;
                            red = (byte)((red >> 3) & 0x1F);//赤を11111
                            // Blue keeps its top 5 bits, green its top 6 and red its top 5. For
                            // example, R=255, G=128, B=64 gives 31, 32 and 8, which pack to 8 |
                            // 1024 | 63488 = 0xFC08.
                            UInt16 color = (UInt16)(blue | (green << 5) | (red << 11));
                            fimage[xx + yy * m_Image.Width] = color;
                        }
                    }
                    m_Image.UnlockBits(bitmapData);
                } else {
                    for (int yy = 0; yy < m_Image.Height; yy++) {
                        for (int xx = 0; xx < m_Image.Width; xx++) {
                            Color color = m_Image.GetPixel(xx, yy);
                            int red = color.R;
                            int green = color.G;
                            int blue = color.B;
                            blue = ((blue >> 3) & 0x1F);//青色を11111
                            green = ((green >> 2) & 0x3F);//緑を111111;
                            red = ((red >> 3) & 0x1F);//赤を11111
                            UInt16 color16bit = (UInt16)(blue | (green << 5) | (red << 11));
                            fimage[xx + yy * m_Image.Width] = color16bit;
                        }
                    }
                }
                // プラグインヘッダ
                writer.Write((byte)27);
                writer.Write((byte)101);
                // This length covers the 14-byte plugin header, the tag (60 + 2 per pixel) and the
                // metadata record (18 + meta.Length), which is 92 + 2n + meta.Length in total. The
                // object header is not included.
                writer.Write((Int32)(74 + fimage.Length * 2 + 18 + meta.Length));//データ長
                writer.Write((byte)127);
                writer.Write((byte)73);
                writer.Write((UInt16)1);   // bitmap version
                writer.Write(magic);     // magic

                // タグ
                writer.Write((byte)27);
                writer.Write((byte)73);
                // 60 counts the tag's marker and length bytes plus its fixed fields and trailing
                // zero int. For a 10x10 image this is 260.
                writer.Write((Int32)(60 + fimage.Length * 2));//データ長
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((Int16)0);
                writer.Write((Int16)0);
                writer.Write((byte)0);
                writer.Write((byte)0);
                writer.Write(unchecked((int)0x00010000));
                writer.Write((Int16)m_Image.Width);
                writer.Write((Int16)m_Image.Height);
                writer.Write((Int16)0);
                writer.Write((Int16)0);
                writer.Write((Int16)(m_Image.Width - 1));
                writer.Write((Int16)(m_Image.Height - 1));
                for (int i = 0; i < fimage.Length; i++) {
                    writer.Write(fimage[i]);
                }
                writer.Write((int)0);

                // プラグインメタデータ
                writer.Write((byte)27);
                writer.Write((byte)101);
                // As in the other records, 18 is the record's fixed size, including its own marker
                // and length bytes, with the metadata bytes added.
                writer.Write((Int32)(18 + meta.Length));//データ長
                writer.Write((byte)127);
                writer.Write((byte)73);
                writer.Write((UInt16)meta.Length);
                writer.Write(meta);
                writer.Write(IOUtils.DateToInt(DateTime.Now));
                writer.Write((Int16)2);
                writer.Write((byte)0);
                writer.Write((byte)7);

                // オブジェクトヘッダ
                writer.Write((byte)27);
                writer.Write((byte)37);
                // 56 is the complete size of this object header, including its marker and length
                // bytes.
                writer.Write((int)(56));//データ長
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write((int)0);
                writer.Write(unchecked(0x03000000));
                writer.Write((Int16)0);
                writer.Write((Int16)0);
                writer.Write(unchecked((Int16)0x0a00));
                // The same magic value appears as 32 bits in the plugin header and as 16 bits
                // here. 30000 fits in an Int16.
                writer.Write((Int16)magic);
                // The coordinates are truncated to 16 bits, so values outside -32768 to 32767
                // wrap.
                writer.Write((Int16)(m_imageR.Left));
                writer.Write((Int16)(m_imageR.Top));
                writer.Write((Int16)(m_imageR.Right));
                writer.Write((Int16)(m_imageR.Bottom));
                writer.Write((Int16)0);
                writer.Write((int)0);//PAD
            }
            public override void Draw(Graphics g) {
                Rectangle rect = new Rectangle(m_imageR.Left, m_imageR.Top, m_imageR.Width(), m_imageR.Height());
                g.DrawImage(m_Image, rect);
            }

            public override CRect GetBoundRect() {
                return m_imageR;
            }
            public override UInt16 PluginID {
                get {
                    return 0xC009;
                }
            }
        }
    }
}
