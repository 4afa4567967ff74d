using System;
using System.IO;
using System.Text;

namespace EXCreatePackage
{
    /// <summary>
    /// Byte-level helpers shared by the package writer and the parts.
    /// </summary>
    public static class IOUtils
    {
        /// <summary>
        /// UTF-16LE bytes of the string followed by a two-byte terminator: "AB" gives 6 bytes.
        /// </summary>
        public static byte[] StrToBytes(string text)
        {
            byte[] body = Encoding.Unicode.GetBytes(text);
            byte[] bytes = new byte[body.Length + 2];
            Array.Copy(body, bytes, body.Length);
            return bytes;
        }

        /// <summary>
        /// Seconds since 1970-01-01 in local time, as written in the part headers.
        /// </summary>
        public static Int32 DateToInt(DateTime date)
        {
            return (Int32)(date - new DateTime(1970, 1, 1)).TotalSeconds;
        }

        /// <summary>
        /// Writes value over the placeholder at position and returns to where the writer was.
        /// </summary>
        public static void Overwrite(BinaryWriter writer, long position, Int32 value)
        {
            long current = writer.BaseStream.Position;
            writer.BaseStream.Position = position;
            writer.Write(value);
            writer.BaseStream.Position = current;
        }

        /// <summary>
        /// XORs length bytes of source with a key stream seeded by key into target. Running it again
        /// with the same key gives the source back.
        /// </summary>
        public static void Cipher(byte[] source, byte[] target, int length, Int32 key)
        {
            uint seed = (uint)key;
            for (int i = 0; i < length; i++)
            {
                seed = seed * 1103515245 + 12345;
                target[i] = (byte)(source[i] ^ (byte)(seed >> 16));
            }
        }
    }
}
