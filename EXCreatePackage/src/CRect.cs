using System;

namespace EXCreatePackage
{
    /// <summary>
    /// A rectangle in the manner of the Windows CRect: Right and Bottom lie one past the area, so
    /// Width() is Right - Left and Height() is Bottom - Top.
    /// </summary>
    public class CRect
    {
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;

        public CRect()
        {
        }

        public CRect(int left, int top, int right, int bottom)
        {
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
        }

        public int Width()
        {
            return Right - Left;
        }

        public int Height()
        {
            return Bottom - Top;
        }

        /// <summary>
        /// Swaps the sides so that Left &lt;= Right and Top &lt;= Bottom.
        /// </summary>
        public void NormalizeRect()
        {
            if (Left > Right) { int t = Left; Left = Right; Right = t; }
            if (Top > Bottom) { int t = Top; Top = Bottom; Bottom = t; }
        }

        /// <summary>
        /// Sets this rectangle to the smallest one holding both, each taken normalized. A rectangle
        /// of no width or height still counts, so the bounds of points grow as points are added.
        /// </summary>
        public void UnionRect(CRect rect1, CRect rect2)
        {
            Left = Math.Min(Math.Min(rect1.Left, rect1.Right), Math.Min(rect2.Left, rect2.Right));
            Top = Math.Min(Math.Min(rect1.Top, rect1.Bottom), Math.Min(rect2.Top, rect2.Bottom));
            Right = Math.Max(Math.Max(rect1.Left, rect1.Right), Math.Max(rect2.Left, rect2.Right));
            Bottom = Math.Max(Math.Max(rect1.Top, rect1.Bottom), Math.Max(rect2.Top, rect2.Bottom));
        }
    }
}
