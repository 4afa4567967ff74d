/*
 * Defines a rectangle part that keeps two corners, a corner size and an attribute word, writes
 * them as a fixed-length record after the shared graphic header, and paints itself with GDI+. The
 * constructor sets object type 82, so IsAvailableObject skips this part when both the line and the
 * fill foreground colours are transparent. The round type sits in bits 3–4 of the attribute word
 * and is written out, but Draw ignores it and the corner size. Draw fills first and then outlines,
 * so the outline stays on top of the fill.
 */
using System;
using System.IO;
using System.Drawing;

namespace EXCreatePackage {
    namespace Parts {
        /// <summary>
        /// Rectangle with an optional rounded corner. Coordinates are held as Int16 because that is
        /// their width in the written record, so inputs outside -32768..32767 wrap when cast.
        /// </summary>
        public class ShapeRect : AbstractParts {
            protected Int16 m_x1;
            protected Int16 m_y1;
            protected Int16 m_x2;
            protected Int16 m_y2;
            protected Int16 m_EdgeSize;
            protected uint m_RectAttr;
            public ShapeRect(int x1, int y1, int x2, int y2) {
                m_x1 = (Int16)x1;
                m_y1 = (Int16)y1;
                m_x2 = (Int16)x2;
                m_y2 = (Int16)y2;
                // A default corner size of 8 is written unless SetRoundSize replaces it.
                m_EdgeSize = 8;
                m_RectAttr = 0;
                // Type 82 is one of the types for which IsAvailableObject needs a visible line or
                // fill colour.
                graphic_top_data.object_type = 82;
            }
            /// <summary>
            /// data_size must equal the bytes written after the header: 4 (attribute) + 2 (pad) + 2
            /// (corner size) + 4×2 (coordinates) + 4 (pad) = 20, plus the header's own size. Change
            /// both together.
            /// </summary>
            public override void Write(BinaryWriter writer) {
                ////サイズ計算
                graphic_top_data.data_size = 0;
                // The header's own size is counted first, and data_size must be final before the
                // header is written below.
                graphic_top_data.data_size += graphic_top_data.GetDataSize();
                graphic_top_data.data_size += 4;//属性値サイズ
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;//角丸値
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 4;//PAD

                // The header goes out ahead of the rectangle fields, carrying the data_size just
                // computed.
                graphic_top_data.Write(writer);

                // 属性値
                writer.Write((Int32)m_RectAttr);

                // PAD
                writer.Write((Int16)0);

                //丸める値
                writer.Write(m_EdgeSize);
                //座標
                writer.Write(m_x1);
                writer.Write(m_y1);
                writer.Write(m_x2);
                writer.Write(m_y2);

                // This trailing pad is the last "+= 4" in the size calculation.
                writer.Write((Int32)0);//PAD
            }
            public override void Draw(Graphics g) {
                Int16 x1 = m_x1;
                Int16 y1 = m_y1;
                Int16 x2 = m_x2;
                Int16 y2 = m_y2;
                // Width and height come from raw coordinates and are not normalized, so x2 < x1
                // gives a negative width.
                int width = x2 - x1;
                int height = y2 - y1;
                // The fill uses the pattern brush with the fill colours, so the pattern's gaps
                // show the fill background colour.
                if (!graphic_top_data.fillColor.fg.IsTransparent()) {
                    Color fg = graphic_top_data.fillColor.fg.GetDisplayColor();
                    Color bg = graphic_top_data.fillColor.bg.GetDisplayColor();
                    Brush br = graphic_top_data.fillPattern.GetBrush(fg, bg);
                    g.FillRectangle(br, x1, y1, width, height);
                    br.Dispose();
                }
                if (!graphic_top_data.lineColor.fg.IsTransparent()) {
                    // 前景色が ゆずます色でなければ根性で塗る
                    Pen bgpen = new Pen(graphic_top_data.lineColor.bg.GetDisplayColor());
                    // A solid background outline goes under the patterned foreground pen, so that
                    // gaps in the pattern show the background colour rather than the fill.
                    if (!graphic_top_data.lineColor.bg.IsTransparent()) {
                        g.DrawRectangle(bgpen, x1, y1, width, height);
                    }

                    Pen pen = graphic_top_data.agpLineType.GetLinePattern(graphic_top_data.lineColor.fg.GetDisplayColor());
                    g.DrawRectangle(pen, x1, y1, width, height);
                    bgpen.Dispose();
                    pen.Dispose();
                }
            }

            public override CRect GetBoundRect() {
                // The stored corners are passed in constructor order, with no reordering here.
                return new CRect(m_x1, m_y1, m_x2, m_y2);
            }
            // 角丸属性を設定する
            public void SetRoundType(Int16 type) {
                // Only bits 3 and 4 are cleared, so each call replaces the earlier round type and
                // leaves the other attribute bits as they were.
                m_RectAttr &= 0xFFFFFFE7U;//11111111-11111111-11111111-11100111
                UInt32 utype;//型注意
                utype = (UInt32)type;
                // Only the low two bits of type survive. For example, type 2 sets 0x10, while type
                // 5 becomes 1 and sets 0x08.
                m_RectAttr |= (utype & 0x3U) << 3;//00000000-00000000-00000000-00011000
            }
            // 角丸属性を取得する
            public Int16 GetRoundType() {
                Int16 type;
                // The result is always in 0..3.
                type = (Int16)((m_RectAttr >> 3) & 0x3);// 00000000-00000000-00000000-00011000
                return type;
            }
            // 角丸半径を設定する
            public void SetRoundSize(Int16 sz) {
                m_EdgeSize = sz;
            }
            // 角丸半径を取得する
            public Int16 GetRoundSize() {
                return m_EdgeSize;
            }
            public void SetPosition(int x1, int y1, int x2, int y2) {
                // Like the constructor, this truncates to Int16 and does not reorder, so x1 may
                // end up greater than x2.
                m_x1 = (Int16)x1;
                m_y1 = (Int16)y1;
                m_x2 = (Int16)x2;
                m_y2 = (Int16)y2;
            }
            public void GetPosition(ref int x1, ref int y1, ref int x2, ref int y2) {
                x1 = m_x1;
                y1 = m_y1;
                x2 = m_x2;
                y2 = m_y2;
            }
            public override UInt16 PluginID {
                get {
                    return 0xC004;
                }
            }
        }
    }
}
