using System;
using System.Collections.Generic;
using System.IO;
using EXCreatePackage.Parts;

namespace EXCreatePackage
{
    /// <summary>
    /// Writes package files. A package is a run of blocks, each framed as PackageBlockObj reads
    /// it (0x1B, 101, an Int32 length that counts those six bytes, the body). The first block is
    /// the package header, whose body is 127, 'H', the Int16 package type 3 and the title as
    /// IOUtils.StrToBytes gives it; every later block is one part as PackageItem.Save writes it,
    /// the parts numbered from 1 in file order.
    /// </summary>
    public class PackageFileCreate
    {
        public const Int16 PackageType = 3;

        public string lastErrorMsg = "";
        private PackageItem m_Item = new PackageItem();

        public void AddObject(AbstractParts partsObj)
        {
            m_Item.Add(partsObj);
        }

        public void ResetObject()
        {
            m_Item.Clear();
        }

        public bool SavePackageFileNew(string file, string title)
        {
            try
            {
                using (BinaryWriter writer = new BinaryWriter(File.Create(file)))
                {
                    byte[] bTitle = IOUtils.StrToBytes(title);
                    writer.Write((Byte)0x1B);
                    writer.Write((Byte)101);
                    writer.Write(6 + 4 + bTitle.Length);
                    writer.Write((Byte)127);
                    writer.Write((Byte)'H');
                    writer.Write(PackageType);
                    writer.Write(bTitle);
                }
                return true;
            }
            catch (Exception ex)
            {
                lastErrorMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Gives the type from the package header: 3 for a package this library writes, 0 for a
        /// file that is missing, unreadable or not a package.
        /// </summary>
        public int GetPackageType(string file)
        {
            try
            {
                using (BinaryReader reader = new BinaryReader(File.OpenRead(file)))
                {
                    PackageBlockObj header = new PackageBlockObj();
                    header.ReadBlock(reader);
                    if (header.blockData.Length < 4 || header.blockData[0] != 127 || header.blockData[1] != 'H')
                    {
                        return 0;
                    }
                    return BitConverter.ToInt16(header.blockData, 2);
                }
            }
            catch (Exception ex)
            {
                lastErrorMsg = ex.Message;
                return 0;
            }
        }

        /// <summary>
        /// Appends the collected parts as one new part named title. The blocks already in the file
        /// are copied unchanged, and the file is rewritten only once the whole package is built.
        /// </summary>
        public bool SavePackageFileAppend(string file, string title)
        {
            try
            {
                if (GetPackageType(file) != PackageType)
                {
                    lastErrorMsg = "Not a package file: " + file;
                    return false;
                }
                if (m_Item.Count == 0)
                {
                    lastErrorMsg = "There are no parts to append.";
                    return false;
                }

                List<PackageBlockObj> blocks = new List<PackageBlockObj>();
                using (BinaryReader reader = new BinaryReader(File.OpenRead(file)))
                {
                    while (reader.BaseStream.Position < reader.BaseStream.Length)
                    {
                        PackageBlockObj block = new PackageBlockObj();
                        block.ReadBlock(reader);
                        blocks.Add(block);
                    }
                }

                using (MemoryStream stream = new MemoryStream())
                {
                    using (BinaryWriter writer = new BinaryWriter(stream))
                    {
                        foreach (PackageBlockObj block in blocks)
                        {
                            block.WriteBlock(writer);
                        }
                        // The header is the first block, so the count of blocks is the next id.
                        m_Item.Save(blocks.Count, writer, title);
                        File.WriteAllBytes(file, stream.ToArray());
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                lastErrorMsg = ex.Message;
                return false;
            }
        }
    }
}
