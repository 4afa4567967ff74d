// Stands in for Visio's toolbar objects (Visio is not to be had here): a UIObject holds toolbar
// sets, a set holds toolbars, a toolbar holds items. Indexes are 0-based; AddAt past the end
// appends.

using System;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Visio
{
    public sealed class UIObject
    {
        private UIObject()
        {
            ToolbarSets = new ToolbarSets();
        }

        public ToolbarSets ToolbarSets { get; private set; }

        /// <summary>A deep copy: changing it leaves this UIObject as it is.</summary>
        public UIObject Clone
        {
            get
            {
                var copy = new UIObject();
                foreach (ToolbarSet set in ToolbarSets.List)
                {
                    copy.ToolbarSets.List.Add(set.CopyOf());
                }
                return copy;
            }
        }

        /// <summary>Visio's built-in toolbars: the drawing window's set with Standard and Formatting.</summary>
        internal static UIObject CreateBuiltIn()
        {
            var ui = new UIObject();
            var drawing = new ToolbarSet((int)VisUIObjSets.visUIObjSetDrawing, "Drawing");
            drawing.Toolbars.AddBuiltIn("Standard", "New", "Open", "Save", "Print");
            drawing.Toolbars.AddBuiltIn("Formatting", "Font", "Font Size", "Bold", "Italic");
            ui.ToolbarSets.List.Add(drawing);
            return ui;
        }
    }

    public sealed class ToolbarSets
    {
        internal ToolbarSets()
        {
            List = new List<ToolbarSet>();
        }

        internal List<ToolbarSet> List { get; private set; }

        public short Count
        {
            get { return (short)List.Count; }
        }

        public ToolbarSet this[int lIndex]
        {
            get { return List[lIndex]; }
        }

        /// <summary>The set with this ID, e.g. visUIObjSetDrawing (2).</summary>
        public ToolbarSet ItemAtID(int lID)
        {
            foreach (ToolbarSet set in List)
            {
                if (set.SetID == lID)
                {
                    return set;
                }
            }
            throw new ArgumentException("No toolbar set has ID " + lID + ".", "lID");
        }
    }

    public sealed class ToolbarSet
    {
        internal ToolbarSet(int setID, string caption)
        {
            SetID = setID;
            Caption = caption;
            Toolbars = new Toolbars();
        }

        public int SetID { get; private set; }

        public string Caption { get; set; }

        public Toolbars Toolbars { get; private set; }

        internal ToolbarSet CopyOf()
        {
            var copy = new ToolbarSet(SetID, Caption);
            foreach (Toolbar toolbar in Toolbars.List)
            {
                copy.Toolbars.List.Add(toolbar.CopyOf());
            }
            return copy;
        }
    }

    public sealed class Toolbars
    {
        internal Toolbars()
        {
            List = new List<Toolbar>();
        }

        internal List<Toolbar> List { get; private set; }

        public short Count
        {
            get { return (short)List.Count; }
        }

        public Toolbar this[int lIndex]
        {
            get { return List[lIndex]; }
        }

        /// <summary>Inserts a new, not yet enabled toolbar at lIndex; an index past the end appends.</summary>
        public Toolbar AddAt(int lIndex)
        {
            if (lIndex < 0)
            {
                throw new ArgumentOutOfRangeException("lIndex");
            }
            var toolbar = new Toolbar("", false);
            List.Insert(Math.Min(lIndex, List.Count), toolbar);
            return toolbar;
        }

        internal void AddBuiltIn(string caption, params string[] items)
        {
            var toolbar = new Toolbar(caption, true);
            foreach (string actionText in items)
            {
                toolbar.ToolbarItems.AddAt(toolbar.ToolbarItems.Count).ActionText = actionText;
            }
            List.Add(toolbar);
        }
    }

    public sealed class Toolbar
    {
        internal Toolbar(string caption, bool enabled)
        {
            Caption = caption;
            Enabled = enabled;
            ToolbarItems = new ToolbarItems();
        }

        public string Caption { get; set; }

        public bool Enabled { get; set; }

        public ToolbarItems ToolbarItems { get; private set; }

        internal Toolbar CopyOf()
        {
            var copy = new Toolbar(Caption, Enabled);
            foreach (ToolbarItem item in ToolbarItems.List)
            {
                copy.ToolbarItems.List.Add(item.CopyOf());
            }
            return copy;
        }
    }

    public sealed class ToolbarItems
    {
        internal ToolbarItems()
        {
            List = new List<ToolbarItem>();
        }

        internal List<ToolbarItem> List { get; private set; }

        public short Count
        {
            get { return (short)List.Count; }
        }

        public ToolbarItem this[int lIndex]
        {
            get { return List[lIndex]; }
        }

        /// <summary>Inserts a new item at lIndex; an index past the end appends.</summary>
        public ToolbarItem AddAt(int lIndex)
        {
            if (lIndex < 0)
            {
                throw new ArgumentOutOfRangeException("lIndex");
            }
            var item = new ToolbarItem();
            List.Insert(Math.Min(lIndex, List.Count), item);
            return item;
        }
    }

    /// <summary>A toolbar button. Clicking it runs Application.Addons[AddOnName].Run(AddOnArgs).</summary>
    public sealed class ToolbarItem
    {
        public string ActionText { get; set; } = "";

        public short CntrlType { get; set; }

        public string AddOnName { get; set; } = "";

        public string AddOnArgs { get; set; } = "";

        /// <summary>The icon file given to IconFileName (stand-in only: Visio has no getter).</summary>
        public string IconFile { get; private set; } = "";

        /// <summary>Records the file the button's icon comes from; the stand-in draws nothing.</summary>
        public void IconFileName(string IconFileName)
        {
            IconFile = IconFileName ?? "";
        }

        internal ToolbarItem CopyOf()
        {
            return new ToolbarItem
            {
                ActionText = ActionText,
                CntrlType = CntrlType,
                AddOnName = AddOnName,
                AddOnArgs = AddOnArgs,
                IconFile = IconFile
            };
        }
    }
}
