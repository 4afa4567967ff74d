/*
 * Reads and writes one length-prefixed block: two marker bytes, an Int32 total length, then the
 * payload.
 */
using System;
using System.IO;

namespace EXCreatePackage
{
    public class PackageBlockObj
    {
        public int Length;
        public byte[] blockData;

        public void ReadBlock(BinaryReader reader)
        {
            reader.ReadByte(); 
            reader.ReadByte();
            this.Length = reader.ReadInt32();

            // The length counts its own 6 header bytes, so Length 10 reads 4 payload bytes;
            // anything under 6 would give a negative payload size.
            if (this.Length < 6)
                throw new InvalidDataException("Invalid block length.");

            Stream baseStream = reader.BaseStream;
            if (baseStream.CanSeek && (long)this.Length - 6 > baseStream.Length - baseStream.Position)
                throw new InvalidDataException("Block length exceeds the remaining data.");

            blockData = reader.ReadBytes(this.Length - 6);
        }

        /// <summary>
        /// Length is written as stored and not recomputed, so it must equal blockData.Length + 6
        /// for ReadBlock to read it back.
        /// </summary>
        public void WriteBlock(BinaryWriter writer)
        {
            writer.Write((Byte)0x1B);
            writer.Write((Byte)101);

            writer.Write(Length);

            writer.Write(blockData);
        }
    }
}
