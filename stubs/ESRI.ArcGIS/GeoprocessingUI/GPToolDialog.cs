// Stand-in helper (no host type of its own): the tool dialog GPToolCommandHelper opens, as a plain form: a row a
// parameter of the tool (its display name over a text box, named as the parameter, holding the value passed for it, else
// the tool's default). OK runs the tool through the stand-in's geoprocessor (as --gp runs it: an unchanged default is
// passed as "#"), shows its messages and closes; Ran says whether the run ended without an error. Cancel runs nothing.
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

namespace ESRI.ArcGIS.GeoprocessingUI
{
    internal sealed class GPToolDialog : Form
    {
        private readonly IGPTool tool;
        private readonly TextBox[] boxes;
        private readonly string[] defaults;
        public bool Ran { get; private set; }

        public GPToolDialog(IGPTool tool, IArray values)
        {
            this.tool = tool;
            Text = tool is GPFunctionTool f ? f.Function.DisplayName : tool.Name;
            StartPosition = FormStartPosition.CenterScreen;
            MinimizeBox = MaximizeBox = false;
            IArray info = tool.ParameterInfo;
            int n = info == null ? 0 : info.Count;
            boxes = new TextBox[n];
            defaults = new string[n];
            var rows = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoScroll = true };
            for (int i = 0; i < n; i++)
            {
                var p = (IGPParameter)info.Element(i);
                defaults[i] = p.Value == null ? "" : p.Value.GetAsText() ?? "";
                string passed = values != null && i < values.Count ? TextOf(values.Element(i)) : null;
                boxes[i] = new TextBox { Name = p.Name, Text = string.IsNullOrEmpty(passed) ? defaults[i] : passed, Width = 510 };
                rows.Controls.Add(new Label { Text = p.DisplayName, AutoSize = true, MaximumSize = new System.Drawing.Size(510, 0) });
                rows.Controls.Add(boxes[i]);
            }
            var ok = new Button { Name = "btnOK", Text = "OK" };
            var cancel = new Button { Name = "btnCancel", Text = "Cancel", DialogResult = DialogResult.Cancel };
            ok.Click += (s, e) => RunTool();
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            Controls.Add(rows);
            Controls.Add(buttons);
            AcceptButton = ok;
            CancelButton = cancel;
            Width = 560;
            Height = Math.Min(100 + 46 * n, 640);
        }

        private static string TextOf(object v)
        {
            return v is IGPValue g ? g.GetAsText() : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>The tool run by its name and its toolbox's alias (Name_alias), the values as text.</summary>
        private void RunTool()
        {
            string alias = tool.Toolbox == null ? null : tool.Toolbox.Alias;
            string name = string.IsNullOrEmpty(alias) ? tool.Name : tool.Name + "_" + alias;
            var args = new VarArray();
            for (int i = 0; i < boxes.Length; i++) args.Add(boxes[i].Text == defaults[i] ? "#" : boxes[i].Text);
            var gp = new GeoProcessor();
            string result;
            try
            {
                gp.Execute(name, args, null);
                Ran = true;
                result = "Succeeded (" + name + ").";
            }
            catch (Exception e)
            {
                result = gp.GetReturnMessages() == null ? e.Message : "Failed to execute (" + name + ").";
            }
            var text = new System.Text.StringBuilder();
            IGPMessages messages = gp.GetReturnMessages();
            for (int i = 0; messages != null && i < messages.Count; i++)
            {
                IGPMessage m = messages.GetMessage(i);
                if (m != null && !string.IsNullOrEmpty(m.Description)) text.AppendLine((m.IsError() ? "ERROR: " : m.IsWarning() ? "WARNING: " : "") + m.Description);
            }
            MessageBox.Show(this, text + result, Text);
            DialogResult = DialogResult.OK;
        }
    }
}
