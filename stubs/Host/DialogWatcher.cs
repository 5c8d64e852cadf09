// The start program's watcher of modal dialogs: while active, every modal dialog or message box that opens on the
// thread that started the watcher is recorded (title and text) and closed - a message box by its default button
// (as Enter would), any other dialog by cancelling it - so a run from the command line or a test never hangs.
// Usage: using (var w = new Host.DialogWatcher()) { command.OnClick(); } then read w.Seen.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace Host
{
    public sealed class DialogWatcher : IDisposable
    {
        /// <summary>One dialog seen: its title, its text, and the button that closed it ("" when cancelled).</summary>
        public sealed class Dialog
        {
            public string Title { get; internal set; }
            public string Text { get; internal set; }
            public string Answer { get; internal set; }
            public bool IsMessageBox { get; internal set; }
            public override string ToString() { return Title + ": " + Text; }
        }

        private readonly Timer timer;
        private readonly List<Dialog> seen = new List<Dialog>();
        private readonly HashSet<Form> handled = new HashSet<Form>();

        /// <summary>Message boxes get their default button (true, as Enter) or are cancelled (false).</summary>
        public bool PressDefaultButton { get; set; } = true;

        /// <summary>Raised after a dialog was recorded, before it closes.</summary>
        public event Action<Dialog> DialogSeen;

        public IList<Dialog> Seen { get { return seen.AsReadOnly(); } }

        /// <summary>Starts watching on the calling thread (the thread whose dialogs are to be closed).</summary>
        public DialogWatcher(int intervalMilliseconds = 100)
        {
            timer = new Timer { Interval = intervalMilliseconds };
            timer.Tick += (s, e) => Check();
            timer.Start();
        }

        public bool Active { get { return timer.Enabled; } }

        /// <summary>Leaves that open form alone (one its caller answers itself).</summary>
        public void Leave(Form form) { handled.Add(form); }

        public void Stop() { timer.Stop(); }

        public void Dispose() { timer.Stop(); timer.Dispose(); }

        private void Check()
        {
            foreach (var f in Application.OpenForms.Cast<Form>().ToArray())
            {
                if (f == null || f.IsDisposed || !f.Modal || !f.Visible || handled.Contains(f)) continue;
                handled.Add(f);
                var d = Record(f);
                seen.Add(d);
                // Answered from the dialog's own loop, once this tick is over, so that a dialog that the answer opens
                // in turn (a message box of its OK) is watched too.
                f.BeginInvoke((Action)(() =>
                {
                    try { var h = DialogSeen; if (h != null) h(d); }
                    finally { if (!f.IsDisposed && f.Visible) Close(f, d); } // else the handler closed or hid it: left as it left it
                }));
            }
            handled.RemoveWhere(f => f.IsDisposed || !f.Visible);
        }

        private static Dialog Record(Form f)
        {
            var d = new Dialog { Title = f.Text ?? "" };
            var textField = f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
            if (textField != null)
            {
                d.IsMessageBox = true;
                d.Text = Convert.ToString(textField.GetValue(f));
            }
            else
            {
                d.Text = string.Join(" | ", Texts(f).Where(t => !string.IsNullOrWhiteSpace(t)).Take(20));
            }
            return d;
        }

        private static IEnumerable<string> Texts(Control c)
        {
            foreach (Control child in c.Controls)
            {
                if (!child.Visible) continue;
                if (child is Label || child is TextBoxBase) yield return child.Text;
                foreach (var t in Texts(child)) yield return t;
            }
        }

        private void Close(Form f, Dialog d)
        {
            var accept = f.AcceptButton as Button;
            if (d.IsMessageBox && PressDefaultButton && accept != null)
            {
                d.Answer = accept.Text;
                accept.PerformClick();
                if (f.Visible) f.Close();
                return;
            }
            d.Answer = "";
            f.Close(); // as a user's close: a modal form's DialogResult becomes Cancel
        }
    }
}
