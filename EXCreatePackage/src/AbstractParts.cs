/*
 * Defines the shared base for drawable shape parts. Each part owns one CAGPGraphTop record that
 * holds its line colors, fill colors, line pattern, fill pattern and object type, and the color
 * and pattern accessors here read and write that record directly. Subclasses supply the plugin ID,
 * binary serialization, drawing and bounds. IsAvailableObject decides whether a part counts as
 * visible, and ShapeGroup uses it to skip parts when writing.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Drawing;

namespace EXCreatePackage{
    namespace Parts {

        /// <summary>
        /// ExpandableObjectConverter lets a PropertyGrid expand a part into its public members.
        /// </summary>
        [TypeConverter(typeof(System.ComponentModel.ExpandableObjectConverter))]
        public abstract class AbstractParts {
            // Graphic data
            public CAGPGraphTop graphic_top_data;

            /// <summary>
            /// The record is created here because base constructors run first, so subclass
            /// constructors can set fields on it, as ShapeLine does with object_type.
            /// </summary>
            public AbstractParts(){
                graphic_top_data = new CAGPGraphTop();
            }

            public virtual void SetFgColor(uint color) {
                graphic_top_data.lineColor.fg.SetColor(color);
            }
            public virtual void SetBgColor(uint color) {
                graphic_top_data.lineColor.bg.SetColor(color);
            }
            public virtual void SetFillFgColor(uint color) {
                graphic_top_data.fillColor.fg.SetColor(color);
            }
            public virtual void SetFillBgColor(uint color) {
                graphic_top_data.fillColor.bg.SetColor(color);
            }
            public virtual uint GetFgColor() {
                return graphic_top_data.lineColor.fg.GetColor();
            }
            public virtual uint GetBgColor() {
                return graphic_top_data.lineColor.bg.GetColor();
            }
            public virtual uint GetFillFgColor() {
                return graphic_top_data.fillColor.fg.GetColor();
            }
            public virtual uint GetFillBgColor() {
                return graphic_top_data.fillColor.bg.GetColor();
            }
            /// <summary>
            /// With object_type 76, the part is unavailable when its line foreground is
            /// transparent. With 65, oval, polygon or 82, it is unavailable only when both the line
            /// foreground and the fill foreground are transparent. Any other type is always
            /// available.
            /// </summary>
            public virtual bool IsAvailableObject() {
                bool bRet = true;
                if (graphic_top_data.object_type == 76) {
                    if (graphic_top_data.lineColor.fg.IsTransparent()) {
                        bRet = false;
                    }
                } else if
                           (
                                graphic_top_data.object_type == 65 ||
                                graphic_top_data.object_type == GRAPHIC_OBJ_TYPE.GRAPHIC_TYPE_OVAL ||
                                graphic_top_data.object_type == GRAPHIC_OBJ_TYPE.GRAPHIC_TYPE_POLYGON ||
                                graphic_top_data.object_type == 82
                           ) {
                    if (graphic_top_data.lineColor.fg.IsTransparent() && graphic_top_data.fillColor.fg.IsTransparent()) {
                        bRet = false;
                    }
                }
                return bRet;
            }
            public void SetLinePattern(Byte pattern, Byte width) {
                graphic_top_data.agpLineType.lineType = pattern;
                graphic_top_data.agpLineType.lineWidth = width;
            }
            public void GetLinePattern(ref Byte pattern, ref Byte width) {
                pattern = graphic_top_data.agpLineType.lineType;
                width = graphic_top_data.agpLineType.lineWidth;
            }
            /// <summary>
            /// Only the low 8 bits are stored, so 0x1FF is read back as 0xFF.
            /// </summary>
            public void SetFillPattern(UInt32 pattern) {
                graphic_top_data.fillPattern.patternType = (byte)pattern;
            }
            public UInt32 GetFillPattern() {
                return graphic_top_data.fillPattern.patternType;
            }
            /// <summary>
            /// Browsable(false) keeps this property out of a PropertyGrid.
            /// </summary>
            [Browsable(false)]
            public abstract UInt16 PluginID{
                get;
            }
            /// <summary>
            /// ShapeGroup.Write measures the stream position before and after this call, so
            /// everything an override writes counts as the part's length.
            /// </summary>
            public abstract void Write(BinaryWriter writer);
            public abstract void Draw(Graphics g);
            public abstract CRect GetBoundRect();
        }
    }
}
