using System;
using System.IO;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace EXCreatePackage {
    /// <summary>
    /// One colour as the parts hold it: 0x00BBGGRR, or NoColor for none.
    /// </summary>
    public class CAGPColor {
        public const uint NoColor = 0x4000000;
        private uint m_Color;

        public CAGPColor(uint color) {
            m_Color = color;
        }
        public void SetColor(uint color) {
            m_Color = color;
        }
        public uint GetColor() {
            return m_Color;
        }
        public bool IsTransparent() {
            return (m_Color & NoColor) != 0;
        }
        /// <summary>
        /// No colour is drawn as Color.Transparent, so pens and brushes made from it draw nothing.
        /// </summary>
        public Color GetDisplayColor() {
            if (IsTransparent()) {
                return Color.Transparent;
            }
            return Color.FromArgb((int)(m_Color & 0xFF), (int)((m_Color >> 8) & 0xFF), (int)((m_Color >> 16) & 0xFF));
        }
        /// <summary>
        /// The colour as a GDI COLORREF (0x00BBGGRR).
        /// </summary>
        public Int32 GetDisplayColorRGB() {
            return (Int32)(m_Color & 0xFFFFFF);
        }
    }

    /// <summary>
    /// Foreground and background colour of a line or a fill. A new pair has no colours.
    /// </summary>
    public class CAGPColorFgBg {
        public CAGPColor fg = new CAGPColor(CAGPColor.NoColor);
        public CAGPColor bg = new CAGPColor(CAGPColor.NoColor);
    }

    /// <summary>
    /// Line type 0 solid, 1 dot, 2 dash, 3 dash-dot, 4 dash-dot-dot; width codes 0 to 8 give pens
    /// of 1 to 8 pixels.
    /// </summary>
    public class CAGPLineType {
        public Byte lineType;
        public Byte lineWidth;

        public Pen GetLinePattern(Color color) {
            Pen pen = new Pen(color, Math.Max(1, (int)lineWidth));
            switch (lineType) {
                case 1: pen.DashStyle = DashStyle.Dot; break;
                case 2: pen.DashStyle = DashStyle.Dash; break;
                case 3: pen.DashStyle = DashStyle.DashDot; break;
                case 4: pen.DashStyle = DashStyle.DashDotDot; break;
                default: pen.DashStyle = DashStyle.Solid; break;
            }
            return pen;
        }
    }

    /// <summary>
    /// Fill pattern 0 is solid; 1 to 8 tile one of the 8x8 pattern bitmaps, whose black pixels
    /// take the foreground colour and white ones the background colour.
    /// </summary>
    public class CAGPFillPattern {
        public Byte patternType;

        public Brush GetBrush(Color fg, Color bg) {
            Bitmap pattern;
            switch (patternType) {
                case 1: pattern = Properties.Resources.HORIZONT; break;
                case 2: pattern = Properties.Resources.VERTICAL; break;
                case 3: pattern = Properties.Resources.FORDIAG; break;
                case 4: pattern = Properties.Resources.BACKDIAG; break;
                case 5: pattern = Properties.Resources.CROSS; break;
                case 6: pattern = Properties.Resources.CHECKSML; break;
                case 7: pattern = Properties.Resources.CHECKMED; break;
                case 8: pattern = Properties.Resources.CHECKLRG; break;
                default: pattern = Properties.Resources.SOLID; break;
            }
            Bitmap tile = new Bitmap(pattern.Width, pattern.Height);
            for (int y = 0; y < pattern.Height; y++) {
                for (int x = 0; x < pattern.Width; x++) {
                    tile.SetPixel(x, y, pattern.GetPixel(x, y).GetBrightness() < 0.5f ? fg : bg);
                }
            }
            return new TextureBrush(tile);
        }
    }

    /// <summary>
    /// The header every part writes first: 0x1B, 101, the part's data_size, 127, object_type, the
    /// four colours, line type and width, fill pattern and a pad byte. data_size counts the whole
    /// record, this header included.
    /// </summary>
    public class CAGPGraphTop {
        public Byte object_type;
        public UInt32 data_size;
        public CAGPColorFgBg lineColor = new CAGPColorFgBg();
        public CAGPColorFgBg fillColor = new CAGPColorFgBg();
        public CAGPLineType agpLineType = new CAGPLineType();
        public CAGPFillPattern fillPattern = new CAGPFillPattern();

        public CAGPGraphTop() {
            lineColor.fg.SetColor(0x000000);
        }

        public UInt32 GetDataSize() {
            return 2 + 4 + 2 + 4 * 4 + 4;
        }

        public void Write(BinaryWriter writer) {
            writer.Write((Byte)0x1B);
            writer.Write((Byte)101);
            writer.Write(data_size);
            writer.Write((Byte)127);
            writer.Write(object_type);
            writer.Write(lineColor.fg.GetColor());
            writer.Write(lineColor.bg.GetColor());
            writer.Write(fillColor.fg.GetColor());
            writer.Write(fillColor.bg.GetColor());
            writer.Write(agpLineType.lineType);
            writer.Write(agpLineType.lineWidth);
            writer.Write(fillPattern.patternType);
            writer.Write((Byte)0);//PAD
        }
    }
}
