// Stands in for Visio's shape geometry (Visio is not to be had here): the transform from a
// shape's local coordinates to its parent and the page, 1-D endpoints kept in step with the
// transform, Paths/Path with their points, and the image an imported shape exports.

using System;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Visio
{
    public sealed partial class Shape
    {
        private System.Drawing.Bitmap image;
        private bool keepingInStep;

        /// <summary>The number of geometry sections.</summary>
        public short GeometryCount
        {
            get { return (short)geometry.Count; }
        }

        /// <summary>One Path for each geometry section that shows (NoShow 0), in section order.</summary>
        public Paths Paths
        {
            get
            {
                var paths = new List<Path>();
                foreach (Section section in geometry)
                {
                    if (section.Rows[0].Cells[(short)VisCellIndices.visCompNoShow].ResultIU == 0)
                    {
                        paths.Add(new Path(this, section));
                    }
                }
                return new Paths(paths);
            }
        }

        /// <summary>
        /// Maps a point in the shape's local coordinates to the page, through every enclosing group.
        /// A page's or document's sheet maps every point to itself.
        /// </summary>
        public void XYToPage(double x, double y, out double xPage, out double yPage)
        {
            double xParent, yParent;
            LocalToParent(x, y, out xParent, out yParent);
            if (group != null)
            {
                group.XYToPage(xParent, yParent, out xPage, out yPage);
            }
            else
            {
                xPage = xParent;
                yPage = yParent;
            }
        }

        /// <summary>Writes an imported image to FileName, in the format its extension names.</summary>
        public void Export(string FileName)
        {
            if (image == null)
            {
                throw new NotSupportedException("Only an imported image can be exported.");
            }
            image.Save(FileName, ImageFormatFor(FileName));
        }

        /// <summary>(x - LocPinX, y - LocPinY) rotated by Angle, plus (PinX, PinY).</summary>
        internal void LocalToParent(double x, double y, out double xParent, out double yParent)
        {
            if (IsSheet)
            {
                xParent = x;
                yParent = y;
                return;
            }
            double angle = XForm(VisCellIndices.visXFormAngle);
            double dx = x - XForm(VisCellIndices.visXFormLocPinX);
            double dy = y - XForm(VisCellIndices.visXFormLocPinY);
            xParent = XForm(VisCellIndices.visXFormPinX) + dx * Math.Cos(angle) - dy * Math.Sin(angle);
            yParent = XForm(VisCellIndices.visXFormPinY) + dx * Math.Sin(angle) + dy * Math.Cos(angle);
        }

        /// <summary>The box (0,0)-(Width,Height) in the parent's coordinates, as min/max.</summary>
        internal void BoundsInParent(ref double minX, ref double minY, ref double maxX, ref double maxY)
        {
            double width = XForm(VisCellIndices.visXFormWidth);
            double height = XForm(VisCellIndices.visXFormHeight);
            double[,] corners = { { 0, 0 }, { width, 0 }, { width, height }, { 0, height } };
            for (int i = 0; i < 4; i++)
            {
                double x, y;
                LocalToParent(corners[i, 0], corners[i, 1], out x, out y);
                minX = Math.Min(minX, x);
                minY = Math.Min(minY, y);
                maxX = Math.Max(maxX, x);
                maxY = Math.Max(maxY, y);
            }
        }

        /// <summary>Sets Width, Height and a centred pin from a box in the parent's coordinates.</summary>
        internal void SetBox(double x1, double y1, double x2, double y2)
        {
            SetXForm(VisCellIndices.visXFormWidth, Math.Abs(x2 - x1));
            SetXForm(VisCellIndices.visXFormHeight, Math.Abs(y2 - y1));
            SetXForm(VisCellIndices.visXFormPinX, (x1 + x2) / 2);
            SetXForm(VisCellIndices.visXFormPinY, (y1 + y2) / 2);
        }

        /// <summary>Appends a row to the last geometry section and gives its cells these formulas.</summary>
        internal void AddGeometryRow(VisRowTags tag, params string[] formulas)
        {
            short section = (short)(VisSectionIndices.visSectionFirstComponent + geometry.Count - 1);
            short row = AddRow(section, (short)VisRowIndices.visRowLast, (short)tag);
            for (short i = 0; i < formulas.Length; i++)
            {
                CellsSRC(section, row, i).Formula = formulas[i];
            }
        }

        /// <summary>Makes the shape a member of newGroup, whose local origin is (originX, originY) in the page.</summary>
        internal void MoveInto(Shape newGroup, double originX, double originY)
        {
            SetXForm(VisCellIndices.visXFormPinX, XForm(VisCellIndices.visXFormPinX) - originX);
            SetXForm(VisCellIndices.visXFormPinY, XForm(VisCellIndices.visXFormPinY) - originY);
            group = newGroup;
            newGroup.members.Add(this);
        }

        internal void SetImage(System.Drawing.Bitmap bitmap)
        {
            image = bitmap;
        }

        internal double XForm(VisCellIndices cell)
        {
            return objectRows[(short)VisRowIndices.visRowXFormOut].Cells[(short)cell].ResultIU;
        }

        internal void SetXForm(VisCellIndices cell, double value)
        {
            objectRows[(short)VisRowIndices.visRowXFormOut].Cells[(short)cell].ResultIU = value;
        }

        /// <summary>
        /// Keeps a 1-D shape's endpoints and transform in step: setting an endpoint recomputes
        /// Width (the length), Angle (the direction) and the pin; setting the transform moves the
        /// endpoints.
        /// </summary>
        internal void OnCellChanged(Cell cell)
        {
            Row endpoints;
            if (keepingInStep || !objectRows.TryGetValue((short)VisRowIndices.visRowXForm1D, out endpoints))
            {
                return;
            }
            keepingInStep = true;
            try
            {
                if (cell.Row == endpoints)
                {
                    TransformFromEndpoints(endpoints);
                }
                else if (cell.Row == objectRows[(short)VisRowIndices.visRowXFormOut])
                {
                    EndpointsFromTransform(endpoints);
                }
            }
            finally
            {
                keepingInStep = false;
            }
        }

        private void TransformFromEndpoints(Row endpoints)
        {
            double beginX = endpoints.Cells[(short)VisCellIndices.vis1DBeginX].ResultIU;
            double beginY = endpoints.Cells[(short)VisCellIndices.vis1DBeginY].ResultIU;
            double endX = endpoints.Cells[(short)VisCellIndices.vis1DEndX].ResultIU;
            double endY = endpoints.Cells[(short)VisCellIndices.vis1DEndY].ResultIU;
            double angle = Math.Atan2(endY - beginY, endX - beginX);
            SetXForm(VisCellIndices.visXFormWidth, Math.Sqrt((endX - beginX) * (endX - beginX) + (endY - beginY) * (endY - beginY)));
            SetXForm(VisCellIndices.visXFormAngle, angle);
            double locPinX = XForm(VisCellIndices.visXFormLocPinX);
            double locPinY = XForm(VisCellIndices.visXFormLocPinY);
            SetXForm(VisCellIndices.visXFormPinX, beginX + locPinX * Math.Cos(angle) - locPinY * Math.Sin(angle));
            SetXForm(VisCellIndices.visXFormPinY, beginY + locPinX * Math.Sin(angle) + locPinY * Math.Cos(angle));
        }

        private void EndpointsFromTransform(Row endpoints)
        {
            double locPinY = XForm(VisCellIndices.visXFormLocPinY);
            double x, y;
            LocalToParent(0, locPinY, out x, out y);
            endpoints.Cells[(short)VisCellIndices.vis1DBeginX].ResultIU = x;
            endpoints.Cells[(short)VisCellIndices.vis1DBeginY].ResultIU = y;
            LocalToParent(XForm(VisCellIndices.visXFormWidth), locPinY, out x, out y);
            endpoints.Cells[(short)VisCellIndices.vis1DEndX].ResultIU = x;
            endpoints.Cells[(short)VisCellIndices.vis1DEndY].ResultIU = y;
        }

        private static System.Drawing.Imaging.ImageFormat ImageFormatFor(string fileName)
        {
            switch (System.IO.Path.GetExtension(fileName).ToLowerInvariant())
            {
                case ".bmp":
                    return System.Drawing.Imaging.ImageFormat.Bmp;
                case ".jpg":
                case ".jpeg":
                    return System.Drawing.Imaging.ImageFormat.Jpeg;
                case ".gif":
                    return System.Drawing.Imaging.ImageFormat.Gif;
                default:
                    return System.Drawing.Imaging.ImageFormat.Png;
            }
        }
    }

    /// <summary>The paths of a shape, 1-based.</summary>
    public sealed class Paths
    {
        private readonly List<Path> list;

        internal Paths(List<Path> list)
        {
            this.list = list;
        }

        public short Count
        {
            get { return (short)list.Count; }
        }

        public Path this[short index]
        {
            get
            {
                if (index < 1 || index > list.Count)
                {
                    throw new ArgumentOutOfRangeException("index");
                }
                return list[index - 1];
            }
        }
    }

    /// <summary>The path one geometry section draws.</summary>
    public sealed class Path
    {
        private readonly Shape shape;
        private readonly Section section;

        internal Path(Shape shape, Section section)
        {
            this.shape = shape;
            this.section = section;
        }

        /// <summary>The segments: the rows after the first MoveTo (an Ellipse row is one).</summary>
        public short Count
        {
            get
            {
                int rows = section.Rows.Count - 1;
                if (rows > 0 && section.Rows[1].Tag == (short)VisRowTags.visTagMoveTo)
                {
                    rows--;
                }
                return (short)rows;
            }
        }

        /// <summary>
        /// The flat x, y list of the path's points in the coordinates of the shape's parent: one
        /// point per MoveTo or LineTo row, an Ellipse row as a polyline within Tolerance that ends
        /// on its first point.
        /// </summary>
        public void Points(double Tolerance, out double[] xyArray)
        {
            var points = new List<double>();
            for (int i = 1; i < section.Rows.Count; i++)
            {
                Row row = section.Rows[i];
                if (row.Tag == (short)VisRowTags.visTagEllipse)
                {
                    AddEllipse(row, Tolerance, points);
                }
                else
                {
                    AddPoint(Cell(row, VisCellIndices.visX), Cell(row, VisCellIndices.visY), points);
                }
            }
            xyArray = points.ToArray();
        }

        private void AddEllipse(Row row, double tolerance, List<double> points)
        {
            double centerX = Cell(row, VisCellIndices.visEllipseCenterX);
            double centerY = Cell(row, VisCellIndices.visEllipseCenterY);
            double ux = Cell(row, VisCellIndices.visEllipseMajorX) - centerX;
            double uy = Cell(row, VisCellIndices.visEllipseMajorY) - centerY;
            double vx = Cell(row, VisCellIndices.visEllipseMinorX) - centerX;
            double vy = Cell(row, VisCellIndices.visEllipseMinorY) - centerY;
            double radius = Math.Max(Math.Sqrt(ux * ux + uy * uy), Math.Sqrt(vx * vx + vy * vy));
            // A chord of a circle of this radius over the angle 2*PI/n strays at most
            // radius * (1 - cos(PI/n)) from the arc.
            int segments = 4;
            if (tolerance > 0 && tolerance < radius)
            {
                segments = Math.Max(segments, (int)Math.Ceiling(Math.PI / Math.Acos(1 - tolerance / radius)));
            }
            int first = points.Count;
            for (int i = 0; i < segments; i++)
            {
                double t = 2 * Math.PI * i / segments;
                AddPoint(centerX + ux * Math.Cos(t) + vx * Math.Sin(t), centerY + uy * Math.Cos(t) + vy * Math.Sin(t), points);
            }
            points.Add(points[first]);
            points.Add(points[first + 1]);
        }

        private void AddPoint(double x, double y, List<double> points)
        {
            double xParent, yParent;
            shape.LocalToParent(x, y, out xParent, out yParent);
            points.Add(xParent);
            points.Add(yParent);
        }

        private static double Cell(Row row, VisCellIndices cell)
        {
            return row.Cells[(short)cell].ResultIU;
        }
    }
}
