// Stands in for Visio's Document with its pages, colour palette and fonts (Visio is not to be had
// here). Save, SaveAs and Close write nothing; they raise the document events Visio raises.

using System;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Visio
{
    public sealed class Document
    {
        private readonly List<Page> pages = new List<Page>();

        internal Document(Application application, string templateName)
        {
            Application = application;
            EventList = new EventList(this);
            DocumentSheet = Shape.CreateSheet(this, null, (short)VisShapeTypes.visTypeDoc, templateName);
            Pages = new Pages(this, pages);
            Colors = new Colors();
            Fonts = new Fonts();
            // Every new document starts with exactly one page, numbered 1, whatever template it
            // names; Visio gives a document made from a template the pages that template holds.
            pages.Add(new Page(this, 1));
        }

        public Application Application { get; private set; }

        /// <summary>The document's sheet; its Name is the template name the document was made from.</summary>
        public Shape DocumentSheet { get; private set; }

        public Pages Pages { get; private set; }

        public EventList EventList { get; private set; }

        public Colors Colors { get; private set; }

        public Fonts Fonts { get; private set; }

        /// <summary>1-based position in Application.Documents.</summary>
        public short Index
        {
            get { return Application.IndexOf(this); }
        }

        /// <summary>Nothing until SetCustomToolbars is called.</summary>
        public UIObject CustomToolbars { get; private set; }

        public void SetCustomToolbars(UIObject UIToolbarsObject)
        {
            // This stub only stores the object and changes no window's toolbars, whereas Visio's
            // SetCustomToolbars replaces the toolbars shown for the document.
            CustomToolbars = UIToolbarsObject;
        }

        /// <summary>Fires before-save, then saved.</summary>
        public void Save()
        {
            RaiseEvent(EventCodes.BeforeDocumentSave, this, CommandLine());
            RaiseEvent(EventCodes.DocumentSaved, this, CommandLine());
        }

        /// <summary>Fires before-save-as, then saved-as.</summary>
        public void SaveAs(string FileName)
        {
            if (string.IsNullOrEmpty(FileName))
            {
                throw new ArgumentException("A file name is needed.", "FileName");
            }
            RaiseEvent(EventCodes.BeforeDocumentSaveAs, this, CommandLine());
            RaiseEvent(EventCodes.DocumentSavedAs, this, CommandLine());
        }

        /// <summary>Fires before-close, then removes the document and its windows.</summary>
        public void Close()
        {
            RaiseEvent(EventCodes.BeforeDocumentClose, this, CommandLine());
            Application.Remove(this);
        }

        /// <summary>A document event reaches the document's sinks, then the application's.</summary>
        internal void RaiseEvent(short code, object subject, string moreInfo)
        {
            Application.Raise(code, subject, moreInfo, null, EventList, Application.EventList);
        }

        internal string CommandLine()
        {
            return "/doc=" + Index;
        }
    }

    public sealed class Pages
    {
        private readonly Document document;
        private readonly List<Page> list;

        internal Pages(Document document, List<Page> list)
        {
            this.document = document;
            this.list = list;
        }

        public short Count
        {
            get { return (short)list.Count; }
        }

        /// <summary>1-based.</summary>
        public Page this[int index]
        {
            get
            {
                // Only a 1-based number is taken here; Visio's Pages.Item also accepts a page
                // name.
                if (index < 1 || index > list.Count)
                {
                    throw new ArgumentOutOfRangeException("index");
                }
                return list[index - 1];
            }
        }

        /// <summary>Adds a page at the end and fires page added.</summary>
        public Page Add()
        {
            var page = new Page(document, list.Count + 1);
            list.Add(page);
            document.RaiseEvent(EventCodes.PageAdded, page, page.CommandLine());
            return page;
        }

        internal short IndexOf(Page page)
        {
            return (short)(list.IndexOf(page) + 1);
        }

    }

    /// <summary>The document's colour palette: Visio's default 24 colours, indexed from 0.</summary>
    public sealed class Colors
    {
        private static readonly byte[,] DefaultPalette =
        {
            { 0, 0, 0 }, { 255, 255, 255 }, { 255, 0, 0 }, { 0, 255, 0 }, { 0, 0, 255 }, { 255, 255, 0 },
            { 255, 0, 255 }, { 0, 255, 255 }, { 128, 0, 0 }, { 0, 128, 0 }, { 0, 0, 128 }, { 128, 128, 0 },
            { 128, 0, 128 }, { 0, 128, 128 }, { 192, 192, 192 }, { 230, 230, 230 }, { 205, 205, 205 },
            { 179, 179, 179 }, { 154, 154, 154 }, { 128, 128, 128 }, { 102, 102, 102 }, { 77, 77, 77 },
            { 51, 51, 51 }, { 26, 26, 26 }
        };

        private readonly List<Color> list = new List<Color>();

        internal Colors()
        {
            for (int i = 0; i < DefaultPalette.GetLength(0); i++)
            {
                list.Add(new Color(DefaultPalette[i, 0], DefaultPalette[i, 1], DefaultPalette[i, 2]));
            }
        }

        public short Count
        {
            get { return (short)list.Count; }
        }

        /// <summary>0-based: the palette index a colour cell holds.</summary>
        public Color this[int index]
        {
            get
            {
                if (index < 0 || index >= list.Count)
                {
                    throw new ArgumentOutOfRangeException("index");
                }
                return list[index];
            }
        }
    }

    public sealed class Color
    {
        internal Color(short red, short green, short blue)
        {
            Red = red;
            Green = green;
            Blue = blue;
        }

        public short Red { get; private set; }

        public short Green { get; private set; }

        public short Blue { get; private set; }
    }

    /// <summary>The document's fonts; a character's Font cell holds a font's ID.</summary>
    public sealed class Fonts
    {
        /// <summary>
        /// This stub holds a fixed list of five fonts with IDs 0 to 4, in array order, whereas
        /// Visio's Fonts collection has one Font for each font installed on the system, with
        /// Visio's own IDs.
        /// </summary>
        private static readonly string[] DefaultFonts = { "Arial", "Times New Roman", "Courier New", "Symbol", "MS Gothic" };

        private readonly List<Font> list = new List<Font>();

        internal Fonts()
        {
            for (int i = 0; i < DefaultFonts.Length; i++)
            {
                list.Add(new Font(i, DefaultFonts[i]));
            }
        }

        public Font ItemFromID(int nID)
        {
            foreach (Font font in list)
            {
                if (font.ID == nID)
                {
                    return font;
                }
            }
            throw new ArgumentException("No font has ID " + nID + ".", "nID");
        }
    }

    public sealed class Font
    {
        internal Font(int id, string name)
        {
            ID = id;
            Name = name;
        }

        public int ID { get; private set; }

        public string Name { get; private set; }
    }
}
