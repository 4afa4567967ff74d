// Stands in for Visio's Page (Visio is not to be had here): its sheet and shapes, and the calls a
// user's actions map to: drawing, importing an image, dropping a shape, adding a guide, grouping.
// Each call that adds a shape fires the shape-added event.

using System;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Visio
{
    public sealed class Page
    {
        private readonly List<Shape> shapes = new List<Shape>();
        private int lastID;

        internal Page(Document document, int number)
        {
            Document = document;
            Name = "Page-" + number;
            PageSheet = Shape.CreateSheet(document, this, (short)VisShapeTypes.visTypePage, "ThePage");
            Shapes = new Shapes(shapes);
        }

        public Application Application
        {
            get { return Document.Application; }
        }

        public Document Document { get; private set; }

        public string Name { get; set; }

        /// <summary>1-based position in Document.Pages.</summary>
        public short Index
        {
            get { return Document.Pages.IndexOf(this); }
        }

        /// <summary>The page's sheet (visTypePage): page size, ruler and grid origins, print settings.</summary>
        public Shape PageSheet { get; private set; }

        /// <summary>The shapes at the top of the page, in page order.</summary>
        public Shapes Shapes { get; private set; }

        /// <summary>Opens another drawing window on this page, makes it active and fires window added.</summary>
        public Window OpenDrawWindow()
        {
            return Application.OpenWindow(this);
        }

        /// <summary>A rectangle with corners (x1, y1) and (x2, y2): MoveTo and four LineTo rows.</summary>
        public Shape DrawRectangle(double x1, double y1, double x2, double y2)
        {
            Shape shape = Shape.CreateOnPage(this, VisShapeTypes.visTypeShape);
            shape.SetBox(x1, y1, x2, y2);
            AddRectangleGeometry(shape);
            return Add(shape);
        }

        /// <summary>An ellipse filling the box (x1, y1)-(x2, y2): one Ellipse row.</summary>
        public Shape DrawOval(double x1, double y1, double x2, double y2)
        {
            Shape shape = Shape.CreateOnPage(this, VisShapeTypes.visTypeShape);
            shape.SetBox(x1, y1, x2, y2);
            shape.AddSection((short)VisSectionIndices.visSectionFirstComponent);
            shape.AddGeometryRow(VisRowTags.visTagEllipse,
                "Width*0.5", "Height*0.5", "Width*1", "Height*0.5", "Width*0.5", "Height*1");
            return Add(shape);
        }

        /// <summary>A 1-D line from (x1, y1) to (x2, y2): Width is its length, Angle its direction.</summary>
        public Shape DrawLine(double x1, double y1, double x2, double y2)
        {
            Shape shape = Shape.CreateOnPage(this, VisShapeTypes.visTypeShape);
            shape.AddObjectRow(RowDef.XForm1D);
            shape.CellsSRC((short)VisSectionIndices.visSectionObject, (short)VisRowIndices.visRowXForm1D, (short)VisCellIndices.vis1DBeginX).ResultIU = x1;
            shape.CellsSRC((short)VisSectionIndices.visSectionObject, (short)VisRowIndices.visRowXForm1D, (short)VisCellIndices.vis1DBeginY).ResultIU = y1;
            shape.CellsSRC((short)VisSectionIndices.visSectionObject, (short)VisRowIndices.visRowXForm1D, (short)VisCellIndices.vis1DEndX).ResultIU = x2;
            shape.CellsSRC((short)VisSectionIndices.visSectionObject, (short)VisRowIndices.visRowXForm1D, (short)VisCellIndices.vis1DEndY).ResultIU = y2;
            shape.AddSection((short)VisSectionIndices.visSectionFirstComponent);
            shape.AddGeometryRow(VisRowTags.visTagMoveTo, "Width*0", "Height*0");
            shape.AddGeometryRow(VisRowTags.visTagLineTo, "Width*1", "Height*0");
            return Add(shape);
        }

        /// <summary>
        /// A 2-D shape whose box bounds the points x0, y0, x1, y1, ...: a MoveTo row and a LineTo row
        /// for each further point, in the shape's local coordinates. Flags are not used.
        /// </summary>
        public Shape DrawPolyline(double[] xyArray, short Flags)
        {
            if (xyArray == null || xyArray.Length < 4 || xyArray.Length % 2 != 0)
            {
                throw new ArgumentException("At least two x, y pairs are needed.", "xyArray");
            }
            double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
            for (int i = 0; i < xyArray.Length; i += 2)
            {
                minX = Math.Min(minX, xyArray[i]);
                maxX = Math.Max(maxX, xyArray[i]);
                minY = Math.Min(minY, xyArray[i + 1]);
                maxY = Math.Max(maxY, xyArray[i + 1]);
            }
            Shape shape = Shape.CreateOnPage(this, VisShapeTypes.visTypeShape);
            shape.SetBox(minX, minY, maxX, maxY);
            shape.AddSection((short)VisSectionIndices.visSectionFirstComponent);
            for (int i = 0; i < xyArray.Length; i += 2)
            {
                shape.AddGeometryRow(i == 0 ? VisRowTags.visTagMoveTo : VisRowTags.visTagLineTo,
                    Units.Formula(xyArray[i] - minX) + " in", Units.Formula(xyArray[i + 1] - minY) + " in");
            }
            return Add(shape);
        }

        /// <summary>
        /// Imports an image as a foreign object centred on the page, sized from its pixels at 96 dpi,
        /// with a rectangle geometry. Its Export writes the image.
        /// </summary>
        public Shape Import(string FileName)
        {
            System.Drawing.Bitmap bitmap;
            using (System.Drawing.Image loaded = System.Drawing.Image.FromFile(FileName))
            {
                bitmap = new System.Drawing.Bitmap(loaded);
            }
            Shape shape = Shape.CreateOnPage(this, VisShapeTypes.visTypeForeignObject);
            shape.AddObjectRow(RowDef.Foreign);
            shape.AddObjectRow(RowDef.Image);
            shape.SetImage(bitmap);
            double width = bitmap.Width / 96.0;
            double height = bitmap.Height / 96.0;
            double centerX = PageSheet.Cells("PageWidth").ResultIU / 2;
            double centerY = PageSheet.Cells("PageHeight").ResultIU / 2;
            shape.SetBox(centerX - width / 2, centerY - height / 2, centerX + width / 2, centerY + height / 2);
            AddRectangleGeometry(shape);
            return Add(shape);
        }

        /// <summary>
        /// Copies a shape (from any document) with all its cells, sections, text and members onto
        /// the page, centred at (xPos, yPos), and fires shape added. If the copy's EventDrop cell
        /// holds RUNADDONWARGS("name","args"), that add-on then runs with args followed by
        /// " /doc=... /page=... /shape=... /shapeu=...".
        /// </summary>
        public Shape Drop(object ObjectToDrop, double xPos, double yPos)
        {
            Shape source = ObjectToDrop as Shape;
            if (source == null || source.IsSheet)
            {
                throw new ArgumentException("Only a shape can be dropped.", "ObjectToDrop");
            }
            Shape shape = source.CopyTo(this, null);
            double centerX, centerY;
            shape.LocalToParent(shape.XForm(VisCellIndices.visXFormWidth) / 2, shape.XForm(VisCellIndices.visXFormHeight) / 2,
                                out centerX, out centerY);
            shape.SetXForm(VisCellIndices.visXFormPinX, shape.XForm(VisCellIndices.visXFormPinX) + xPos - centerX);
            shape.SetXForm(VisCellIndices.visXFormPinY, shape.XForm(VisCellIndices.visXFormPinY) + yPos - centerY);
            Add(shape);
            ParsedFormula eventDrop = shape.Cells("EventDrop").Parsed;
            if (eventDrop != null && eventDrop.AddOnName != null)
            {
                Application.Addons[eventDrop.AddOnName].Run(eventDrop.AddOnArgs + " " + shape.CommandLine());
            }
            return shape;
        }

        /// <summary>A guide (no geometry) through (xPos, yPos); a vertical guide has an Angle of 90 degrees.</summary>
        public Shape AddGuide(short Type, double xPos, double yPos)
        {
            if (Type < (short)VisGuideTypes.visPoint || Type > (short)VisGuideTypes.visVert)
            {
                throw new ArgumentOutOfRangeException("Type");
            }
            Shape shape = Shape.CreateOnPage(this, VisShapeTypes.visTypeGuide);
            shape.SetBox(xPos, yPos, xPos, yPos);
            if (Type == (short)VisGuideTypes.visVert)
            {
                shape.SetXForm(VisCellIndices.visXFormAngle, Math.PI / 2);
            }
            return Add(shape);
        }

        /// <summary>
        /// Makes a group (no geometry) whose box bounds the members' boxes in the page's
        /// coordinates, and re-expresses each member's pin in the group's coordinates so that the
        /// member stays where it is on the page. The group takes the place of the topmost member.
        /// </summary>
        internal Shape Group(IList<Shape> selection)
        {
            if (selection.Count == 0)
            {
                throw new InvalidOperationException("Nothing is selected.");
            }
            var members = new List<Shape>();
            foreach (Shape shape in shapes)
            {
                if (selection.Contains(shape))
                {
                    members.Add(shape);
                }
            }
            if (members.Count != selection.Count)
            {
                throw new InvalidOperationException("Only shapes at the top of this page can be grouped.");
            }
            double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
            foreach (Shape member in members)
            {
                member.BoundsInParent(ref minX, ref minY, ref maxX, ref maxY);
            }
            Shape group = Shape.CreateOnPage(this, VisShapeTypes.visTypeGroup);
            group.SetBox(minX, minY, maxX, maxY);
            int position = shapes.IndexOf(members[members.Count - 1]) - (members.Count - 1);
            foreach (Shape member in members)
            {
                shapes.Remove(member);
                member.MoveInto(group, minX, minY);
            }
            shapes.Insert(position, group);
            Document.RaiseEvent(EventCodes.ShapeAdded, group, group.CommandLine());
            return group;
        }

        internal int NextID()
        {
            return ++lastID;
        }

        internal void Remove(Shape shape)
        {
            shapes.Remove(shape);
        }

        internal string CommandLine()
        {
            return Document.CommandLine() + " /page=" + Index;
        }

        private Shape Add(Shape shape)
        {
            shapes.Add(shape);
            Document.RaiseEvent(EventCodes.ShapeAdded, shape, shape.CommandLine());
            return shape;
        }

        private static void AddRectangleGeometry(Shape shape)
        {
            shape.AddSection((short)VisSectionIndices.visSectionFirstComponent);
            shape.AddGeometryRow(VisRowTags.visTagMoveTo, "Width*0", "Height*0");
            shape.AddGeometryRow(VisRowTags.visTagLineTo, "Width*1", "Height*0");
            shape.AddGeometryRow(VisRowTags.visTagLineTo, "Width*1", "Height*1");
            shape.AddGeometryRow(VisRowTags.visTagLineTo, "Width*0", "Height*1");
            shape.AddGeometryRow(VisRowTags.visTagLineTo, "Width*0", "Height*0");
        }
    }
}
