// Stands in for Visio's ShapeSheet cells (Visio is not to be had here): Cell, the rows and
// sections that hold cells, the rows Visio gives a shape with their default formulas, and a tiny
// formula evaluator. Internal units are inches and radians.

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Visio
{
    /// <summary>One ShapeSheet cell. It keeps the formula it was given and computes its result from it.</summary>
    public sealed class Cell
    {
        private readonly Shape shape;
        private readonly CellKind kind;
        private string formula;
        private ParsedFormula parsed;
        private double? result;
        private bool evaluating;

        internal Cell(Shape shape, Row row, CellKind kind, string formula)
        {
            this.shape = shape;
            Row = row;
            this.kind = kind;
            SetFormula(formula, false);
        }

        internal Row Row { get; private set; }

        public Shape Shape
        {
            get { return shape; }
        }

        /// <summary>The value in internal units (inches, radians); 0 for a string.</summary>
        public double ResultIU
        {
            get
            {
                object value = Value();
                return value is double ? (double)value : 0.0;
            }
            set { SetResult(value, true); }
        }

        /// <summary>Sets the value in internal units; the cell's formula becomes that number.</summary>
        public double ResultIUForce
        {
            set { SetResult(value, true); }
        }

        /// <summary>
        /// Formula and FormulaU read and write the same string here. In Visio, Formula uses the
        /// local-language syntax and FormulaU the universal one, so the two differ wherever those
        /// syntaxes differ.
        /// </summary>
        public string Formula
        {
            get { return formula; }
            set { SetFormula(value, true); }
        }

        public string FormulaU
        {
            get { return formula; }
            set { SetFormula(value, true); }
        }

        /// <summary>
        /// FormulaForce behaves just like the Formula setter here, and ResultIUForce just like the
        /// ResultIU setter, because no cell in this stub can be guarded. In Visio, setting Formula
        /// or ResultIU fails on a cell protected with GUARD, while the Force forms overwrite it.
        /// </summary>
        public string FormulaForce
        {
            set { SetFormula(value, true); }
        }

        /// <summary>
        /// The value as text in the cell's own unit ("" or 0, the only units the add-in asks for):
        /// "2 in" for a length, "30 deg" for an angle, a plain number otherwise; a string value comes
        /// without quotes.
        /// </summary>
        public string ResultStr(object UnitsNameOrCode)
        {
            object value = Value();
            if (value is string)
            {
                return (string)value;
            }
            // Visio converts the result into whatever unit name or code is passed. This stub
            // throws for anything other than "" or 0.
            if (!(UnitsNameOrCode is string && (string)UnitsNameOrCode == "") && Convert.ToInt32(UnitsNameOrCode) != 0)
            {
                throw new ArgumentException("Only \"\" and 0 are understood.", "UnitsNameOrCode");
            }
            string unit = kind == CellKind.Length ? "in" : kind == CellKind.Angle ? "deg" : null;
            if (unit == null)
            {
                return Units.Display((double)value);
            }
            return Units.Display((double)value / Units.Factor(unit)) + " " + unit;
        }

        /// <summary>The value: a double in internal units, or a string.</summary>
        internal object Value()
        {
            if (result.HasValue)
            {
                return result.Value;
            }
            if (evaluating)
            {
                throw new InvalidOperationException("The formula " + formula + " refers to itself.");
            }
            evaluating = true;
            try
            {
                return parsed.Evaluate(shape);
            }
            finally
            {
                evaluating = false;
            }
        }

        internal ParsedFormula Parsed
        {
            get { return result.HasValue ? null : parsed; }
        }

        /// <summary>Sets the value; notify is false while the shape keeps its own cells in step.</summary>
        internal void SetResult(double value, bool notify)
        {
            result = value;
            formula = kind == CellKind.Length ? Units.Formula(value) + " in"
                    : kind == CellKind.Angle ? Units.Formula(value / Units.Factor("deg")) + " deg"
                    : Units.Formula(value);
            parsed = null;
            if (notify)
            {
                shape.OnCellChanged(this);
            }
        }

        private void SetFormula(string value, bool notify)
        {
            parsed = ParsedFormula.Parse(value, kind);
            formula = value ?? "";
            result = null;
            if (notify)
            {
                shape.OnCellChanged(this);
            }
        }

        internal Cell CopyTo(Shape owner, Row row)
        {
            var copy = new Cell(owner, row, kind, formula);
            copy.result = result;
            return copy;
        }
    }

    internal enum CellKind
    {
        Number,
        Length,
        Angle
    }

    /// <summary>A row of a section: its tag (row type), its name (User rows) and its cells by index.</summary>
    internal sealed class Row
    {
        internal Row(short tag, string name)
        {
            Tag = tag;
            Name = name;
            Cells = new SortedDictionary<short, Cell>();
        }

        internal short Tag { get; private set; }

        internal string Name { get; private set; }

        internal SortedDictionary<short, Cell> Cells { get; private set; }

        internal static Row Create(Shape shape, RowDef definition, string name)
        {
            var row = new Row(definition.Tag, name);
            foreach (CellDef cell in definition.Cells)
            {
                row.Cells.Add(cell.Index, new Cell(shape, row, cell.Kind, cell.Formula));
            }
            return row;
        }

        internal Row CopyTo(Shape owner)
        {
            var copy = new Row(Tag, Name);
            foreach (KeyValuePair<short, Cell> cell in Cells)
            {
                copy.Cells.Add(cell.Key, cell.Value.CopyTo(owner, copy));
            }
            return copy;
        }
    }

    /// <summary>A section with a list of rows (geometry, character, paragraph, user).</summary>
    internal sealed class Section
    {
        internal Section()
        {
            Rows = new List<Row>();
        }

        internal List<Row> Rows { get; private set; }

        internal Section CopyTo(Shape owner)
        {
            var copy = new Section();
            foreach (Row row in Rows)
            {
                copy.Rows.Add(row.CopyTo(owner));
            }
            return copy;
        }
    }

    internal sealed class CellDef
    {
        internal CellDef(VisCellIndices index, string name, CellKind kind, string formula)
        {
            Index = (short)index;
            Name = name;
            Kind = kind;
            Formula = formula;
        }

        internal CellDef(int index, string name, CellKind kind, string formula)
            : this((VisCellIndices)index, name, kind, formula)
        {
        }

        internal short Index { get; private set; }

        internal string Name { get; private set; }

        internal CellKind Kind { get; private set; }

        internal string Formula { get; private set; }
    }

    /// <summary>The rows the stand-in gives shapes, with their cells' ShapeSheet names and Visio's defaults.</summary>
    internal sealed class RowDef
    {
        private const CellKind N = CellKind.Number;
        private const CellKind L = CellKind.Length;
        private const CellKind A = CellKind.Angle;

        internal static readonly RowDef XFormOut = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowXFormOut,
            new CellDef(VisCellIndices.visXFormPinX, "PinX", L, "0 in"),
            new CellDef(VisCellIndices.visXFormPinY, "PinY", L, "0 in"),
            new CellDef(VisCellIndices.visXFormWidth, "Width", L, "0 in"),
            new CellDef(VisCellIndices.visXFormHeight, "Height", L, "0 in"),
            new CellDef(VisCellIndices.visXFormLocPinX, "LocPinX", L, "Width*0.5"),
            new CellDef(VisCellIndices.visXFormLocPinY, "LocPinY", L, "Height*0.5"),
            new CellDef(VisCellIndices.visXFormAngle, "Angle", A, "0 deg"));

        internal static readonly RowDef Line = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowLine,
            new CellDef(VisCellIndices.visLineWeight, "LineWeight", L, "0.01 in"),
            new CellDef(VisCellIndices.visLineColor, "LineColor", N, "0"),
            new CellDef(VisCellIndices.visLinePattern, "LinePattern", N, "1"),
            new CellDef(VisCellIndices.visLineRounding, "Rounding", L, "0 in"),
            new CellDef(VisCellIndices.visLineBeginArrow, "BeginArrow", N, "0"),
            new CellDef(VisCellIndices.visLineEndArrow, "EndArrow", N, "0"),
            new CellDef(VisCellIndices.visLineColorTrans, "LineColorTrans", N, "0%"));

        internal static readonly RowDef Fill = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowFill,
            new CellDef(VisCellIndices.visFillForegnd, "FillForegnd", N, "1"),
            new CellDef(VisCellIndices.visFillBkgnd, "FillBkgnd", N, "0"),
            new CellDef(VisCellIndices.visFillPattern, "FillPattern", N, "1"),
            new CellDef(VisCellIndices.visFillForegndTrans, "FillForegndTrans", N, "0%"),
            new CellDef(VisCellIndices.visFillBkgndTrans, "FillBkgndTrans", N, "0%"));

        internal static readonly RowDef XForm1D = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowXForm1D,
            new CellDef(VisCellIndices.vis1DBeginX, "BeginX", L, "0 in"),
            new CellDef(VisCellIndices.vis1DBeginY, "BeginY", L, "0 in"),
            new CellDef(VisCellIndices.vis1DEndX, "EndX", L, "0 in"),
            new CellDef(VisCellIndices.vis1DEndY, "EndY", L, "0 in"));

        internal static readonly RowDef Event = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowEvent,
            new CellDef(VisCellIndices.visEvtCellDrop, "EventDrop", N, ""));

        internal static readonly RowDef Foreign = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowForeign,
            new CellDef(VisCellIndices.visFrgnImgOffsetX, "ImgOffsetX", L, "0 in"),
            new CellDef(VisCellIndices.visFrgnImgOffsetY, "ImgOffsetY", L, "0 in"),
            new CellDef(VisCellIndices.visFrgnImgWidth, "ImgWidth", L, "Width*1"),
            new CellDef(VisCellIndices.visFrgnImgHeight, "ImgHeight", L, "Height*1"));

        internal static readonly RowDef Text = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowText,
            new CellDef(VisCellIndices.visTxtBlkBkgnd, "TextBkgnd", N, "0"),
            new CellDef(VisCellIndices.visTxtBlkBkgndTrans, "TextBkgndTrans", N, "0%"));

        internal static readonly RowDef Misc = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowMisc,
            new CellDef(VisCellIndices.visHideText, "HideText", N, "FALSE"));

        internal static readonly RowDef Image = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowImage,
            new CellDef(VisCellIndices.visImageTransparency, "Transparency", N, "0%"));

        internal static readonly RowDef PageProperties = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowPage,
            new CellDef(VisCellIndices.visPageWidth, "PageWidth", L, "8.5 in"),
            new CellDef(VisCellIndices.visPageHeight, "PageHeight", L, "11 in"));

        internal static readonly RowDef RulerGrid = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowRulerGrid,
            new CellDef(VisCellIndices.visXRulerOrigin, "XRulerOrigin", L, "0 in"),
            new CellDef(VisCellIndices.visYRulerOrigin, "YRulerOrigin", L, "0 in"),
            new CellDef(VisCellIndices.visXGridOrigin, "XGridOrigin", L, "0 in"),
            new CellDef(VisCellIndices.visYGridOrigin, "YGridOrigin", L, "0 in"));

        internal static readonly RowDef PrintProperties = new RowDef(VisSectionIndices.visSectionObject, VisRowIndices.visRowPrintProperties,
            new CellDef(VisCellIndices.visPrintPropertiesOnPage, "OnPage", N, "FALSE"),
            new CellDef(VisCellIndices.visPrintPropertiesPageOrientation, "PrintPageOrientation", N, "1"));

        internal static readonly RowDef Character = new RowDef(VisSectionIndices.visSectionCharacter, VisRowIndices.visRowCharacter,
            new CellDef(VisCellIndices.visCharacterFont, "Char.Font", N, "0"),
            new CellDef(VisCellIndices.visCharacterColor, "Char.Color", N, "0"),
            new CellDef(VisCellIndices.visCharacterStyle, "Char.Style", N, "0"),
            new CellDef(VisCellIndices.visCharacterSize, "Char.Size", L, "12 pt"),
            new CellDef(VisCellIndices.visCharacterColorTrans, "Char.ColorTrans", N, "0%"),
            new CellDef(VisCellIndices.visCharacterLangID, "Char.LangID", N, "1033"));

        internal static readonly RowDef Paragraph = new RowDef(VisSectionIndices.visSectionParagraph, VisRowIndices.visRowParagraph,
            new CellDef(VisCellIndices.visHorzAlign, "Para.HorzAlign", N, "1"));

        internal static readonly RowDef Component = new RowDef(VisRowTags.visTagComponent,
            new CellDef(VisCellIndices.visCompNoFill, "NoFill", N, "FALSE"),
            new CellDef(VisCellIndices.visCompNoLine, "NoLine", N, "FALSE"),
            new CellDef(VisCellIndices.visCompNoShow, "NoShow", N, "FALSE"));

        internal static readonly RowDef MoveTo = new RowDef(VisRowTags.visTagMoveTo,
            new CellDef(VisCellIndices.visX, "X", L, "0 in"),
            new CellDef(VisCellIndices.visY, "Y", L, "0 in"));

        internal static readonly RowDef LineTo = new RowDef(VisRowTags.visTagLineTo,
            new CellDef(VisCellIndices.visX, "X", L, "0 in"),
            new CellDef(VisCellIndices.visY, "Y", L, "0 in"));

        internal static readonly RowDef Ellipse = new RowDef(VisRowTags.visTagEllipse,
            new CellDef(VisCellIndices.visEllipseCenterX, "X", L, "0 in"),
            new CellDef(VisCellIndices.visEllipseCenterY, "Y", L, "0 in"),
            new CellDef(VisCellIndices.visEllipseMajorX, "A", L, "0 in"),
            new CellDef(VisCellIndices.visEllipseMajorY, "B", L, "0 in"),
            new CellDef(VisCellIndices.visEllipseMinorX, "C", L, "0 in"),
            new CellDef(VisCellIndices.visEllipseMinorY, "D", L, "0 in"));

        internal static readonly RowDef User = new RowDef(VisRowTags.visTagDefault,
            new CellDef(VisCellIndices.visUserValue, "Value", N, ""),
            new CellDef(VisCellIndices.visUserPrompt, "Prompt", N, "\"\""));

        private static readonly RowDef[] Named =
        {
            XFormOut, Line, Fill, XForm1D, Event, Foreign, Text, Misc, Image, PageProperties, RulerGrid,
            PrintProperties, Character, Paragraph
        };

        private RowDef(VisSectionIndices section, VisRowIndices row, params CellDef[] cells)
        {
            Section = (short)section;
            RowIndex = (short)row;
            Tag = (short)VisRowTags.visTagDefault;
            Cells = cells;
        }

        private RowDef(VisRowTags tag, params CellDef[] cells)
        {
            Tag = (short)tag;
            Cells = cells;
        }

        internal short Section { get; private set; }

        internal short RowIndex { get; private set; }

        internal short Tag { get; private set; }

        internal CellDef[] Cells { get; private set; }

        internal static RowDef ForTag(short tag)
        {
            switch (tag)
            {
                case (short)VisRowTags.visTagMoveTo:
                    return MoveTo;
                case (short)VisRowTags.visTagLineTo:
                    return LineTo;
                case (short)VisRowTags.visTagEllipse:
                    return Ellipse;
                default:
                    // Visio also adds rows with other tags, such as ArcTo, EllipticalArcTo,
                    // PolylineTo or NURBSTo. This stub throws for every tag except these three.
                    throw new NotSupportedException("Row tag " + tag + " is not modelled; use MoveTo, LineTo or Ellipse.");
            }
        }

        /// <summary>Finds a fixed cell by its ShapeSheet name, e.g. "PinX" or "Char.Size".</summary>
        internal static bool TryFind(string name, out short section, out short row, out short cell)
        {
            // Only the cells of the rows listed in Named are found by name. Visio's Shape.Cells
            // accepts every ShapeSheet cell name, so any other name gives false here.
            foreach (RowDef definition in Named)
            {
                foreach (CellDef cellDefinition in definition.Cells)
                {
                    if (string.Equals(cellDefinition.Name, name, StringComparison.OrdinalIgnoreCase))
                    {
                        section = definition.Section;
                        row = definition.RowIndex;
                        cell = cellDefinition.Index;
                        return true;
                    }
                }
            }
            section = row = cell = 0;
            return false;
        }
    }

    /// <summary>
    /// A formula the stand-in understands: empty, a number with an optional unit, TRUE/FALSE, a
    /// quoted string, Width*k or Height*k, or RUNADDONWARGS("name","args") (kept, worth 0).
    /// </summary>
    internal sealed class ParsedFormula
    {
        private static readonly Regex NumberPattern = new Regex(
            @"^(?<n>[+-]?(\d+(\.\d*)?|\.\d+)([eE][+-]?\d+)?)\s*(?<u>[A-Za-z]+\.?|%|"")?$");
        private static readonly Regex ReferencePattern = new Regex(
            @"^(?<cell>Width|Height)(\s*\*\s*(?<k>[+-]?(\d+(\.\d*)?|\.\d+)([eE][+-]?\d+)?))?$", RegexOptions.IgnoreCase);
        private static readonly Regex StringPattern = new Regex(@"^""(?<s>([^""]|"""")*)""$");
        private static readonly Regex AddOnPattern = new Regex(
            @"^RUNADDONWARGS\(\s*""(?<name>([^""]|"""")*)""\s*,\s*""(?<args>([^""]|"""")*)""\s*\)$", RegexOptions.IgnoreCase);

        private double number;
        private string text;
        private string cellName;

        private ParsedFormula()
        {
        }

        /// <summary>Set for RUNADDONWARGS: the add-on's name.</summary>
        internal string AddOnName { get; private set; }

        /// <summary>Set for RUNADDONWARGS: the arguments it is run with.</summary>
        internal string AddOnArgs { get; private set; }

        internal static ParsedFormula Parse(string formula, CellKind kind)
        {
            var parsed = new ParsedFormula();
            string f = (formula ?? "").Trim();
            Match match;
            if (f.Length == 0)
            {
                return parsed;
            }
            if (string.Equals(f, "TRUE", StringComparison.OrdinalIgnoreCase))
            {
                parsed.number = 1;
            }
            else if (string.Equals(f, "FALSE", StringComparison.OrdinalIgnoreCase))
            {
                parsed.number = 0;
            }
            else if ((match = StringPattern.Match(f)).Success)
            {
                parsed.text = match.Groups["s"].Value.Replace("\"\"", "\"");
            }
            else if ((match = ReferencePattern.Match(f)).Success)
            {
                parsed.cellName = match.Groups["cell"].Value;
                parsed.number = match.Groups["k"].Success ? Units.Parse(match.Groups["k"].Value) : 1.0;
            }
            else if ((match = AddOnPattern.Match(f)).Success)
            {
                parsed.AddOnName = match.Groups["name"].Value.Replace("\"\"", "\"");
                parsed.AddOnArgs = match.Groups["args"].Value.Replace("\"\"", "\"");
            }
            else if ((match = NumberPattern.Match(f)).Success)
            {
                string unit = match.Groups["u"].Success ? match.Groups["u"].Value
                            : kind == CellKind.Length ? "in" : kind == CellKind.Angle ? "deg" : null;
                parsed.number = Units.Parse(match.Groups["n"].Value) * (unit == null ? 1.0 : Units.Factor(unit));
            }
            else
            {
                // Visio evaluates its whole formula language, including references to any cell,
                // operators and functions. This stub throws for any formula outside the few forms
                // matched above.
                throw new ArgumentException("The stand-in does not understand the formula " + formula + ".", "formula");
            }
            return parsed;
        }

        /// <summary>A double in internal units, or a string.</summary>
        internal object Evaluate(Shape shape)
        {
            if (text != null)
            {
                return text;
            }
            if (cellName != null)
            {
                return shape.Cells(cellName).ResultIU * number;
            }
            return number;
        }
    }

    /// <summary>Units the formulas and ResultStr know, and how numbers are written.</summary>
    internal static class Units
    {
        internal static double Factor(string unit)
        {
            switch (unit.ToLowerInvariant())
            {
                case "in":
                case "in.":
                case "inch":
                case "\"":
                    return 1.0;
                case "ft":
                    return 12.0;
                case "mm":
                    return 1.0 / 25.4;
                case "cm":
                    return 1.0 / 2.54;
                case "m":
                    return 1.0 / 0.0254;
                case "pt":
                    return 1.0 / 72.0;
                case "deg":
                    return Math.PI / 180.0;
                case "rad":
                    return 1.0;
                case "%":
                    return 0.01;
                default:
                    // Visio also accepts further units, such as yards, picas and ciceros, and more
                    // spellings of the listed ones. This stub throws for any unit not named here.
                    throw new ArgumentException("Unknown unit " + unit + ".", "unit");
            }
        }

        internal static double Parse(string number)
        {
            return double.Parse(number, NumberStyles.Float, CultureInfo.InvariantCulture);
        }

        /// <summary>A number as a formula writes it, keeping up to 15 decimals.</summary>
        internal static string Formula(double value)
        {
            return (value == 0 ? 0.0 : value).ToString("0.###############", CultureInfo.InvariantCulture);
        }

        /// <summary>A number as ResultStr shows it: rounded to 10 decimals.</summary>
        internal static string Display(double value)
        {
            double rounded = Math.Round(value, 10);
            return (rounded == 0 ? 0.0 : rounded).ToString("0.##########", CultureInfo.InvariantCulture);
        }
    }
}
