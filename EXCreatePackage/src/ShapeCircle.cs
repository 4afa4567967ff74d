/*
 * Writes and draws an ellipse part held as two corner points. Write sizes the inherited
 * graphic_top_data header to cover the whole record, writes that header, then writes the four
 * Int16 corners and a zero Int32 pad. Draw and GetBoundRect both work from the same corners.
 */
using System;
using System.IO;
using System.Drawing;

namespace EXCreatePackage {
    namespace Parts {
        /// <summary>
        /// Circle or ellipse inside the rectangle (x1, y1)-(x2, y2). Coordinates are held as Int16,
        /// their width in the written record.
        /// </summary>
        public class ShapeCircle : AbstractParts {
            protected Int16 m_x1;
            protected Int16 m_y1;
            protected Int16 m_x2;
            protected Int16 m_y2;
            public ShapeCircle(int x1, int y1, int x2, int y2) {
                // The casts to Int16 keep only the low 16 bits in an unchecked context, so a
                // coordinate such as 40000 is stored as -25536.
                m_x1 = (Int16)x1;
                m_y1 = (Int16)y1;
                m_x2 = (Int16)x2;
                m_y2 = (Int16)y2;
                graphic_top_data.object_type = GRAPHIC_OBJ_TYPE.GRAPHIC_TYPE_OVAL;
            }
            /// <summary>
            /// data_size is the header plus 4×2 (coordinates) + 4 (pad).
            /// </summary>
            public override void Write(BinaryWriter writer) {
                ////サイズ計算
                graphic_top_data.data_size = 0;
                // The size is reset first so a second Write does not add onto the size from the
                // first. With the 28-byte header the record is 28 + 8 + 4 = 40 bytes.
                graphic_top_data.data_size += graphic_top_data.GetDataSize();
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 4;//PAD

                // The header goes out only after data_size is final, because the header carries
                // that size.
                graphic_top_data.Write(writer);

                //座標
                writer.Write(m_x1);
                writer.Write(m_y1);
                writer.Write(m_x2);
                writer.Write(m_y2);

                writer.Write((Int32)0);//PAD
            }
            public override void Draw(Graphics g) {
                // The corners may be given in any order, and normalizing keeps Width and Height
                // non-negative for FillEllipse and DrawEllipse.
                CRect rect = GetBoundRect();
                rect.NormalizeRect();
                // The fill is skipped when the fill foreground is NoColor. A NoColor background
                // only makes the pattern's background pixels transparent.
                if (!graphic_top_data.fillColor.fg.IsTransparent()) {
                    Color fg = graphic_top_data.fillColor.fg.GetDisplayColor();
                    Color bg = graphic_top_data.fillColor.bg.GetDisplayColor();
                    g.FillEllipse(graphic_top_data.fillPattern.GetBrush(fg, bg), rect.Left, rect.Top, rect.Width(), rect.Height());
                }
                // The outline comes after the fill so it stays on top, and it is drawn only when
                // the line foreground has a colour.
                if (!graphic_top_data.lineColor.fg.IsTransparent()) {
                    Pen pen = graphic_top_data.agpLineType.GetLinePattern(graphic_top_data.lineColor.fg.GetDisplayColor());
                    g.DrawEllipse(pen, rect.Left, rect.Top, rect.Width(), rect.Height());
                }
            }
            public override CRect GetBoundRect() {
                return new CRect(m_x1, m_y1, m_x2, m_y2);
            }
            public override UInt16 PluginID {
                get {
                    return 0xC006;
                }
            }
        }
    }
}
