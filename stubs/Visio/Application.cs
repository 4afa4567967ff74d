// Stands in for Visio's Application, its documents, windows, selections and add-ons (Visio is not
// to be had here). A host creates Visio with `new Application()`.

using System;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Visio
{
    public sealed class Application
    {
        private readonly List<Document> documents = new List<Document>();
        private readonly List<Window> windows = new List<Window>();
        private readonly Dictionary<int, string> eventInfos = new Dictionary<int, string>();
        private int lastSequenceNumber;
        private int mostRecentSequenceNumber;

        public Application()
        {
            Documents = new Documents(this, documents);
            EventList = new EventList(this);
            Addons = new Addons(this);
        }

        public Documents Documents { get; private set; }

        public EventList EventList { get; private set; }

        public Addons Addons { get; private set; }

        public Window ActiveWindow { get; private set; }

        public Document ActiveDocument
        {
            get { return ActiveWindow == null ? null : ActiveWindow.Document; }
        }

        public Page ActivePage
        {
            get { return ActiveWindow == null ? null : ActiveWindow.Page; }
        }

        /// <summary>There is no undo model; a test sets this to act as an undo or redo in progress.</summary>
        public bool IsUndoingOrRedoing { get; set; }

        /// <summary>Nothing: no host here gives the application custom toolbars.</summary>
        public UIObject CustomToolbars { get; private set; }

        /// <summary>A new copy of Visio's built-in toolbars; 0 (visToolBarMSOffice) is the only flavour.</summary>
        public UIObject BuiltInToolbars(short fWhichToolbars)
        {
            if (fWhichToolbars != 0)
            {
                throw new ArgumentException("Only the built-in toolbar flavour 0 exists.", "fWhichToolbars");
            }
            return UIObject.CreateBuiltIn();
        }

        /// <summary>
        /// Fires the marker event (visEvtApp + visEvtMarker) on the application's sinks at once, with
        /// the Application as source; EventInfo gives the context while and after it fires.
        /// </summary>
        public int QueueMarkerEvent(string ContextString)
        {
            string context = ContextString ?? "";
            return Raise(EventCodes.Marker, this, context, context, EventList);
        }

        /// <summary>
        /// The extra information of an event: visEvtIdMostRecent (0) for the most recent one, or its
        /// sequence number. Only marker events carry any; for others the string is empty.
        /// </summary>
        public string EventInfo(int eventSeqNum)
        {
            int sequenceNumber = eventSeqNum == (int)VisEventCodes.visEvtIdMostRecent ? mostRecentSequenceNumber : eventSeqNum;
            string info;
            return eventInfos.TryGetValue(sequenceNumber, out info) ? info : "";
        }

        /// <summary>Gives the event the next sequence number and fires it on each list in turn.</summary>
        internal int Raise(short code, object subject, object moreInfo, string info, params EventList[] lists)
        {
            int sequenceNumber = ++lastSequenceNumber;
            mostRecentSequenceNumber = sequenceNumber;
            if (info != null)
            {
                eventInfos[sequenceNumber] = info;
            }
            foreach (EventList list in lists)
            {
                list.Fire(code, sequenceNumber, subject, moreInfo);
            }
            return sequenceNumber;
        }

        /// <summary>Opens a drawing window on page, makes it active and fires window added.</summary>
        internal Window OpenWindow(Page page)
        {
            var window = new Window(this, page);
            windows.Add(window);
            ActiveWindow = window;
            Raise(EventCodes.WindowAdded, window, null, null, EventList);
            return window;
        }

        internal void Activate(Window window)
        {
            if (!windows.Contains(window))
            {
                throw new InvalidOperationException("The window is closed.");
            }
            ActiveWindow = window;
        }

        internal short IndexOf(Document document)
        {
            return (short)(documents.IndexOf(document) + 1);
        }

        /// <summary>Removes a closed document and its windows; the last window left becomes active.</summary>
        internal void Remove(Document document)
        {
            windows.RemoveAll(w => w.Document == document);
            documents.Remove(document);
            if (ActiveWindow != null && ActiveWindow.Document == document)
            {
                ActiveWindow = windows.Count > 0 ? windows[windows.Count - 1] : null;
            }
        }
    }

    public sealed class Documents
    {
        private readonly Application application;
        private readonly List<Document> list;

        internal Documents(Application application, List<Document> list)
        {
            this.application = application;
            this.list = list;
        }

        public short Count
        {
            get { return (short)list.Count; }
        }

        /// <summary>1-based, in the order the documents were added.</summary>
        public Document this[int index]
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

        /// <summary>
        /// Creates a drawing with one page whose DocumentSheet is named FileName, opens its drawing
        /// window, makes it active and fires window added.
        /// </summary>
        public Document Add(string FileName)
        {
            var document = new Document(application, FileName);
            list.Add(document);
            application.OpenWindow(document.Pages[1]);
            return document;
        }

        /// <summary>As Add; with visAddHidden in Flags no window is opened and no event fires.</summary>
        public Document AddEx(string FileName, VisMeasurementSystem MeasurementSystem = VisMeasurementSystem.visMSDefault,
                              int Flags = 0, int LangID = 0)
        {
            if ((Flags & (int)VisOpenSaveArgs.visAddHidden) == 0)
            {
                return Add(FileName);
            }
            var document = new Document(application, FileName);
            list.Add(document);
            return document;
        }
    }

    /// <summary>A drawing window showing one page; it keeps the user's selection.</summary>
    public sealed class Window
    {
        private readonly List<Shape> selected = new List<Shape>();
        private Page page;

        internal Window(Application application, Page page)
        {
            Application = application;
            this.page = page;
            Type = (short)VisWinTypes.visDrawing;
            SubType = (short)VisWinTypes.visPageWin;
        }

        public Application Application { get; private set; }

        public Document Document
        {
            get { return page.Document; }
        }

        /// <summary>The page shown; setting another page of the same document turns to it.</summary>
        public Page Page
        {
            get { return page; }
            set
            {
                if (value == null || value.Document != Document)
                {
                    throw new ArgumentException("The page must belong to the window's document.");
                }
                page = value;
                selected.Clear();
            }
        }

        public short Type { get; private set; }

        public short SubType { get; private set; }

        /// <summary>A new Selection holding the shapes selected now.</summary>
        public Selection Selection
        {
            get { return new Selection(this, selected.ToArray()); }
        }

        public void Activate()
        {
            Application.Activate(this);
        }

        /// <summary>
        /// SelectAction: visSelect adds the shape, visDeselect removes it, visDeselectAll (alone or
        /// added to one of them) first clears the selection. The shape must be on the window's page.
        /// </summary>
        public void Select(Shape SheetObject, short SelectAction)
        {
            if (SheetObject == null || SheetObject.ContainingPage != page || SheetObject.Parent != page.PageSheet)
            {
                throw new ArgumentException("Only shapes at the top of the window's page can be selected.");
            }
            if ((SelectAction & (short)VisSelectArgs.visDeselectAll) != 0)
            {
                selected.Clear();
            }
            switch (SelectAction & 0xFF)
            {
                case 0:
                    break;
                case (int)VisSelectArgs.visSelect:
                    if (!selected.Contains(SheetObject))
                    {
                        selected.Add(SheetObject);
                    }
                    break;
                case (int)VisSelectArgs.visDeselect:
                    selected.Remove(SheetObject);
                    break;
                default:
                    throw new ArgumentException("Unsupported select action.", "SelectAction");
            }
        }

        public void DeselectAll()
        {
            selected.Clear();
        }

        internal void SetSelection(Shape shape)
        {
            selected.Clear();
            selected.Add(shape);
        }
    }

    /// <summary>The shapes selected in a window when the Selection was taken.</summary>
    public sealed class Selection
    {
        private readonly Window window;
        private readonly Shape[] shapes;

        internal Selection(Window window, Shape[] shapes)
        {
            this.window = window;
            this.shapes = shapes;
        }

        public int Count
        {
            get { return shapes.Length; }
        }

        /// <summary>1-based, in the order the shapes were selected.</summary>
        public Shape this[int index]
        {
            get
            {
                if (index < 1 || index > shapes.Length)
                {
                    throw new ArgumentOutOfRangeException("index");
                }
                return shapes[index - 1];
            }
        }

        /// <summary>Groups the selected shapes (see Page) and selects the new group.</summary>
        public Shape Group()
        {
            Shape group = window.Page.Group(shapes);
            window.SetSelection(group);
            return group;
        }
    }

    /// <summary>The add-ons Visio can run; the only one here is QueueMarkerEvent.</summary>
    public sealed class Addons
    {
        private readonly Addon[] addons;

        internal Addons(Application application)
        {
            addons = new[] { new Addon("QueueMarkerEvent", application.QueueMarkerEvent) };
        }

        public short Count
        {
            get { return (short)addons.Length; }
        }

        public Addon this[string NameOrIndex]
        {
            get
            {
                foreach (Addon addon in addons)
                {
                    if (string.Equals(addon.Name, NameOrIndex, StringComparison.OrdinalIgnoreCase))
                    {
                        return addon;
                    }
                }
                throw new ArgumentException("No add-on named " + NameOrIndex + ".", "NameOrIndex");
            }
        }
    }

    public sealed class Addon
    {
        private readonly Func<string, int> run;

        internal Addon(string name, Func<string, int> run)
        {
            Name = name;
            this.run = run;
        }

        public string Name { get; private set; }

        /// <summary>Runs the add-on with ArgString as its arguments.</summary>
        public void Run(string ArgString)
        {
            run(ArgString);
        }
    }
}
