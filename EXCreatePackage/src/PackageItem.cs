/*
 * Serializes a list of drawing parts into one package record and renders them to a bitmap. Save
 * writes a header whose length fields start as zero placeholders, keeps their stream positions in
 * a dictionary and patches them through IOUtils.Overwrite once sizes are known. The parts are
 * first written into a memory stream as a plugin table plus part bodies, ciphered with the
 * header's timestamp, then appended. CreateImage unions the parts' bounds and draws them into that
 * box; parts failing IsAvailableObject are neither written nor drawn.
 */
using System;
using System.Collections.Generic;
using System.IO;

using System.Runtime.InteropServices.ComTypes;
using EXCreatePackage.Parts;
using System.Drawing;

namespace EXCreatePackage
{
    public class PackageItem :List<AbstractParts>
    {

        public  void Save(int id, BinaryWriter writer,string title)
        {
            // An empty list writes nothing, leaving the caller's stream unchanged.
            if (this.Count == 0) return;
            
            // Maps each placeholder to its stream position so it can be patched later.
            Dictionary<string, Int64> offset=new Dictionary<string,long>();
            offset["top of all"]=writer.BaseStream.Position;
            
            writer.Write((Byte)0x1B);
            writer.Write((Byte)101);

            offset["length of all"]=writer.BaseStream.Position;
            writer.Write(0);
            writer.Write((Byte)127);
            writer.Write((Byte)76);

            offset["length of data"]=writer.BaseStream.Position;
            // Patched at the end with lastLen - 8.
            writer.Write(0);
	        offset["offset to data size"]=writer.BaseStream.Position;
			writer.Write(0);

			writer.Write(2L);
			writer.Write((Int16)id);

            Byte[] bStr = IOUtils.StrToBytes(title);
            writer.Write((Int16)bStr.Length);
            writer.Write(bStr);

            Int32 intTime = IOUtils.DateToInt(DateTime.Now);

			writer.Write(intTime);
			writer.Write(intTime);
			writer.Write(0);
			writer.Write(0);
			

            // Counts from the "length of data" field itself, so both Int32 fields are included: a
            // 4-byte title gives 4+4+8+2+2+4+16 = 40.
            IOUtils.Overwrite(writer, offset["offset to data size"], (int)(writer.BaseStream.Position - offset["length of data"]));


            // Parts are staged in memory so the whole section can be ciphered before it reaches
            // the output.
            using (Stream stream = new MemoryStream())
            {
                using (BinaryWriter writer2 = new BinaryWriter(stream))
                {
                    offset["top of parts data"] = writer2.BaseStream.Position;
                    
                    writer2.Write((Byte)0x1B);
                    writer2.Write((Byte)101);

                    offset["length of plugin"] = writer2.BaseStream.Position;
                    writer2.Write(0);
                    writer2.Write((Byte)127);
                    writer2.Write((Byte)80);

                    offset["top of plugin"]=writer2.BaseStream.Position;
                    // Each table entry is a PluginID plus an Int32 size placeholder; the patch
                    // below treats entries as 6 bytes with the size at byte 2.
                    for (int i = 0; i < this.Count; i++)
                    {
                        if (this[i].IsAvailableObject())
                        {
                            writer2.Write(this[i].PluginID);
                            writer2.Write(0);
                        }
                    }
                    // The table length includes its own 6-byte marker and length header.
                    IOUtils.Overwrite(writer2, offset["length of plugin"], (int)(writer2.BaseStream.Position - offset["top of parts data"]));

                    // index counts only available parts, matching the table: for parts A,
                    // unavailable B, C, part C patches entry 1 at top + 8.
                    int index = 0;
                    for (int i = 0; i < this.Count; i++)
                    {
                        long currentPoint=writer2.BaseStream.Position;
                        if (this[i].IsAvailableObject())
                        {
                            this[i].Write(writer2);

                            IOUtils.Overwrite(writer2, offset["top of plugin"] + (6*index) + 2, (int)(writer2.BaseStream.Position - currentPoint));
                            index++;
                        }
                    }

                    // Pads the part data to an even length before ciphering.
                    if ((writer2.BaseStream.Position - offset["top of parts data"]) % 2 == 1) writer2.Write((byte)0);

                    byte[] aStr = new byte[stream.Length];
                    // Keyed with intTime, the same value written twice in the header.
                    IOUtils.Cipher(((MemoryStream)stream).ToArray(), aStr, (int)stream.Length, intTime);

                    writer.Write(aStr.Length);
                    writer.Write(aStr);
                }
            }

            int lastLen = (int)(writer.BaseStream.Position - offset["top of all"]);
            
            // The padding byte is counted in lastLen so both length fields include it.
            if (lastLen % 2 == 1) 
            {
                writer.Write((byte)0x00);
                lastLen++;
            }

            IOUtils.Overwrite(writer, offset["length of all"], lastLen);
            // Excludes the two marker bytes, the total-length field and the two bytes after it (2
            // + 4 + 2 = 8).
            IOUtils.Overwrite(writer, offset["length of data"], lastLen - 8);
                      
        }

        public Image CreateImage()
        {
            if (this.Count == 0) return new Bitmap(1, 1);
            // If no part is available, this default survives and the margin turns it into a blank
            // 210x210 bitmap.
            CRect rcBound = new CRect(0, 0, 200, 200);
            bool flag = false;
            for (int i = 0; i < this.Count; i++)
            {
                if (!this[i].IsAvailableObject()) continue;

                CRect rc=this[i].GetBoundRect();//描画オブジェクトを取り囲む外接矩形を取得

                // The first available part seeds the bound; later ones are unioned into it.
                if (!flag)
                {
                    rcBound.Left=rc.Left; rcBound.Right=rc.Right; rcBound.Top=rc.Top;rcBound.Bottom=rc.Bottom;
                    rcBound.NormalizeRect();

                    flag = true;
                }
                else
                {
                    CRect tmpRect=new CRect();
                    tmpRect.UnionRect( rcBound, rc);
                    rcBound=tmpRect;
                }
            }

            rcBound.NormalizeRect();

            // Adds a 5-pixel margin on every side.
            rcBound.Left -= 5;
            rcBound.Top -= 5;
            rcBound.Right += 5;
            rcBound.Bottom += 5;


            Bitmap bitmap = new Bitmap(rcBound.Width(), rcBound.Height());

            using (Graphics g = Graphics.FromImage(bitmap))
            {   
                // Shifts drawing so the bound's top-left corner lands at the bitmap origin.
                g.TranslateTransform(-rcBound.Left, -rcBound.Top);
                for (int i = 0; i < this.Count; i++)
                {
                    if (this[i].IsAvailableObject()) this[i].Draw(g);
                }
            }

            return bitmap;
        }

    }
}
