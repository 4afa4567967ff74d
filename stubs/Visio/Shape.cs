// Stands in for Visio's Shape, Shapes and Characters (Visio is not to be had here): a shape's
// identity, text, ShapeSheet sections, rows and cells. Geometry, transforms and paths are in
// Geometry.cs.

using System;
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Visio
{
    public sealed partial class Shape
    {
        private readonly SortedDictionary<short, Row> objectRows = new SortedDictionary<short, Row>();
        private readonly List<Section> geometry = new List<Section>();
        private readonly SortedDictionary<short, Section> listSections = new SortedDictionary<short, Section>();
        private readonly List<Shape> members = new List<Shape>();
        private readonly Document document;
        private readonly Page page;
        private Shape group;
        private string text = "";

        private Shape(Document document, Page page, short type, int id, string name)
        {
            this.document = document;
            this.page = page;
            Type = type;
            ID = id;
            Name = name;
            NameU = name;
        }

        /// <summary>A document's or page's sheet: no transform, XYToPage is the identity.</summary>
        internal static Shape CreateSheet(Document document, Page page, short type, string name)
        {
            var sheet = new Shape(document, page, type, 0, name);
            if (type == (short)VisShapeTypes.visTypePage)
            {
                sheet.AddObjectRow(RowDef.PageProperties);
                sheet.AddObjectRow(RowDef.RulerGrid);
                sheet.AddObjectRow(RowDef.PrintProperties);
            }
            return sheet;
        }

        /// <summary>A shape on page with the rows every shape has, named "Sheet.ID".</summary>
        internal static Shape CreateOnPage(Page page, VisShapeTypes type)
        {
            int id = page.NextID();
            var shape = new Shape(page.Document, page, (short)type, id, "Sheet." + id);
            foreach (RowDef row in new[] { RowDef.XFormOut, RowDef.Line, RowDef.Fill, RowDef.Event, RowDef.Text, RowDef.Misc })
            {
                shape.AddObjectRow(row);
            }
            shape.AddListRow(RowDef.Character.Section, RowDef.Character, null);
            shape.AddListRow(RowDef.Paragraph.Section, RowDef.Paragraph, null);
            return shape;
        }

        public Application Application
        {
            get { return document.Application; }
        }

        public Document Document
        {
            get { return document; }
        }

        public Page ContainingPage
        {
            get { return page; }
        }

        public int ID { get; private set; }

        public string Name { get; set; }

        public string NameU { get; set; }

        public string NameID
        {
            get { return "Sheet." + ID; }
        }

        /// <summary>visTypeShape, visTypeGroup, visTypeGuide, visTypeForeignObject, visTypePage or visTypeDoc.</summary>
        public short Type { get; private set; }

        /// <summary>The enclosing group, or the page's PageSheet for a shape at the top of a page.</summary>
        public object Parent
        {
            get
            {
                if (group != null)
                {
                    return group;
                }
                return IsSheet || page == null ? null : page.PageSheet;
            }
        }

        /// <summary>A group's members; empty for other shapes.</summary>
        public Shapes Shapes
        {
            get { return new Shapes(members); }
        }

        /// <summary>The shape's text; paragraphs are separated by "\n".</summary>
        public string Text
        {
            get { return text; }
            set { text = (value ?? "").Replace("\r\n", "\n").Replace("\r", "\n"); }
        }

        public Characters Characters
        {
            get { return new Characters(this); }
        }

        internal bool IsSheet
        {
            get { return Type == (short)VisShapeTypes.visTypePage || Type == (short)VisShapeTypes.visTypeDoc; }
        }

        internal Shape Group
        {
            get { return group; }
        }

        internal List<Shape> Members
        {
            get { return members; }
        }

        /// <summary>Fires before-shape-delete, then removes the shape from its page or group.</summary>
        public void Delete()
        {
            if (IsSheet)
            {
                throw new InvalidOperationException("A sheet cannot be deleted.");
            }
            document.RaiseEvent(EventCodes.BeforeShapeDelete, this, CommandLine());
            if (group != null)
            {
                group.members.Remove(this);
                group = null;
            }
            else
            {
                page.Remove(this);
            }
        }

        public Cell CellsSRC(short Section, short Row, short Column)
        {
            Cell cell = FindCell(Section, Row, Column);
            if (cell == null)
            {
                throw new ArgumentException("The shape has no cell " + Section + "/" + Row + "/" + Column + ".");
            }
            return cell;
        }

        /// <summary>A cell by its ShapeSheet name, e.g. "PinX", "Char.Size" or "User.ShapeKind".</summary>
        public Cell Cells(string localeSpecificCellName)
        {
            Cell cell = FindCell(localeSpecificCellName);
            if (cell == null)
            {
                throw new ArgumentException("The shape has no cell " + localeSpecificCellName + ".");
            }
            return cell;
        }

        /// <summary>-1 if the cell exists, 0 if not.</summary>
        public short CellExists(string localeSpecificCellName, short fExistsLocally)
        {
            // The fExistsLocally argument is ignored in this stub, so a cell counts however it
            // exists; in Visio a nonzero fExistsLocally makes only cells held locally by the shape
            // count, not ones it inherits from a master or style.
            return FindCell(localeSpecificCellName) != null ? (short)VisBoolean.visTrue : (short)VisBoolean.visFalse;
        }

        /// <summary>-1 if the cell exists, 0 if not.</summary>
        public short CellsSRCExists(short Section, short Row, short Column, short fExistsLocally)
        {
            // As in CellExists, fExistsLocally is ignored here, unlike Visio, where a nonzero
            // value limits the answer to cells that exist locally rather than through inheritance.
            return FindCell(Section, Row, Column) != null ? (short)VisBoolean.visTrue : (short)VisBoolean.visFalse;
        }

        /// <summary>The rows of a section (a geometry section counts its component row); 0 if it does not exist.</summary>
        public short RowCount(short Section)
        {
            if (Section == (short)VisSectionIndices.visSectionObject)
            {
                return (short)objectRows.Count;
            }
            var section = FindSection(Section);
            return section == null ? (short)0 : (short)section.Rows.Count;
        }

        /// <summary>The row's tag: visTagMoveTo 138, visTagLineTo 139, visTagEllipse 143, visTagComponent 137.</summary>
        public short RowType(short Section, short Row)
        {
            return RequireRow(Section, Row).Tag;
        }

        public short RowsCellCount(short Section, short Row)
        {
            return (short)RequireRow(Section, Row).Cells.Count;
        }

        /// <summary>
        /// visSectionFirstComponent adds a geometry section after the last one, with its component
        /// row, and returns its index; visSectionUser adds the User section if it is missing.
        /// </summary>
        public short AddSection(short Section)
        {
            // Only geometry sections and the User section can be added in this stub; any other
            // index throws an ArgumentException. Visio's AddSection also adds other sections, such
            // as Shape Data (visSectionProp), Actions and Connection Points.
            if (Section == (short)VisSectionIndices.visSectionFirstComponent)
            {
                if (IsSheet)
                {
                    throw new InvalidOperationException("A sheet has no geometry.");
                }
                var geometrySection = new Visio.Section();
                geometrySection.Rows.Add(Visio.Row.Create(this, RowDef.Component, null));
                geometry.Add(geometrySection);
                return (short)(Section + geometry.Count - 1);
            }
            if (Section == (short)VisSectionIndices.visSectionUser)
            {
                if (!listSections.ContainsKey(Section))
                {
                    listSections.Add(Section, new Visio.Section());
                }
                return Section;
            }
            throw new ArgumentException("Only geometry and User sections can be added.", "Section");
        }

        /// <summary>
        /// Adds a row to a geometry section (visTagMoveTo, visTagLineTo or visTagEllipse) or to the
        /// User section, at Row or, with visRowLast, at the end; returns the row's index.
        /// </summary>
        public short AddRow(short Section, short Row, short RowTag)
        {
            var section = FindSection(Section);
            if (section == null)
            {
                throw new ArgumentException("The shape has no section " + Section + ".", "Section");
            }
            bool isGeometry = IsGeometry(Section);
            Visio.Row row;
            if (isGeometry)
            {
                row = Visio.Row.Create(this, RowDef.ForTag(RowTag), null);
            }
            else if (Section == (short)VisSectionIndices.visSectionUser)
            {
                row = Visio.Row.Create(this, RowDef.User, "Row_" + (section.Rows.Count + 1));
            }
            else
            {
                throw new ArgumentException("Rows can only be added to geometry and User sections.", "Section");
            }
            int index = Row == (short)VisRowIndices.visRowLast ? section.Rows.Count : Row;
            if (index < (isGeometry ? 1 : 0) || index > section.Rows.Count)
            {
                throw new ArgumentOutOfRangeException("Row");
            }
            section.Rows.Insert(index, row);
            return (short)index;
        }

        /// <summary>Adds a named User row, e.g. AddNamedRow(visSectionUser, "ShapeKind", 0) for "User.ShapeKind".</summary>
        public short AddNamedRow(short Section, string RowName, short RowTag)
        {
            // Only the User section takes named rows in this stub, and any other section throws.
            // In Visio, AddNamedRow also adds named rows to other sections, such as Shape Data
            // (visSectionProp).
            if (Section != (short)VisSectionIndices.visSectionUser)
            {
                throw new ArgumentException("Named rows are modelled for the User section only.", "Section");
            }
            if (string.IsNullOrEmpty(RowName) || FindUserRow(RowName) != null)
            {
                throw new ArgumentException("The row name is empty or taken.", "RowName");
            }
            return AddListRow(Section, RowDef.User, RowName);
        }

        /// <summary>Removes a section; later geometry sections move up, as in Visio.</summary>
        public void DeleteSection(short Section)
        {
            if (IsGeometry(Section))
            {
                geometry.RemoveAt(Section - (short)VisSectionIndices.visSectionFirstComponent);
            }
            else if (!listSections.Remove(Section))
            {
                throw new ArgumentException("The shape has no section " + Section + ".", "Section");
            }
        }

        /// <summary>The context Visio gives an add-on run for this shape.</summary>
        internal string CommandLine()
        {
            return page.CommandLine() + " /shape=" + Name + " /shapeu=" + NameU;
        }

        internal void AddObjectRow(RowDef definition)
        {
            objectRows[definition.RowIndex] = Row.Create(this, definition, null);
        }

        private short AddListRow(short sectionIndex, RowDef definition, string name)
        {
            Section section;
            if (!listSections.TryGetValue(sectionIndex, out section))
            {
                section = new Section();
                listSections.Add(sectionIndex, section);
            }
            section.Rows.Add(Row.Create(this, definition, name));
            return (short)(section.Rows.Count - 1);
        }

        private bool IsGeometry(short section)
        {
            int index = section - (short)VisSectionIndices.visSectionFirstComponent;
            return index >= 0 && index < geometry.Count;
        }

        private Section FindSection(short sectionIndex)
        {
            if (IsGeometry(sectionIndex))
            {
                return geometry[sectionIndex - (short)VisSectionIndices.visSectionFirstComponent];
            }
            Section section;
            return listSections.TryGetValue(sectionIndex, out section) ? section : null;
        }

        private Row FindRow(short sectionIndex, short rowIndex)
        {
            if (sectionIndex == (short)VisSectionIndices.visSectionObject)
            {
                Row objectRow;
                return objectRows.TryGetValue(rowIndex, out objectRow) ? objectRow : null;
            }
            Section section = FindSection(sectionIndex);
            return section == null || rowIndex < 0 || rowIndex >= section.Rows.Count ? null : section.Rows[rowIndex];
        }

        private Row RequireRow(short sectionIndex, short rowIndex)
        {
            Row row = FindRow(sectionIndex, rowIndex);
            if (row == null)
            {
                throw new ArgumentException("The shape has no row " + sectionIndex + "/" + rowIndex + ".");
            }
            return row;
        }

        private Cell FindCell(short sectionIndex, short rowIndex, short cellIndex)
        {
            Row row = FindRow(sectionIndex, rowIndex);
            Cell cell;
            return row != null && row.Cells.TryGetValue(cellIndex, out cell) ? cell : null;
        }

        private Row FindUserRow(string name)
        {
            Section user;
            if (listSections.TryGetValue((short)VisSectionIndices.visSectionUser, out user))
            {
                foreach (Row row in user.Rows)
                {
                    if (string.Equals(row.Name, name, StringComparison.OrdinalIgnoreCase))
                    {
                        return row;
                    }
                }
            }
            return null;
        }

        private Cell FindCell(string name)
        {
            if (string.IsNullOrEmpty(name))
            {
                return null;
            }
            if (name.StartsWith("User.", StringComparison.OrdinalIgnoreCase))
            {
                string rowName = name.Substring(5);
                short cellIndex = (short)VisCellIndices.visUserValue;
                if (rowName.EndsWith(".Value", StringComparison.OrdinalIgnoreCase))
                {
                    rowName = rowName.Substring(0, rowName.Length - 6);
                }
                else if (rowName.EndsWith(".Prompt", StringComparison.OrdinalIgnoreCase))
                {
                    rowName = rowName.Substring(0, rowName.Length - 7);
                    cellIndex = (short)VisCellIndices.visUserPrompt;
                }
                Row row = FindUserRow(rowName);
                return row == null ? null : row.Cells[cellIndex];
            }
            short section, rowIndex, cell;
            return RowDef.TryFind(name, out section, out rowIndex, out cell) ? FindCell(section, rowIndex, cell) : null;
        }

        /// <summary>A copy of this shape (with its members) for page, inside targetGroup if not null.</summary>
        internal Shape CopyTo(Page target, Shape targetGroup)
        {
            int id = target.NextID();
            var copy = new Shape(target.Document, target, Type, id, CopyName(Name, id));
            copy.NameU = CopyName(NameU, id);
            copy.text = text;
            copy.image = image == null ? null : new System.Drawing.Bitmap(image);
            copy.group = targetGroup;
            foreach (KeyValuePair<short, Row> row in objectRows)
            {
                copy.objectRows.Add(row.Key, row.Value.CopyTo(copy));
            }
            foreach (Section section in geometry)
            {
                copy.geometry.Add(section.CopyTo(copy));
            }
            foreach (KeyValuePair<short, Section> section in listSections)
            {
                copy.listSections.Add(section.Key, section.Value.CopyTo(copy));
            }
            foreach (Shape member in members)
            {
                copy.members.Add(member.CopyTo(target, copy));
            }
            return copy;
        }

        /// <summary>"Sheet.ID" for a shape with a default name, otherwise its name with ".ID" for the copy.</summary>
        private static string CopyName(string name, int id)
        {
            string baseName = System.Text.RegularExpressions.Regex.Replace(name ?? "", @"\.\d+$", "");
            return (baseName.Length == 0 || baseName == "Sheet" ? "Sheet" : baseName) + "." + id;
        }
    }

    /// <summary>The shapes of a page (top level, in page order) or the members of a group.</summary>
    public sealed class Shapes : IEnumerable
    {
        private readonly List<Shape> list;

        internal Shapes(List<Shape> list)
        {
            this.list = list;
        }

        public short Count
        {
            get { return (short)list.Count; }
        }

        /// <summary>A 1-based index, or a shape's Name.</summary>
        public Shape this[object NameOrIndex]
        {
            get
            {
                string name = NameOrIndex as string;
                if (name != null)
                {
                    foreach (Shape shape in list)
                    {
                        if (shape.Name == name)
                        {
                            return shape;
                        }
                    }
                    throw new ArgumentException("No shape is named " + name + ".", "NameOrIndex");
                }
                int index = Convert.ToInt32(NameOrIndex);
                if (index < 1 || index > list.Count)
                {
                    throw new ArgumentOutOfRangeException("NameOrIndex");
                }
                return list[index - 1];
            }
        }

        public IEnumerator GetEnumerator()
        {
            return list.ToArray().GetEnumerator();
        }
    }

    /// <summary>The text of a shape.</summary>
    public sealed class Characters
    {
        private readonly Shape shape;

        internal Characters(Shape shape)
        {
            this.shape = shape;
        }

        public string Text
        {
            get { return shape.Text; }
            set { shape.Text = value; }
        }
    }
}
