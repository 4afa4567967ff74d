// Stands in for Visio as the add-in's host (Visio is not to be had here). It loads the add-in as
// Visio would, opens a drawing of the add-in's template with a few shapes, and shows one window:
// the toolbar buttons that run the add-in's add-ons, a button that drops the outline master as the add-in's
// stencil does, and the page's size and shapes.

using System;
using System.Drawing;
using System.Windows.Forms;
using Extensibility;
using Microsoft.Office.Interop.Visio;

namespace VisioHost
{
    public class HostForm : Form
    {
        private const string TemplateName = "Digital.NorbeLio.Template";
        private const string OutlineCommand = "/sid=Digital.NorbeLio /cmd=DPIShapeDropped";

        private readonly Microsoft.Office.Interop.Visio.Application app = new Microsoft.Office.Interop.Visio.Application();
        private readonly IDTExtensibility2 addin = new Digital.NorbeLio.Connect();
        private readonly Document drawing;
        private readonly Shape outlineMaster;
        private readonly FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };
        private readonly Label pageSize = new Label { Dock = DockStyle.Top, AutoSize = true, Padding = new Padding(3) };
        private readonly ListBox shapes = new ListBox { Dock = DockStyle.Fill };

        public HostForm()
        {
            Text = "Visio stand-in";
            ClientSize = new Size(640, 360);
            Controls.Add(shapes);
            Controls.Add(pageSize);
            Controls.Add(buttons);

            Array custom = null;
            addin.OnConnection(app, ext_ConnectMode.ext_cm_Startup, null, ref custom);

            // The outline master lives in a hidden stencil: a 6 x 4 in frame that names its kind
            // and, when dropped, queues the add-in's marker event.
            Document stencil = app.Documents.AddEx("Outline", VisMeasurementSystem.visMSDefault, (int)VisOpenSaveArgs.visAddHidden, 0);
            outlineMaster = stencil.Pages[1].DrawRectangle(0, 0, 6, 4);
            outlineMaster.AddNamedRow((short)VisSectionIndices.visSectionUser, "ShapeKind", 0);
            outlineMaster.Cells("User.ShapeKind").FormulaU = "\"Digital.NorbeLio.Shape.DPI\"";
            outlineMaster.Cells("EventDrop").FormulaU = "RUNADDONWARGS(\"QueueMarkerEvent\",\"" + OutlineCommand + "\")";

            // Opening the drawing's window lets the add-in add its toolbar.
            drawing = app.Documents.Add(TemplateName);
            Page page = drawing.Pages[1];
            page.DrawRectangle(0.5, 2.5, 2, 3.5).Cells("FillForegnd").FormulaU = "3";
            page.DrawOval(2.5, 2.5, 4.5, 3.5);
            page.DrawLine(0.5, 0.5, 5.5, 2);
            Shape text = page.DrawRectangle(3, 0.5, 5.5, 1.2);
            text.DeleteSection((short)VisSectionIndices.visSectionFirstComponent);
            text.Text = "Text";

            foreach (Toolbar toolbar in Toolbars())
            {
                for (int i = 0; i < toolbar.ToolbarItems.Count; i++)
                {
                    ToolbarItem item = toolbar.ToolbarItems[i];
                    if (item.AddOnName == "")
                    {
                        continue;
                    }
                    Button button = new Button { Text = item.ActionText, AutoSize = true };
                    button.Click += (sender, e) => Act(() => app.Addons[item.AddOnName].Run(item.AddOnArgs));
                    buttons.Controls.Add(button);
                }
            }
            Button drop = new Button { Text = "Drop outline", AutoSize = true };
            drop.Click += (sender, e) => Act(() => app.ActivePage.Drop(outlineMaster, 3, 2));
            buttons.Controls.Add(drop);
            ShowPage();
        }

        private System.Collections.Generic.IEnumerable<Toolbar> Toolbars()
        {
            Toolbars toolbars = drawing.CustomToolbars.ToolbarSets.ItemAtID((int)VisUIObjSets.visUIObjSetDrawing).Toolbars;
            for (int i = 0; i < toolbars.Count; i++)
            {
                yield return toolbars[i];
            }
        }

        private void Act(Action action)
        {
            action();
            ShowPage();
        }

        private void ShowPage()
        {
            Page page = app.ActivePage;
            pageSize.Text = string.Format("{0}: {1:0.####} x {2:0.####} in", page.Name,
                page.PageSheet.Cells("PageWidth").ResultIU, page.PageSheet.Cells("PageHeight").ResultIU);
            shapes.Items.Clear();
            foreach (Shape shape in page.Shapes)
            {
                shapes.Items.Add(string.Format("{0}  pin {1:0.###}, {2:0.###} in  size {3:0.###} x {4:0.###} in  {5}",
                    shape.Name, shape.Cells("PinX").ResultIU, shape.Cells("PinY").ResultIU,
                    shape.Cells("Width").ResultIU, shape.Cells("Height").ResultIU, shape.Text));
            }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            Array custom = null;
            addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            base.OnFormClosed(e);
        }

        [STAThread]
        public static void Main()
        {
            System.Windows.Forms.Application.Run(new HostForm());
        }
    }
}
