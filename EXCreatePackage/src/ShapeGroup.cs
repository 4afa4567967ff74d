/*
 * Holds a list of child parts and treats them as one part. Drawing, bounds and availability are
 * combined over the children in list order. Write emits a group record: a header, a plugin table
 * with one entry per available child, each available child's own record, and a footer. Length
 * fields in the table are written as zero first and patched after the data they measure has been
 * written.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Drawing;

namespace EXCreatePackage {
    namespace Parts {
        public class ShapeGroup : AbstractParts {
            /// <summary>
            /// List order is both the drawing order, so later children paint over earlier ones, and
            /// the order of the plugin table and child records.
            /// </summary>
            public List<AbstractParts> m_ObjectList;

            public ShapeGroup() {
                m_ObjectList = new List<AbstractParts>();
            }

            public void AddObject(AbstractParts partsObj) {
                m_ObjectList.Add(partsObj);
            }

            public override void Write(BinaryWriter writer) {
                // Holds the stream offsets needed later to patch the placeholders and to compute
                // the padding.
                Dictionary<string, long> where = new Dictionary<string, long>();
                int length;

                //グループ開始
                writer.Write((byte)27);
                writer.Write((byte)71);
                length = 16;//データ長
                writer.Write(length);
                writer.Write((short)0);
                writer.Write((short)2);
                writer.Write((short)0);
                writer.Write((int)0);

                where["top of parts data"] = writer.BaseStream.Position;

                //プラグインリスト開始
                writer.Write((byte)27);
                writer.Write((byte)101);
                where["length of plugin"] = writer.BaseStream.Position;
                // This length is unknown until the table has been written, so zero is written now
                // and patched at the saved offset.
                writer.Write((Int32)0);//あとで書く


                writer.Write((byte)127);
                writer.Write((byte)80);
                where["top of plugin"] = writer.BaseStream.Position;

                int i;
                // Each available child gets a 6-byte entry: its UInt16 plugin ID followed by a
                // 4-byte length that is filled in once the child has been written.
                for (i = 0; i < m_ObjectList.Count; i++) {
                    if (m_ObjectList[i].IsAvailableObject()) {
                        writer.Write(m_ObjectList[i].PluginID);
                        writer.Write((int)0);//あとで書く
                    }
                }
                // プラグイン長の管理データを書く
                IOUtils.Overwrite(writer, where["length of plugin"], (int)(writer.BaseStream.Position - where["top of parts data"]));

                // count advances only for available children, so it matches the table entry index.
                // With two available children the table is 12 bytes and the list length is 8 + 12
                // = 20. The first child's length goes at top of plugin + 2 and the second at + 8.
                // The +2 skips the entry's plugin ID.
                Int32 count = 0;
                for (int j = 0; j < m_ObjectList.Count; j++) {
                    if (m_ObjectList[j].IsAvailableObject()) {
                        long top = writer.BaseStream.Position;
                        m_ObjectList[j].Write(writer);
                        IOUtils.Overwrite(writer, where["top of plugin"] + 6 * count + 2, (int)(writer.BaseStream.Position - top));
                        count++;
                    }
                }

                // プラグインリスト終了(パディングつき)
                if ((writer.BaseStream.Position - where["top of parts data"]) % 2 == 1) {
                    writer.Write((byte)0);//パディング
                }
                writer.Write((byte)27);
                writer.Write((byte)103);
                length = 10;//データ長
                writer.Write(length);
                writer.Write((int)0);
            }

            public override void Draw(Graphics g) {
                for (int i = 0; i < m_ObjectList.Count; i++) {
                    AbstractParts parts = m_ObjectList[i];
                    parts.Draw(g);
                }
            }

            /// <summary>
            /// Starts from the first child's rectangle and merges each later child with UnionRect.
            /// </summary>
            public override CRect GetBoundRect() {
                CRect bound = new CRect();
                for (int i = 0; i < m_ObjectList.Count; i++) {
                    AbstractParts parts = m_ObjectList[i];
                    CRect child = parts.GetBoundRect();
                    if (i == 0) {
                        bound.Left = child.Left;
                        bound.Right = child.Right;
                        bound.Top = child.Top;
                        bound.Bottom = child.Bottom;
                        bound.NormalizeRect();
                    } else {
                        CRect work = new CRect();
                        work.UnionRect(bound, child);
                        bound = work;
                    }
                    bound.NormalizeRect();
                }
                return bound;
            }
            public int GetCount() {
                return m_ObjectList.Count;
            }
            public void RemoveObject(int nIndex) {
                m_ObjectList.RemoveAt(nIndex);
            }
            public AbstractParts GetObject(int nIndex) {
                return m_ObjectList[nIndex];
            }
            /// <summary>
            /// An empty group, or one whose children are all unavailable, is reported unavailable,
            /// so a parent group leaves it out of its table.
            /// </summary>
            public override bool IsAvailableObject() {
                for (int i = 0; i < m_ObjectList.Count; i++) {
                    if (m_ObjectList[i].IsAvailableObject()) {
                        return true;
                    }
                }
                return false;
            }
            public override UInt16 PluginID {
                get {
                    return 0xC00D;
                }
            }
        }
    }
}
