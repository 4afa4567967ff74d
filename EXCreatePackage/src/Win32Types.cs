/*
 * Holds the object type codes written into each part header, and two structures laid out like the
 * Win32 LOGFONTW and TEXTMETRICW records for platform calls. Sequential layout keeps the declared
 * field order, so reordering fields would break the marshalled layout.
 */
using System;
using System.Runtime.InteropServices;

namespace EXCreatePackage
{
    /// <summary>
    /// GDI object types written in CAGPGraphTop.object_type; each is an ASCII letter.
    /// </summary>
    public static class GRAPHIC_OBJ_TYPE
    {
        /// <summary>
        /// Each value is the ASCII code of the letter in its trailing comment.
        /// </summary>
        public const Byte GRAPHIC_TYPE_OVAL = 0x4F;    // 'O'
        public const Byte GRAPHIC_TYPE_POLYGON = 0x50; // 'P'
        public const Byte GRAPHIC_TYPE_TEXT = 0x54;    // 'T'
    }

    /// <summary>
    /// The Win32 LOGFONTW layout.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct LOGFONT
    {
        public int lfHeight;
        public int lfWidth;
        public int lfEscapement;
        public int lfOrientation;
        public int lfWeight;
        public byte lfItalic;
        public byte lfUnderline;
        public byte lfStrikeOut;
        public byte lfCharSet;
        public byte lfOutPrecision;
        public byte lfClipPrecision;
        public byte lfQuality;
        public byte lfPitchAndFamily;
        /// <summary>
        /// The face name is marshalled as 32 UTF-16 characters, terminator included, which is 64
        /// bytes. That makes the whole structure 5 × 4 + 8 + 64 = 92 bytes, and longer names do not
        /// fit.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string lfFaceName;
    }

    /// <summary>
    /// The Win32 TEXTMETRICW layout.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct TEXTMETRIC
    {
        public int tmHeight;
        public int tmAscent;
        public int tmDescent;
        public int tmInternalLeading;
        public int tmExternalLeading;
        public int tmAveCharWidth;
        public int tmMaxCharWidth;
        public int tmWeight;
        public int tmOverhang;
        public int tmDigitizedAspectX;
        public int tmDigitizedAspectY;
        /// <summary>
        /// Under CharSet.Unicode these char fields marshal as two-byte UTF-16 units, matching the
        /// wide-character record.
        /// </summary>
        public char tmFirstChar;
        public char tmLastChar;
        public char tmDefaultChar;
        public char tmBreakChar;
        public byte tmItalic;
        public byte tmUnderlined;
        public byte tmStruckOut;
        public byte tmPitchAndFamily;
        public byte tmCharSet;
    }
}
