/*
 * Represents one text layer of a shape: its string, position, font, bold and italic flags and
 * alignment, measured and drawn through GDI and serialized by Write. GetLogFont builds the LOGFONT
 * that all the other code uses. GetImageTextSize splits the text on '\r', takes the widest line as
 * the width and adds up the line heights; Draw, GetTextImage, GetBoundRect and Write all call it,
 * so they agree on one size. Draw renders the lines into a 1-bit mask with TextOut and combines it
 * with the caller's HDC in two raster passes. GetTextImage runs Draw on an offscreen bitmap, with
 * the position moved to 0,0 and the colors forced to white on black, and packs the result one bit
 * per pixel. Write emits the header with a computed data_size, then the attributes, the text, the
 * packed image and a LOGFONT block.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;

namespace EXCreatePackage.Parts
{
    /// <summary>
    /// シェイプのテキスト部クラス
    /// </summary>
    public class ShapeText : AbstractParts  
    {
        /// <summary>
        /// Lines are separated by '\r' alone: measurement, drawing and IsAvailableObject all split
        /// on that character, so a '\n' stays inside the line it is in.
        /// </summary>
        public string m_Text;      //!< 追加する文章
        /// <summary>
        /// GetLogFont maps this to FW_BOLD or FW_NORMAL, and it reaches the file only through the
        /// LOGFONT weight that Write appends.
        /// </summary>
        public bool m_bBold;    //!< 太字属性
        /// <summary>
        /// GetLogFont sets lfItalic from this, and the italic metrics that result widen each
        /// measured line in GetImageTextSize.
        /// </summary>
        public bool m_bItalic;  //!< 斜体属性
        public int m_Align;     // 文章のアライン (0:left, 1:center, 2:right)
        /// <summary>
        /// The position is held as 16-bit values, matching the 2-byte fields Write emits. The
        /// constructor and SetPosition narrow from int, so out-of-range values wrap instead of
        /// being clamped.
        /// </summary>
        public Int16 m_X;       // 文章の描画X座標
        public Int16 m_Y;       // 文章の描画Y座標
        /// <summary>
        /// This is the character height in pixels, passed negated as lfHeight. SetFontSize keeps it
        /// within the range that maps to 8 to 1638 points at 96 dpi.
        /// </summary>
        private int m_FontSize;  // 文章のフォントサイズ
        /// <summary>
        /// GetLogFont copies this unchanged into lfFaceName, and Write pads its encoded bytes to
        /// 64.
        /// </summary>
        private string m_FontName;    // フォントの名前
        /// <summary>
        /// SetText stores this together with the text and GetText reads it back.
        /// </summary>
        private int m_LangID;   // 使用言語ID
        /// <summary>
        /// PluginID
        /// </summary>
        public override UInt16 PluginID
        {
            get { return 0xC001; }
        }


		/// <summary>
		/// デストラクタ
		/// </summary>
		~ShapeText()
		{
		}

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="x">文字列 表示始点X座標</param>
		/// <param name="y">文字列 表示始点Y座標</param>
		/// <param name="text">表示文字列</param>
		/// <param name="font_name">対応するフォント名文字列</param>
		/// <param name="font_size">対応するフォントサイズ</param>
		/// <param name="lang_id">言語ID</param>
        public ShapeText(int x, int y, string text, string font_name, int font_size, int lang_id)
        {
            // The Int16 casts wrap values outside -32768..32767; for example, 40000 becomes
            // -25536.
            this.m_X = (Int16)x;
            this.m_Y = (Int16)y;
            this.m_Text = text;
            this.m_LangID = lang_id;
            // The size goes through SetFontSize, so the constructor applies the same 8 to 1638
            // point clamp as any later change.
            this.SetFontSize(font_size);
            this.m_FontName = font_name;
            // New layers start non-bold, non-italic and left-aligned.
            this.m_bBold = false;
            this.m_bItalic = false;
            this.m_Align = 0;
            // This marks the inherited header as a text object before Write serializes it.
            this.graphic_top_data.object_type = GRAPHIC_OBJ_TYPE.GRAPHIC_TYPE_TEXT;	// 0x54
        }

		/// <summary>
		/// 画像化文字列の矩形領域
		/// </summary>
		/// <param name="logFont">対応するフォント</param>
		/// <returns></returns>
		private Size GetImageTextSize(LOGFONT logFont)
        {
            // The result is the bounding size of all lines: the width of the widest line and the
            // sum of the line heights. For example, lines of 40×16 and 25×16 give 40×32.
            Size size = new Size(0, 0);
            // The 8×8 bitmap only supplies a device context for GDI measurement; its pixels are
            // never read.
            using (Bitmap bitmap = new Bitmap(8, 8))
            {
                using (Graphics gp = Graphics.FromImage(bitmap))
                {
                    // The HDC locks gp until ReleaseHdc below, so no GDI+ drawing may happen on gp
                    // in between.
                    IntPtr hdc = gp.GetHdc();
                    IntPtr hFont = Win32.CreateFontIndirect(ref logFont);
                    // The previous font is kept so that it can be selected again before hFont is
                    // deleted, because a font still selected into a DC must not be deleted.
                    IntPtr hOldFont = Win32.SelectObject(hdc, hFont);
                    TEXTMETRIC curMetrics = new TEXTMETRIC();
                    Win32.GetTextMetrics(hdc, ref curMetrics);

                    // Split always yields at least one part, so even empty text gives one line
                    // with a nonzero height.
                    foreach (string text in this.m_Text.Split('\r'))
                    {
                        Size curSize = new Size();
                        if (text != "")
                        {
                            Win32.GetTextExtentPoint32(hdc, text, text.Length, ref curSize);
                        }
                        else
                        {
                            // An empty line is measured as a space to get the font's line height,
                            // and then its width is zeroed, so it adds height but cannot widen the
                            // result.
                            string space = " ";
                            Win32.GetTextExtentPoint32(hdc, space, space.Length, ref curSize);
                            curSize.Width = 0;
                        }

                        // イタリック体は幅をプラスする
                        if (curMetrics.tmItalic != 0)
                        {
                            // Each italic line gains half of the average character width plus the
                            // overhang. With tmAveCharWidth 7 and tmOverhang 0 this adds 3,
                            // because of integer division.
                            curSize.Width += (curMetrics.tmAveCharWidth + curMetrics.tmOverhang) / 2;
                        }
                        size.Width = Math.Max(size.Width, curSize.Width);
                        size.Height += curSize.Height;
                    }

                    // The original font is restored, the created one is deleted and the HDC is
                    // released, in the reverse order of acquisition.
                    Win32.SelectObject(hdc, hOldFont);
                    Win32.DeleteObject(hFont);
                    gp.ReleaseHdc();
                }
            }

            return size;

        }

        /// <summary>
		/// 描画文字列画像のビットマップイメージ
		/// </summary>
		/// <param name="logFont">対応するフォント</param>
		/// <returns></returns>
		private byte[] GetTextImage(LOGFONT logFont)
        {
            byte[] image = null;
            // The size is measured with the same LOGFONT that Draw will use, so the bitmap exactly
            // fits the text Draw renders.
            Size size = GetImageTextSize(logFont);

            // The measured size must be at least 1×1, or the Bitmap constructor throws; the width
            // is 0 when every line is empty.
            using (Bitmap bmp = new Bitmap(size.Width, size.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb))
            {
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    System.Drawing.Brush blackBrush = new SolidBrush(Color.Black);
                    // Black is the "off" value: only pixels that Draw later paints non-black
                    // become set bits.
                    g.FillRectangle(blackBrush, 0, 0, size.Width, size.Height);
                    System.Drawing.Brush whileBrush = new SolidBrush(Color.White);
                    // Draw reads m_X, m_Y and the line colors, so these are swapped out to make it
                    // paint white text at 0,0, and are restored right after the call.
                    Int16 x = m_X, y = m_Y;
                    m_X = m_Y = 0;
                    CAGPColorFgBg line_back = new CAGPColorFgBg();
                    line_back.fg.SetColor(this.graphic_top_data.lineColor.fg.GetColor());
                    line_back.bg.SetColor(this.graphic_top_data.lineColor.bg.GetColor());
                    // A white foreground and a black background make Draw's two blits produce pure
                    // white glyphs on black.
                    this.graphic_top_data.lineColor.fg.SetColor(0xffffff);
                    this.graphic_top_data.lineColor.bg.SetColor(0x000000);
                    // Draw is called on a Graphics created from a fresh bitmap, whose visible clip
                    // starts at 0,0, so with the position zeroed the text lands at the bitmap's
                    // top-left.
                    this.Draw(g); 
                    // The colors and then the position are put back, leaving the layer as it was
                    // before the call.
                    this.graphic_top_data.lineColor.fg.SetColor(line_back.fg.GetColor());
                    this.graphic_top_data.lineColor.bg.SetColor(line_back.bg.GetColor());
                    m_X = x;
                    m_Y = y;
                    blackBrush.Dispose();
                    whileBrush.Dispose();

                    // ビット系列化
                    int stride = ((bmp.Width + 15) / 16) * 2; // byte align
                    // Each row is rounded up to a multiple of 16 pixels, that is, 2 bytes. For
                    // example, width 20 gives (20+15)/16 = 2 words, so 4 bytes per row, and width
                    // 16 gives 2 bytes.
                    image = new byte[stride * bmp.Height];

                    for (int i = 0; i < image.Length; i++)
                    {
                        image[i] = 0x00;
                    }

                    // LockBits gives the raw 24bpp rows. Rows are stepped by data.Stride, which
                    // GDI+ pads to a multiple of 4 bytes, not by Width*3.
                    System.Drawing.Imaging.BitmapData data = 
                            bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height),
                                System.Drawing.Imaging.ImageLockMode.ReadOnly,
                                System.Drawing.Imaging.PixelFormat.Format24bppRgb);

                    int bytes = data.Stride * data.Height;
                    byte[] rgbValues = new byte[bytes];
                    // The locked pixels are copied into managed memory so they can be indexed; the
                    // lock is held until UnlockBits below.
                    System.Runtime.InteropServices.Marshal.Copy(data.Scan0, rgbValues, 0, bytes);

                    for (int h = 0; h < bmp.Height; h++)
                    {
                        int curPos = h * data.Stride;
                        for (int w = 0; w < bmp.Width; w++)
                        {
                            int curPosData = curPos + w * 3; // RGB

                            // Only the first byte of each 24bpp pixel, the blue channel in GDI+'s
                            // BGR order, is read. On this black-and-white image any nonzero value
                            // counts as a text pixel.
                            int val = rgbValues[curPosData];
                            if (val != 0)
                            {
                                // Pixel w goes to byte w/8 of its row at bit w%8, least
                                // significant bit first. For example, w = 10 goes to byte 1, bit
                                // 2, mask 0x04.
                                int curIndex = w / 8;
                                int curBit = w - (curIndex * 8);
                                // LSB to MSB
                                image[stride * h + curIndex] |= (byte)(1 << curBit);
                            }
                        }
                    }

                    bmp.UnlockBits(data);
                }
            }

            // Rows run top to bottom, stride bytes each, and the pad bits are left at 0.
            return image;

        }

        public override void Write(System.IO.BinaryWriter writer)
        {
            // 文字列フォントを画像化する
            LOGFONT logFont = GetLogFont();
            // size and image come from the same LOGFONT, so the width and height written below
            // describe exactly the packed image bytes.
            Size size = GetImageTextSize(logFont);
            byte[] image = GetTextImage(logFont);

            this.graphic_top_data.data_size = 0;

            // 画像データの算出
            graphic_top_data.data_size = this.graphic_top_data.GetDataSize();
            // The constants added from here on total 42 bytes. The text field and the image length
            // are added on top of the header size that GetDataSize reports.
            this.graphic_top_data.data_size += 4;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 1;
            this.graphic_top_data.data_size += 1;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            // The text field takes two bytes per char plus two, the same value written as its
            // length before the text; for example, "AB" gives 6.
            this.graphic_top_data.data_size += (UInt32)(this.m_Text.Length * 2 + 2);
            this.graphic_top_data.data_size += 2;
            this.graphic_top_data.data_size += 2;
            // The image length is stride × height from GetTextImage; for example, width 20 and
            // height 16 give 4 × 16 = 64.
            this.graphic_top_data.data_size += (UInt32)(image.Length);
            this.graphic_top_data.data_size += 4;

            // The header is written only after data_size is fully computed, because data_size is
            // one of its fields.
            this.graphic_top_data.Write(writer);
            writer.Write((Byte)0x02);       // プラグイン独自データ(2byte) テキスト
            // The file codes are left 0, right 1 and center 2, the same order as NativeMethods'
            // ALIGN_ constants, so m_Align 1 and 2 swap here. Any other value is written as left.
            switch (this.m_Align)
            {
                case 0: writer.Write((Byte)0x00); break;        // 左揃え
                case 1: writer.Write((Byte)0x02); break;        // 中央揃え
                case 2: writer.Write((Byte)0x01); break;        // 右揃え
                default: writer.Write((Byte)0x00); break;
            }
            writer.Write((Byte)0x00);       // シャドー ON/OFF
            writer.Write((Byte)0x00);       // 網掛け・網がかかっているときは0x01他は0x00
            writer.Write((Int16)0x0000);    // 横位置間隔 テキストの各文字間隔
            writer.Write((Int16)0x0000);    // 縦位置の間隔 テキストの行間隔
            writer.Write((Int16)0x0000);    // シャドー X の位置
            writer.Write((Int16)0x0000);    // シャドー Y の位置
            writer.Write((Int16)0x0000);    // シャドーの色
            UInt16 flg = 0;                 // 文字装飾フラグ
            writer.Write((Int16)flg);
            Byte bPre = 0;
            writer.Write((Byte)bPre);
            writer.Write((Byte)0x00);       // 網掛けパターン 128：白　129：黒　(予想　ソフマニュ参照
            writer.Write((Int16)0x0000);    // 空白情報        
            // m_X and m_Y are written here as the text start, and again as the top-left of the
            // bound rectangle below.
            writer.Write((Int16)m_X);       // 実テキスト始点位置
            writer.Write((Int16)m_Y);       // 実テキスト始点位置
            // GetBoundRect re-measures the text and returns an inclusive rectangle.
            CRect rect = GetBoundRect();
            writer.Write((Int16)rect.Left);     // テキスト表示領域 左
            writer.Write((Int16)rect.Top);      // テキスト表示領域 上
            writer.Write((Int16)rect.Right);    // テキスト表示領域 右
            writer.Write((Int16)rect.Bottom);   // テキスト表示領域 下
            writer.Write((Int16)(m_Text.Length * 2 + 2));   // コメントの文字数
            // The bytes come from IOUtils.StrToBytes; data_size and the length field both assume
            // they are Length*2+2 bytes long.
            byte[] textBytes = IOUtils.StrToBytes(this.m_Text);
            writer.Write(textBytes);
            // 画像の大きさ
            writer.Write((Int16)size.Width);
            writer.Write((Int16)size.Height);
            // 画像データ
            writer.Write(image);

            // The constants added to data_size are 4 more than the fixed bytes written from the
            // 0x02 byte through the image size fields, so the sum covers this int. The marker
            // bytes and the font block that follow are outside it.
            writer.Write(0x00000000);
            writer.Write((Byte)0x1b);
            writer.Write((Byte)0x65);
            writer.Write(0x00000064);
            writer.Write((Byte)0x7f);
            writer.Write((Byte)0x74);
            // The LOGFONT fields follow in declaration order, each written with the BinaryWriter
            // overload for its declared type.
            writer.Write(logFont.lfHeight);
            writer.Write(logFont.lfWidth);
            writer.Write(logFont.lfEscapement);
            writer.Write(logFont.lfOrientation);
            writer.Write(logFont.lfWeight);
            writer.Write(logFont.lfItalic);
            writer.Write(logFont.lfUnderline);
            writer.Write(logFont.lfStrikeOut);
            writer.Write(logFont.lfCharSet);
            writer.Write(logFont.lfOutPrecision);
            writer.Write(logFont.lfClipPrecision);
            writer.Write(logFont.lfQuality);
            writer.Write(logFont.lfPitchAndFamily);
            byte[] bytes = IOUtils.StrToBytes(logFont.lfFaceName);
            writer.Write(bytes);
            // The face name is zero-padded to 64 bytes. If its encoded bytes are 64 or more, cnt
            // is zero or negative and no padding is written.
            int cnt = 64 - bytes.Length;
            for (int i = 0; i < cnt; i++)
            {
                writer.Write((Byte)0x00);
            }
        }

        public override void Draw(System.Drawing.Graphics g)
        {
            // sx and sy, the visible clip's top-left, are subtracted from m_X and m_Y when
            // blitting onto the raw HDC below.
            System.Drawing.RectangleF visibleRange = g.VisibleClipBounds;
            int sx = (int)visibleRange.Left;
            int sy = (int)g.VisibleClipBounds.Top;

            // 文字列のフォントサイズの算出
            LOGFONT logFont = GetLogFont();
            // This one size sets both the background rectangle and the mask bitmap, which is what
            // lets GetTextImage's bitmap receive the whole mask.
            Size size = GetImageTextSize(logFont);

            // 背景色描画矩形領域
            if (this.graphic_top_data.lineColor.bg.IsTransparent() == false)
            {
                // The background fill uses Graphics coordinates directly and is skipped when the
                // background color is transparent.
                System.Drawing.Brush blackBrush = new SolidBrush(this.graphic_top_data.lineColor.bg.GetDisplayColor());
                g.FillRectangle(blackBrush, this.m_X, this.m_Y, size.Width, size.Height);
                blackBrush.Dispose();
            }

            // 文字色のRGB
            Int32 color = this.graphic_top_data.lineColor.fg.GetDisplayColorRGB();

            // HDC 
            IntPtr hDC = g.GetHdc();
            // A memory DC compatible with the target holds the mask. Selecting a monochrome bitmap
            // into it makes every drawn pixel either 0 or 1.
            IntPtr curDC = Win32.CreateCompatibleDC(hDC);
            // One plane and one bit per pixel give a monochrome bitmap of the text block's size.
            IntPtr hMemoryBmp = Win32.CreateBitmap(size.Width, size.Height, 1, 1, IntPtr.Zero);
            Win32.SelectObject(curDC, hMemoryBmp);
            // A new bitmap's bits are undefined, and TextOut fills only the cells it draws, so the
            // whole mask is cleared to 0 bits first.
            Win32.BitBlt(curDC, 0, 0, size.Width, size.Height, curDC, 0, 0, Win32.BLACKNESS);

            // This is the same LOGFONT as in GetImageTextSize, so the line heights measured here
            // match the block size.
            IntPtr hFont = Win32.CreateFontIndirect(ref logFont);
            IntPtr hOldFont = Win32.SelectObject(curDC, hFont);

            // White text on black in a monochrome DC maps glyph pixels to 1 and everything else to
            // 0.
            Win32.SetTextColor(curDC, 0x00FFFFFF);          //!< 文字列色は白
            Win32.SetBkColor(curDC, 0x00000000);
            // Mode 2 is OPAQUE, so each TextOut also paints its cell with the black background and
            // keeps those bits 0.
            Int32 dw = Win32.SetBkMode(curDC, 2);

            // With alignment 0, x and y are the top-left of each line's cell.
            Win32.SetTextAlign(curDC, 0); // TA_LEFT


            char nextLine = '\r';

            // マスクイメージ
            int y = 0;
            // curSize is the whole block's size, and each line is aligned against its width.
            Size curSize = GetImageTextSize(logFont);
            foreach (string curLine in this.m_Text.Split(nextLine))
            {
                Size curTextSize = new Size();
                if (curLine != "")
                {
                    Win32.GetTextExtentPoint32(curDC, curLine, curLine.Length, ref curTextSize);
                }
                else
                {
                    // Empty lines use a space's height and zero width, as in GetImageTextSize, so
                    // y advances the same way.
                    string space = " ";
                    Win32.GetTextExtentPoint32(curDC, space, space.Length, ref curTextSize);
                    curTextSize.Width = 0;
                }

                int x;
                // Center (1) offsets the line by half the spare width and right (2) by all of it;
                // for example, with a block of 100 and a line of 60, center gives 20 and right
                // gives 40. Any other value draws the line at 0.
                switch (m_Align)
                {
                    case 1:
                        x = (curSize.Width - curTextSize.Width) / 2;
                        break;

                    case 2:
                        x = curSize.Width - curTextSize.Width;
                        break;

                    default:
                        x = 0;
                        break;
                }


                // Each line is drawn at y, and then y advances by that line's height, so the lines
                // stack in order.
                Win32.TextOut(curDC, x, y, curLine, curLine.Length);

                y += curTextSize.Height;
            }
            // Font色の背景をクリア
            Win32.SetTextColor(hDC, 0xFFFFFF);
            // In a blit from monochrome to color, 0 source bits take the destination's text color
            // and 1 bits its background color. Here that is white outside the glyphs and black on
            // them.
            Win32.SetBkColor(hDC, 0x000000);
            // SRCAND keeps destination pixels where the mask is 0 and clears them to black under
            // glyph pixels.
            Win32.BitBlt(hDC,
                                    (int)(m_X - sx), (int)(m_Y - sy), size.Width, size.Height,
                                    curDC, 0, 0, Win32.SRCAND);

            // 実データ形成
            Win32.SetTextColor(hDC, 0x000000);
            // Now 0 bits become black and 1 bits become the font color, so the SRCPAINT (OR) pass
            // leaves the background untouched and fills the black holes from the first pass with
            // the font color.
            Win32.SetBkColor(hDC, color);
            Win32.BitBlt(hDC,
                                    (int)(m_X - sx), (int)(m_Y - sy), size.Width, size.Height,
                                    curDC, 0, 0, Win32.SRCPAINT);

            // The font is selected back before it is deleted, and the memory DC is deleted before
            // its bitmap, so the bitmap is no longer selected when it is freed.
            Win32.SelectObject(curDC, hOldFont);
            Win32.DeleteObject(hFont);
            Win32.DeleteDC(curDC);
            Win32.DeleteObject(hMemoryBmp);
            // ReleaseHdc comes last; until it is called, the Graphics cannot be used for GDI+
            // drawing.
            g.ReleaseHdc();
        }

        /// <summary>
        /// このレイヤのLOGFONT属性を取得する
        /// </summary>
        /// <returns></returns>
        private LOGFONT GetLogFont()
        {
            LOGFONT logFont = new LOGFONT();
            // A negative lfHeight asks GDI to match the character height, not the cell height, to
            // m_FontSize in logical units; for example, 16 becomes -16.
            logFont.lfHeight = -this.m_FontSize;
            logFont.lfWidth = 0;
            logFont.lfEscapement = 0;
            logFont.lfOrientation = 0;

            // 太字
            if (this.m_bBold == true)
            {
                logFont.lfWeight = Win32.FW_BOLD;
            }
            else
            {
                logFont.lfWeight = Win32.FW_NORMAL;
            }

            // 斜体
            if (this.m_bItalic == true)
            {
                logFont.lfItalic = 1;
            }
            else
            {
                logFont.lfItalic = 0;
            }

            logFont.lfUnderline = 0;
            logFont.lfStrikeOut = 0;
            logFont.lfCharSet = 1;          // DEFAULT_CHARSET
            logFont.lfOutPrecision = 0;     // OUT_DEFAULT_PRECIS
            logFont.lfClipPrecision = 0;    // CLIP_DEFAULT_PRECIS
            logFont.lfQuality = 0;          // DEFAULT_QUALITY
            logFont.lfPitchAndFamily = 0;   // DEFAULT_PITCH | FF_DONTCARE
            logFont.lfFaceName = m_FontName;
            return logFont;
        }
        /// <summary>
        /// フォントサイズをポイントからドット単位に変換する
        /// </summary>
        /// <param name="pointSize"></param>
        /// <returns></returns>
        private int FontSizePointToDot(int pointSize)
        {
            Size size = new Size(0, 0);
            using (Bitmap bitmap = new Bitmap(8, 8))
            {
                using (Graphics g = Graphics.FromImage(bitmap))
                {
                    IntPtr hdc = g.GetHdc();
                    int LOGPIXELSX = 90;
                    // MulDiv multiplies and divides with a 64-bit intermediate and rounds; for
                    // example, 12 points with 96 from GetDeviceCaps give 16.
                    int dotSize = Win32.MulDiv(pointSize, Win32.GetDeviceCaps(hdc, LOGPIXELSX), 72);
                    g.ReleaseHdc();
                    return dotSize;
                }
            }
        }

        /// <summary>
        /// フォントサイズをドットからポイント単位に変換する
        /// </summary>
        /// <param name="dotSize"></param>
        /// <returns></returns>
        private int FontSizeDotToPoint(int dotSize)
        {
            Size size = new Size(0, 0);
            using (Bitmap bitmap = new Bitmap(8, 8))
            {
                using (Graphics g = Graphics.FromImage(bitmap))
                {
                    IntPtr hdc = g.GetHdc();
                    int LOGPIXELSX = 90;
                    long sizePerInch = Win32.GetDeviceCaps(hdc, LOGPIXELSX);
                    double pointSize = 0;
                    // The result is 72·dotSize divided by the device value, made non-negative,
                    // then rounded by adding 0.5 and truncating. For example, 16 or -16 at 96
                    // gives 12, then 12.5, then 12.
                    pointSize = 72 * dotSize;
                    pointSize /= sizePerInch;
                    pointSize *= -1;
                    if (pointSize < 0)
                    {
                        pointSize *= -1;
                    }
                    pointSize += 0.5;
                    g.ReleaseHdc();
                    int tSize = (int)pointSize;
                    if (tSize < 0) tSize = -tSize;
                    return tSize;
                }
            }
        }

        /// <summary>
        /// レイヤが描画指定している領域を取得する
        /// </summary>
        /// <returns></returns>
        public override CRect GetBoundRect()
        {
            LOGFONT logFont = GetLogFont();
            Size size = GetImageTextSize(logFont);
            // Right and Bottom are inclusive, hence the -1; for example, m_X 10 with width 30
            // gives Left 10 and Right 39.
            return new CRect(m_X, m_Y, m_X + size.Width - 1, m_Y + size.Height - 1);
        }

        #region 設定値の属性変更系
        /// <summary>
        /// 表示テキストの設定を行う
        /// </summary>
        /// <param name="text"></param>
        public void SetText(string text, int lang_id)
        {
            // Nothing else has to be recomputed here, because every size is measured again on each
            // call.
            m_Text = text;
            m_LangID = lang_id;
        }

        /// <summary>
        /// 表示テキストの取得を行う
        /// </summary>
        /// <param name="text"></param>
        public void GetText(ref string text, ref int lang_id)
        {
            text = m_Text;
            lang_id = m_LangID;
        }

        /// <summary>
        /// 太字の設定を行う
        /// </summary>
        /// <param name="bBold"></param>
        public void SetBold(bool bBold)
        {
            m_bBold = bBold;
        }

        /// <summary>
        /// 太字の取得を行う
        /// </summary>
        /// <returns></returns>
        public bool GetBold()
        {
            return m_bBold;
        }

        /// <summary>
        /// 斜体の設定を行う
        /// </summary>
        /// <param name="bItalic"></param>
        public void SetItalic(bool bItalic)
        {
            m_bItalic = bItalic;
        }

        /// <summary>
        /// 斜体の取得を行う
        /// </summary>
        /// <returns></returns>
        public bool GetItalic()
        {
            return m_bItalic;
        }
        /// <summary>
        /// フォントサイズの設定を行う
        /// </summary>
        /// <param name="fontSize"></param>
        public void SetFontSize(int fontSize)
        {
            m_FontSize = fontSize;

            // A fixed 96 dpi converts between the stored pixel height and points; no device is
            // queried here.
            double dpi = 96f; // 96

            // This rounds pixels to points; for example, 16 px gives 16*72/96 = 12, then 12.5
            // floored, which is 12 pt.
            int scrFontSize = (int)Math.Floor((double)m_FontSize * 72f / dpi + 0.5f);

            if (scrFontSize < 8)
            {
                // Below 8 pt the size is raised to the pixel height for 8 pt, floor(10.67+0.5) =
                // 11. Rechecking gives floor(8.25+0.5) = 8 pt.
                m_FontSize = (int)Math.Floor(8f * dpi / 72f + 0.5f);
                scrFontSize = (int)Math.Floor((double)m_FontSize * 72f / dpi + 0.5f);
                if (scrFontSize < 8)
                {
                    // One pixel is added if rounding still lands below 8 pt, so the stored size
                    // never maps under the minimum.
                    m_FontSize++;
                }
            }
            else
            {
                if (1638 < scrFontSize)
                {
                    // Above 1638 pt the size is cut to floor(2184+0.5) = 2184 px, which maps back
                    // to exactly 1638 pt; for example, 3000 px (2250 pt) becomes 2184.
                    m_FontSize = (int)Math.Floor(1638f * dpi / 72f + 0.5f);
                    scrFontSize = (int)Math.Floor((double)m_FontSize * 72f / dpi + 0.5f);
                    if (1638 < scrFontSize)
                    {
                        m_FontSize--;
                    }
                }
            }
        }

        /// <summary>
        /// フォントサイズの取得
        /// </summary>
        /// <returns></returns>
        public int GetFontSize()
        {
            return m_FontSize;
        }

        /// <summary>
        /// 文字列の描画開始位置を設定する
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        public void SetPosition(int x, int y)
        {
            // This uses the same Int16 narrowing as the constructor, with no clamping.
            this.m_X = (Int16)x;
            this.m_Y = (Int16)y;
        }

        /// <summary>
        /// 文字列の描画開始位置を取得する
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        public void GetPosition(ref int x, ref int y)
        {
            x = this.m_X;
            y = this.m_Y;
        }

        public void SetAlign(int align)
        {
            // There is no range check here; Draw and Write treat values other than 1 and 2, and
            // other than 0 to 2, as left.
            this.m_Align = align;
        }

        public int GetAlign(int align)
        {
            return this.m_Align;
        }

        public override bool IsAvailableObject()
        {
            char nextLine = '\r';
            // The result is true only if some '\r'-separated line has characters: "", "\r" and
            // "\r\r" give false, while "\rA" gives true.
            foreach (string line in this.m_Text.Split(nextLine))
            {
                if (line != "")
                {
                    return true;
                }
            }
            return false;
        }
        #endregion

        /// <summary>
        /// These are the GDI and kernel32 imports and the raster-operation and font-weight
        /// constants used for measuring and drawing.
        /// </summary>
        [System.Security.SuppressUnmanagedCodeSecurity]
        private class Win32
        {
            public const int SRCCOPY = 0xCC0020;
            public const int SRCPAINT = 0xEE0086;
            public const int SRCAND = 0x008800C6;
            public const int SRCINVERT = 0x00660046;
            public const int SRCERASE = 0x00440328;
            public const int NOTSRCCOPY = 0x00330008;
            public const int NOTSRCERASE = 0x001100A6;
            public const int MERGECOPY = 0x00C000CA;
            public const int MERGEPAINT = 0x00BB0226;
            public const int PATCOPY = 0x00F00021;
            public const int PATPAINT = 0x00FB0A09;
            public const int PATINVERT = 0x005A0049;
            public const int DSTINVERT = 0x00550009;
            /// <summary>
            /// BLACKNESS ignores the source and fills the destination with 0 bits, which lets Draw
            /// pass curDC as both source and destination.
            /// </summary>
            public const int BLACKNESS = 0x00000042;
            public const int WHITENESS = 0x00FF0062;

            public const int FW_DONTCARE = 0;
            public const int FW_THIN = 100;
            public const int FW_EXTRALIGHT = 200;
            public const int FW_LIGHT = 300;
            public const int FW_NORMAL = 400;
            public const int FW_MEDIUM = 500;
            public const int FW_SEMIBOLD = 600;
            public const int FW_BOLD = 700;
            public const int FW_EXTRABOLD = 800;
            public const int FW_HEAVY = 900;

            [DllImport("gdi32.dll", SetLastError = true)]
            public static extern bool BitBlt(IntPtr hdc, int nXDest, int nYDest, int nWidth, int nHeight,
            IntPtr hdcSrc, int nXSrc, int nYSrc, int dwRop);
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            public static extern IntPtr CreateCompatibleDC(IntPtr hDC);
            [DllImport("gdi32.dll")]
            [return: MarshalAsAttribute(UnmanagedType.Bool)]
            public static extern bool DeleteDC(IntPtr hDC);
            [DllImport("gdi32.dll")]
            public static extern IntPtr CreateBitmap(int nWidth, int nHeight, uint cPlanes, uint cBitsPerPel, IntPtr lpvBits);
            [DllImport("gdi32.dll", ExactSpelling = true, CharSet = CharSet.Unicode)]
            [return: MarshalAsAttribute(UnmanagedType.Bool)]
            public static extern bool DeleteObject(IntPtr hObject);
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            public static extern IntPtr SelectObject(IntPtr hDC, IntPtr hObject);
            /// <summary>
            /// The string is marshalled as UTF-16 with an explicit count, so callers pass the char
            /// count as cnt.
            /// </summary>
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            [return: MarshalAsAttribute(UnmanagedType.Bool)]
            public static extern bool GetTextExtentPoint32(IntPtr hDC, [MarshalAsAttribute(UnmanagedType.LPWStr)]
        string str, int cnt, ref Size size);
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            public static extern IntPtr CreateFontIndirect(ref LOGFONT lplf);
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            [return: MarshalAsAttribute(UnmanagedType.Bool)]
            public static extern bool GetTextMetrics(IntPtr hdc, ref TEXTMETRIC lptm);
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            public static extern int SetTextColor([InAttribute()] IntPtr hdc, int crColor);
            [DllImport("gdi32.dll", SetLastError = true)]
            public static extern int SetBkColor([InAttribute()] IntPtr hdc, int color);
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            public static extern int SetBkMode(IntPtr hdc, int iBkMode);
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            public static extern int GetDeviceCaps(IntPtr hDC, int nIndex);
            [DllImport("Kernel32.dll", CharSet = CharSet.Unicode)]
            public static extern int MulDiv(int nNumber, int nNumerator, int nDenominator);
            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            [return: MarshalAsAttribute(UnmanagedType.Bool)]
            public static extern bool TextOut(IntPtr hDC, int x, int y,
                [MarshalAsAttribute(UnmanagedType.LPWStr)] string str, int cnt);

            [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
            public static extern UInt32 SetTextAlign(IntPtr hDC, UInt32 fMode);
        }

        /// <summary>
        /// マスク画像作成用DLL(0x0010API)
        /// </summary>
        [System.Security.SuppressUnmanagedCodeSecurity]
        private class NativeMethods
        {
            /// <summary>
            /// These are the alignment codes passed to FontEX.dll; right is 1 and center 2, the
            /// same order as Write's alignment byte.
            /// </summary>
            public const int ALIGN_LEFT = 0;
            public const int ALIGN_RIGHT = 1;
            public const int ALIGN_CENTER = 2;

            public const int FLAGS_EMBOSSED = 0x400;
            public const int FLAGS_ENGRAVED = 0x800;
            public const int FLAGS_OUTLINED = 0x1000;
            /// <summary>
            /// This is the complement of the three effect flags, so ANDing a mode with it clears
            /// the embossed, engraved and outlined bits.
            /// </summary>
            public const int FLAGS_NO_EFFECT = ~(0x400 | 0x800 | 0x1000);


            [DllImport("FontEX.dll", EntryPoint = "DrawAGFAText", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
            public static extern void DrawAGFAText(IntPtr handle, int x, int y, int size, string text, IntPtr hdc);
            /// <summary>
            /// InitAGFAText returns the IntPtr handle that the other FontEX.dll imports take as
            /// their first argument.
            /// </summary>
            [DllImport("FontEX.dll", EntryPoint = "InitAGFAText", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
            public static extern IntPtr InitAGFAText(IntPtr ptr);
            [DllImport("FontEX.dll", EntryPoint = "TermAGFAText", CallingConvention = CallingConvention.Cdecl)]
            public static extern bool TermAGFAText(IntPtr handle);
            [DllImport("FontEX.dll", EntryPoint = "SetFgColor", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetFgColor(IntPtr handle, long fg);
            [DllImport("FontEX.dll", EntryPoint = "SetBgColor", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetBgColor(IntPtr handle, long bg);
            [DllImport("FontEX.dll", EntryPoint = "SetTransparent", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetTransparent(IntPtr handle, bool trans);
            [DllImport("FontEX.dll", EntryPoint = "SetSpace", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetSpace(IntPtr handle, int space);
            [DllImport("FontEX.dll", EntryPoint = "SetAlign", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetAlign(IntPtr handle, int align);
            [DllImport("FontEX.dll", EntryPoint = "SetRotate", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetRotate(IntPtr handle, int rotate);
            [DllImport("FontEX.dll", EntryPoint = "SetVertical", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetVertical(IntPtr handle, bool vert);
            [DllImport("FontEX.dll", EntryPoint = "SetEffect", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetEffect(IntPtr handle, long mode);
            [DllImport("FontEX.dll", EntryPoint = "SetBold", CallingConvention = CallingConvention.Cdecl)]
            public static extern void SetBold(IntPtr handle, bool bold);
            [DllImport("FontEX.dll", EntryPoint = "GetAGFATextDrawSize", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
            public static extern void GetAGFATextDrawSize(IntPtr handle, string text, int size, out int x, out int y);
            [DllImport("FontEX.dll", EntryPoint = "GetAGFATextSizeFromAreaSize", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
            public static extern void GetAGFATextSizeFromAreaSize(IntPtr handle, string text, int width, int height, bool chkHeight, out int font_size);
            [DllImport("FontEX.dll", EntryPoint = "GetFontWeight", CallingConvention = CallingConvention.Cdecl)]
            public static extern byte GetFontWeight(IntPtr handle, int hsize, bool isBold);

            /// <summary>
            /// The private constructor keeps this holder of static imports from being instantiated.
            /// </summary>
            private NativeMethods()
            {
            }
        }
    }

    
}
