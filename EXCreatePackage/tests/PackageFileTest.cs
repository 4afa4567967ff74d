/*
 * Exercises PackageFileCreate against temporary files. A new package reports type 3 while foreign,
 * empty and missing files do not. Appending keeps earlier blocks byte for byte and numbers each
 * new part. Failing calls return false, set lastErrorMsg and leave a foreign file untouched.
 */
using System;
using System.Collections.Generic;
using System.IO;
using EXCreatePackage.Parts;
using Xunit;

namespace EXCreatePackage.Tests
{
    /// <summary>
    /// New packages, their type, and appending parts.
    /// </summary>
    public class PackageFileTest
    {
        /// <summary>
        /// Splits a file into blocks with the same loop SavePackageFileAppend uses, so the tests
        /// see the file the way that method does.
        /// </summary>
        internal static List<PackageBlockObj> ReadBlocks(string file)
        {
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
            return blocks;
        }

        [Fact]
        public void NewPackageIsType3AndOtherFilesAreNot()
        {
            string file = Path.GetTempFileName();
            string foreign = Path.GetTempFileName();
            File.WriteAllText(foreign, "not a package at all");
            PackageFileCreate pcf = new PackageFileCreate();

            Assert.True(pcf.SavePackageFileNew(file, "Package title"));

            Assert.Equal(3, pcf.GetPackageType(file));
            Assert.NotEqual(3, pcf.GetPackageType(foreign));
            // Path.GetTempFileName creates a new empty file, so this checks a file with no header
            // block at all.
            Assert.NotEqual(3, pcf.GetPackageType(Path.GetTempFileName()));
            // No file exists at this path; GetPackageType catches the failure and returns 0.
            Assert.NotEqual(3, pcf.GetPackageType(file + ".missing"));
        }

        [Fact]
        public void AppendKeepsEarlierPartsAndNumbersTheNext()
        {
            string file = Path.GetTempFileName();
            PackageFileCreate pcf = new PackageFileCreate();
            pcf.SavePackageFileNew(file, "Package title");
            pcf.AddObject(new ShapeRect(0, 0, 10, 10));
            Assert.True(pcf.SavePackageFileAppend(file, "first"), pcf.lastErrorMsg);
            // Block 0 is the package header, so the first appended part is block 1.
            byte[] first = ReadBlocks(file)[1].blockData;

            // Without the reset, the rectangle would be saved again inside the second part.
            pcf.ResetObject();
            pcf.AddObject(new ShapeLine(0, 0, 20, 5));
            pcf.AddObject(new ShapeText(0, 0, "AB", "DejaVu Sans", 16, 1033));
            Assert.True(pcf.SavePackageFileAppend(file, "second"), pcf.lastErrorMsg);

            List<PackageBlockObj> blocks = ReadBlocks(file);
            // The two collected parts still become one block, so the file holds the header and two
            // parts.
            Assert.Equal(3, blocks.Count);
            Assert.Equal(first, blocks[1].blockData);
            // The Int16 at offset 18 of each part block is its number: 1 for the first append and
            // 2 for the second.
            Assert.Equal(1, BitConverter.ToInt16(blocks[1].blockData, 18));
            Assert.Equal(2, BitConverter.ToInt16(blocks[2].blockData, 18));
            Assert.Equal(3, pcf.GetPackageType(file));
        }

        [Fact]
        public void AppendFailsWithAMessage()
        {
            string foreign = Path.GetTempFileName();
            File.WriteAllText(foreign, "not a package at all");
            string package = Path.GetTempFileName();
            PackageFileCreate pcf = new PackageFileCreate();
            pcf.SavePackageFileNew(package, "t");

            // Nothing has been added yet, so this append fails on the empty collection.
            Assert.False(pcf.SavePackageFileAppend(package, "nothing collected"));
            Assert.NotEqual("", pcf.lastErrorMsg);

            pcf.AddObject(new ShapeRect(0, 0, 10, 10));
            // The message is cleared so the next assertion proves the foreign file set a new one.
            pcf.lastErrorMsg = "";
            Assert.False(pcf.SavePackageFileAppend(foreign, "p"));
            Assert.NotEqual("", pcf.lastErrorMsg);
            Assert.Equal("not a package at all", File.ReadAllText(foreign));

            // The path runs through an existing file, so the folder cannot exist and File.Create
            // throws. The method catches the exception and returns false.
            Assert.False(pcf.SavePackageFileNew(Path.Combine(package, "no", "such", "folder"), "t"));
        }
    }
}
