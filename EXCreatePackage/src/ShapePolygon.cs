/*
 * Writes and draws a closed polygon part from an ordered point list. The list starts with the
 * constructor's three points and grows through AddPosition. Write sizes the header for the current
 * count, then writes a pad, the count, and each point as two Int16 values. Draw fills and then
 * outlines the same points, and GetBoundRect unites the points one by one.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Drawing;

namespace EXCreatePackage {
    namespace Parts {
        /// <summary>
        /// Closed polygon of three or more points, filled and outlined.
        /// </summary>
        public class ShapePolygon : AbstractParts {
            public List<Point> m_PointList;
            public ShapePolygon(int x1, int y1, int x2, int y2, int x3, int y3) {
                graphic_top_data.object_type = GRAPHIC_OBJ_TYPE.GRAPHIC_TYPE_POLYGON;
                m_PointList = new List<Point>();
                m_PointList.Add(new Point(x1, y1));
                m_PointList.Add(new Point(x2, y2));
                m_PointList.Add(new Point(x3, y3));
            }
            /// <summary>
            /// data_size is the header plus 2 (pad) + 2 (count) + 4 per point + 4 (pad). For
            /// example, 4 points give header + 24.
            /// </summary>
            public override void Write(BinaryWriter writer) {
                ////サイズ計算
                graphic_top_data.data_size = 0;
                // The size is reset before summing so repeated Write calls give the same size.
                // Three points give 28 + 2 + 2 + 12 + 4 = 48.
                graphic_top_data.data_size += graphic_top_data.GetDataSize();
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += (uint)(4 * m_PointList.Count);//座標位置
                graphic_top_data.data_size += 4;//PAD

                graphic_top_data.Write(writer);

                // PAD
                writer.Write((Int16)0);

                // 点の数
                writer.Write((Int16)m_PointList.Count);
                for (int i = 0; i < m_PointList.Count; i++) {
                    // X and Y are held as int but written as Int16, so values outside -32768 to
                    // 32767 lose their high bits in the record while Draw still uses the full
                    // values.
                    writer.Write((Int16)m_PointList[i].X);
                    writer.Write((Int16)m_PointList[i].Y);
                }
                writer.Write((Int32)0);//PAD
            }
            public override void Draw(Graphics g) {
                Point[] points = m_PointList.ToArray();
                if (!graphic_top_data.fillColor.fg.IsTransparent()) {
                    Color fg = graphic_top_data.fillColor.fg.GetDisplayColor();
                    Color bg = graphic_top_data.fillColor.bg.GetDisplayColor();
                    // FillPolygon and DrawPolygon close the shape from the last point back to the
                    // first, so the list order decides the edges.
                    g.FillPolygon(graphic_top_data.fillPattern.GetBrush(fg, bg), points);
                }
                if (!graphic_top_data.lineColor.fg.IsTransparent()) {
                    g.DrawPolygon(graphic_top_data.agpLineType.GetLinePattern(graphic_top_data.lineColor.fg.GetDisplayColor()), points);
                }
            }
            public override CRect GetBoundRect() {
                // The first point seeds a rectangle of no size, and each later point widens it
                // through UnionRect. For (0,0), (10,0), (10,10) the bound is (0,0)-(10,10). If the
                // public m_PointList is emptied, indexing its first element throws.
                CRect bound = new CRect(m_PointList[0].X, m_PointList[0].Y, m_PointList[0].X, m_PointList[0].Y);
                for (int i = 1; i < m_PointList.Count; i++) {
                    CRect work = new CRect();
                    work.UnionRect(bound, new CRect(m_PointList[i].X, m_PointList[i].Y, m_PointList[i].X, m_PointList[i].Y));
                    bound = work;
                }
                return bound;
            }
            public void AddPosition(int x, int y) {
                // A new point goes after the existing ones, so it becomes the vertex between the
                // previous last point and the closing edge back to the first.
                m_PointList.Add(new Point(x, y));
            }
            public override UInt16 PluginID {
                get {
                    return 0xC005;
                }
            }
        }
    }
}
