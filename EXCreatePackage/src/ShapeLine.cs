/*
 * Draws and serializes a polyline with optional arrow caps at either end. The constructor marks
 * the record as object type 76 and stores two points, and more points can be appended. Write first
 * drops consecutive duplicate points, then computes the record size so the graphic header carries
 * it, and then writes the arrow byte and the points. Draw paints each segment with a background
 * pen under the patterned foreground pen, then draws caps from the packed arrow byte that
 * SetArrowType builds and GetArrowType unpacks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace EXCreatePackage {
    namespace Parts {
        public class ShapeLine : AbstractParts {
            /// <summary>
            /// Caps read the first two and last two points, so drawing with a nonzero arrow index
            /// needs at least two points. RemoveUnnecessaryPoint keeps two points whenever at least
            /// one remains.
            /// </summary>
            public List<Point> m_LinePointList;
            /// <summary>
            /// The top two bits select which ends get caps (1 = start, 2 = end) and the low four
            /// bits select the cap style. At the default of 0, no caps are drawn.
            /// </summary>
            public Byte line_arrow_attr;
            public ShapeLine(int x1, int y1, int x2, int y2) {
                graphic_top_data.object_type = 76;
                Point point1 = new Point(x1, y1);
                Point point2 = new Point(x2, y2);
                m_LinePointList = new List<Point>();
                m_LinePointList.Add(point1);
                m_LinePointList.Add(point2);
            }
            public override void Write(BinaryWriter writer) {
                ////サイズ計算
                RemoveUnnecessaryPoint();
                graphic_top_data.data_size = 0;
                graphic_top_data.data_size += graphic_top_data.GetDataSize();
                graphic_top_data.data_size += 4;//矢印データ
                graphic_top_data.data_size += 2;
                graphic_top_data.data_size += 2;
                // With three points, the part after the header is 4 + 2 + 2 + 12 + 4 = 24 bytes.
                graphic_top_data.data_size += (uint)(4 * m_LinePointList.Count);//座標位置
                graphic_top_data.data_size += 4;//PAD

                graphic_top_data.Write(writer);

                // 矢印データ
                writer.Write(line_arrow_attr);
                writer.Write((Byte)0);
                writer.Write((Byte)0);
                writer.Write((Byte)0);

                // PAD
                writer.Write((Int16)0);

                // 点の数
                writer.Write((Int16)m_LinePointList.Count);
                for (int i = 0; i < m_LinePointList.Count; i++) {
                    Point point = m_LinePointList[i];
                    writer.Write((Int16)point.X);
                    writer.Write((Int16)point.Y);
                }
                writer.Write((Int32)0);//PAD
            }
            /// <summary>
            /// Removes only points that equal the point just before them. For example,
            /// (0,0),(0,0),(5,5),(0,0) becomes (0,0),(5,5),(0,0), because the last point is kept
            /// even though it repeats an earlier, non-adjacent point.
            /// </summary>
            private void RemoveUnnecessaryPoint() {
                List<PointRevision> fix_list = new List<PointRevision>();
                // 重複点の除去(くりかえし点をすべて削除)
                for (int i = 0; i < m_LinePointList.Count; i++) {
                    if (i == 0) {
                        PointRevision add = new PointRevision();
                        add.point = m_LinePointList[i];
                        fix_list.Add(add);
                        continue;
                    }
                    if (m_LinePointList[i] != m_LinePointList[i - 1]) {
                        PointRevision add = new PointRevision();
                        add.point = m_LinePointList[i];
                        fix_list.Add(add);
                    }
                }
                m_LinePointList.RemoveRange(0, m_LinePointList.Count);
                for (int i = 0; i < fix_list.Count; i++) {
                    if (fix_list[i].bRemove == false) {
                        Point point = new Point(fix_list[i].point.X, fix_list[i].point.Y);
                        m_LinePointList.Add(point);
                    }
                }
                // When every point was identical, the single survivor is duplicated, so the line
                // still has the two points that caps and the writer expect. An empty list stays
                // empty.
                if (m_LinePointList.Count == 1) {
                    Point point = new Point(m_LinePointList[0].X, m_LinePointList[0].Y);
                    m_LinePointList.Add(point);

                }
            }
            /// <summary>
            /// Unlike Write, drawing does not compact the points, so duplicate points can make a
            /// cap's direction zero-length, in which case DrawArrowCap draws nothing.
            /// </summary>
            public override void Draw(Graphics g) {
                int type = 0;
                int nIndex = 0;
                GetArrowType(ref type, ref nIndex);

                //ペンの作成
                Pen pen = graphic_top_data.agpLineType.GetLinePattern(graphic_top_data.lineColor.fg.GetDisplayColor());
                // The background pen is a plain 1-pixel pen. It is drawn under each segment only
                // when both the foreground and background are opaque.
                Pen bgpen = new Pen(graphic_top_data.lineColor.bg.GetDisplayColor());

                // 主線の描画(透明なら描かない)
                if (!graphic_top_data.lineColor.fg.IsTransparent()) {
                    for (int i = 1; i < m_LinePointList.Count; i++) {
                        Point p1 = m_LinePointList[i - 1];
                        Point p2 = m_LinePointList[i];

                        if (!graphic_top_data.lineColor.bg.IsTransparent()) {
                            g.DrawLine(bgpen, p1, p2);
                        }
                        g.DrawLine(pen, p1, p2);
                    }
                }
                // 矢印を描く
                if (nIndex != 0) {
                    // Caps are drawn even when the foreground line is transparent, because this
                    // block sits outside the transparency check. The tip is the end point and the
                    // neighboring point gives the direction.
                    if ((type & 1) == 1) {
                        // 開始点の矢印
                        DrawArrowCap(g, nIndex, graphic_top_data.agpLineType.lineWidth, graphic_top_data.lineColor.fg.GetDisplayColor(), graphic_top_data.lineColor.bg.GetDisplayColor(), m_LinePointList[0], m_LinePointList[1]);
                    }
                    if ((type & 2) == 2) {
                        // 終了点の矢印
                        DrawArrowCap(g, nIndex, graphic_top_data.agpLineType.lineWidth, graphic_top_data.lineColor.fg.GetDisplayColor(), graphic_top_data.lineColor.bg.GetDisplayColor(), m_LinePointList[m_LinePointList.Count - 1], m_LinePointList[m_LinePointList.Count - 2]);
                    }
                }
                pen.Dispose();
                bgpen.Dispose();
            }
            /// <summary>
            /// pt is the tip and ang is the neighboring point. Styles 1 and 2 draw barbs, 4 draws a
            /// diamond or a square, 5 draws a circle, and any other value draws nothing. The
            /// default label's place in the switch does not affect matching.
            /// </summary>
            private void DrawArrowCap(Graphics g, int arrowType, int width, Color fg, Color bg, Point pt, Point ang) {
                //長さ0
                if (pt == ang) {
                    return;
                }
                switch (arrowType) {
                    case 1://2線矢印
                    case 2://平行四辺形矢印
                        {
                            // Barbs point back toward ang, at 35 degrees either side of the line.
                            // For pt=(100,100), ang=(0,100) and width 0, the angle is pi, the
                            // length is 8, and the barbs end at (94,96) and (94,104), since the
                            // casts truncate toward zero.
                            int HalfBarbLength = GetBarbLength(width + 1);
                            double dLineAngle = GetTwoPointAngle(ang, pt);
                            double dArrowAngle1 = dLineAngle + 35 * (Math.PI / 180);
                            double dArrowAngle2 = dLineAngle - 35 * (Math.PI / 180);

                            Point ptArrow1 = new Point();
                            Point ptArrow2 = new Point();
                            ptArrow1.X = (int)(HalfBarbLength * Math.Cos(dArrowAngle1));
                            ptArrow1.Y = (int)(HalfBarbLength * Math.Sin(dArrowAngle1));
                            ptArrow2.X = (int)(HalfBarbLength * Math.Cos(dArrowAngle2));
                            ptArrow2.Y = (int)(HalfBarbLength * Math.Sin(dArrowAngle2));
                            ptArrow1.X += pt.X;
                            ptArrow1.Y += pt.Y;
                            ptArrow2.X += pt.X;
                            ptArrow2.Y += pt.Y;

                            Pen pen = new Pen(fg);
                            pen.Width = width + 1;
                            pen.StartCap = LineCap.Square;
                            pen.EndCap = LineCap.Square;
                            // Square caps and a miter limit of 0 give the thick barb strokes blunt
                            // ends and corners.
                            pen.LineJoin = LineJoin.MiterClipped;
                            pen.MiterLimit = 0;

                            // Style 2 fills and outlines the triangle formed by the tip and both
                            // barb ends, then draws the barbs over it as well.
                            if (arrowType == 2) {
                                Brush Brush = new SolidBrush(fg);
                                Point[] points = new Point[3];
                                points[0].X = pt.X;
                                points[0].Y = pt.Y;
                                points[1].X = ptArrow1.X;
                                points[1].Y = ptArrow1.Y;
                                points[2].X = ptArrow2.X;
                                points[2].Y = ptArrow2.Y;

                                g.FillPolygon(Brush, points);
                                g.DrawPolygon(pen, points);
                                Brush.Dispose();
                            }
                            g.DrawLine(pen, pt, ptArrow1);
                            g.DrawLine(pen, pt, ptArrow2);
                            pen.Dispose();
                        }
                        break;
                    case 4://菱形
                        {
                            int dx = Math.Abs(pt.X - ang.X);
                            int dy = Math.Abs(pt.Y - ang.Y);
                            // When the line runs roughly diagonally, with each of dx and dy at
                            // most twice the other, a diamond is drawn. For dx=10, dy=10 that is
                            // the diamond, and for dx=10, dy=2 it is the square. The diamond's
                            // half-diagonal uses width, but the square's side uses width + 1.
                            if (((dx * 2) >= dy) && (dx <= (dy * 2))) {
                                int QuadRectLength = GetQuadRectLength(width);

                                Brush Brush = new SolidBrush(fg);
                                Point[] points = new Point[4];
                                points[0].X = pt.X;
                                points[0].Y = pt.Y - QuadRectLength;
                                points[1].X = pt.X + QuadRectLength;
                                points[1].Y = pt.Y;
                                points[2].X = pt.X;
                                points[2].Y = pt.Y + QuadRectLength;
                                points[3].X = pt.X - QuadRectLength;
                                points[3].Y = pt.Y;
                                g.FillPolygon(Brush, points);
                                Brush.Dispose();

                            } else {
                                Brush Brush = new SolidBrush(fg);
                                int QuadRectLength = GetQuadRectLength(width + 1);
                                // Subtracting (L - 1) / 2 centers the square on pt: with L = 3 it
                                // spans pt - 1 to pt + 1.
                                Rectangle Rect = new Rectangle(pt.X - (QuadRectLength - 1) / 2, pt.Y - (QuadRectLength - 1) / 2, QuadRectLength, QuadRectLength);
                                g.FillRectangle(Brush, Rect);
                                Brush.Dispose();
                            }
                            return;
                        }
                    default:
                        return;
                    case 5://丸
                        {
                            Brush Brush = new SolidBrush(fg);
                            // The diameter grows by 2 for each width step. For example, width 1
                            // gives 7, placed 3 pixels up and left of pt.
                            int CircleLength = (width + 1) * 2 + 3;
                            Rectangle Rect = new Rectangle(pt.X - (CircleLength - 1) / 2, pt.Y - (CircleLength - 1) / 2, CircleLength, CircleLength);
                            g.FillEllipse(Brush, Rect);
                            Brush.Dispose();
                        }
                        return;
                }
            }
            /// <summary>
            /// Returns the angle of point as seen from base_point, in [0, 2*pi), with y pointing
            /// down. A vertical pair is handled separately to avoid dividing by zero. Otherwise
            /// Atan gives a value in (-pi/2, pi/2), and pi is added when dx &lt; 0. For point (0,0)
            /// and base (10,10), the result is pi/4 + pi = 5*pi/4.
            /// </summary>
            private double GetTwoPointAngle(Point point, Point base_point) {
                double RetAngle = 0.0;

                if (point.X == base_point.X) {
                    if (base_point.Y > point.Y) {
                        RetAngle = -(Math.PI / 2);
                    } else {
                        RetAngle = (Math.PI / 2);
                    }
                } else {
                    int dx = point.X - base_point.X;
                    int dy = point.Y - base_point.Y;
                    RetAngle = Math.Atan((double)dy / dx);
                    if (dx < 0) {
                        RetAngle += Math.PI;
                    }
                }

                // This brings negative results, such as -pi/2 for a point straight above, into
                // range as 3*pi/2.
                while (RetAngle < 0) {
                    RetAngle += 2 * Math.PI;
                }
                return RetAngle;
            }
            /// <summary>
            /// Covers widths 1 to 9. Any other width, including 0 and values above 9, gets 3.
            /// </summary>
            private int GetQuadRectLength(int width) {
                switch (width) {
                    case 1:
                        return 3;
                    case 2:
                        return 4;
                    case 3:
                        return 7;
                    case 4:
                    case 5:
                        return 8;
                    case 6:
                    case 7:
                        return 10;
                    case 8:
                    case 9:
                        return 13;
                }
                return 3;
            }
            /// <summary>
            /// Covers widths 1 to 9 and falls back to 8. Callers pass lineWidth + 1, so line widths
            /// 0 to 8 map into the table.
            /// </summary>
            private int GetBarbLength(int width) {
                switch (width) {
                    case 1:
                        return 8;
                    case 2:
                        return 11;
                    case 3:
                        return 15;
                    case 4:
                        return 18;
                    case 5:
                        return 20;
                    case 6:
                        return 23;
                    case 7:
                        return 26;
                    case 8:
                        return 28;
                    case 9:
                        return 31;
                }
                return 8;
            }

            /// <summary>
            /// The initial 0,0,100,100 rectangle is returned only for an empty list. Otherwise the
            /// first point sets a zero-size rectangle, and each later point is merged in with
            /// UnionRect.
            /// </summary>
            public override CRect GetBoundRect() {
                CRect bound = new CRect(0, 0, 100, 100);
                for (int i = 0; i < m_LinePointList.Count; i++) {
                    if (i == 0) {
                        bound.Left = m_LinePointList[i].X;
                        bound.Right = m_LinePointList[i].X;
                        bound.Top = m_LinePointList[i].Y;
                        bound.Bottom = m_LinePointList[i].Y;
                    } else {
                        CRect child = new CRect(m_LinePointList[i].X, m_LinePointList[i].Y, m_LinePointList[i].X, m_LinePointList[i].Y);

                        CRect work = new CRect();
                        work.UnionRect(bound, child);
                        bound = work;
                    }
                }
                return bound;
            }
            public void AddPosition(int x, int y) {
                Point point = new Point(x, y);
                m_LinePointList.Add(point);
            }
            public void RemovePosition(int nIndex) {
                m_LinePointList.RemoveAt(nIndex);
            }
            public int GetCount() {
                return m_LinePointList.Count;
            }
            /// <summary>
            /// An index outside the list throws ArgumentOutOfRangeException from the List indexer.
            /// </summary>
            public void GetPosition(ref int x, ref int y, int nIndex) {
                Point p = m_LinePointList[nIndex];
                x = p.X;
                y = p.Y;
            }
            // 矢印属性を設定する
            public void SetArrowType(int type, int nIndex) {
                // nIndex 0 forces type 2. type 0 forces nIndex 0 and type 2. Either way the byte
                // ends up as 0x80, which means no cap is drawn, because Draw checks nIndex first.
                if (nIndex == 0) {
                    type = 2;//開始点矢印はない
                }
                if (type == 0) {
                    nIndex = 0;
                    type = 2;//矢印なし
                }
                // Only the low two bits of type survive: SetArrowType(3, 5) stores 0xC5, meaning
                // caps at both ends in style 5, while a type of 4 is stored as 0. Likewise, nIndex
                // values above 15 lose their upper bits.
                line_arrow_attr = (byte)(((type << 6)) & 0xC0);//11000000
                line_arrow_attr |= (byte)(nIndex & 0x0F);//00001111
            }
            // 矢印属性を取得する
            public void GetArrowType(ref int type, ref int nIndex) {
                // Reverses SetArrowType's packing. Since the byte is shifted right by 6, type is
                // always between 0 and 3.
                type = ((line_arrow_attr >> 6) & 0x0F);
                nIndex = (int)(line_arrow_attr & 0x0F);
            }

            public override UInt16 PluginID {
                get {
                    return 0xC003;
                }
            }
        }
    }
}
