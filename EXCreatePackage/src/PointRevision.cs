using System.Drawing;

namespace EXCreatePackage
{
    namespace Parts
    {
        /// <summary>
        /// A line point and whether ShapeLine drops it when it rebuilds its point list.
        /// </summary>
        public class PointRevision
        {
            public Point point;
            public bool bRemove;
        }
    }
}
