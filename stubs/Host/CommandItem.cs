// The start program's placed command (ICommandItem): makes the part's command once, calls OnCreate(application) once,
// then OnClick on each Execute; a tool becomes the application's current tool.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;

namespace Host
{
    public class CommandItem : ICommandItem
    {
        private readonly Type type;
        private object instance;
        private bool created;
        private string caption;

        public CommandItem(Type type) { this.type = type; }

        public Type Type { get { return type; } }

        /// <summary>The part's command object (made on first use, without OnCreate).</summary>
        public object Command
        {
            get
            {
                if (instance == null) instance = Activator.CreateInstance(type);
                return instance;
            }
        }

        public ICommand AsCommand { get { return Command as ICommand; } }
        public bool IsTool { get { return Command is ITool; } }
        public bool Created { get { return created; } }

        /// <summary>Calls OnCreate with the application the first time.</summary>
        public void EnsureCreated()
        {
            if (created) return;
            created = true;
            var c = AsCommand;
            if (c != null) c.OnCreate(new AppRef());
        }

        /// <summary>Enabled after OnCreate (as the host asks before offering a click).</summary>
        public bool Enabled
        {
            get
            {
                var c = AsCommand;
                if (c == null) return true;
                if (!created) return true;
                try { return c.Enabled; } catch { return false; }
            }
        }

        public string Caption
        {
            get { if (caption != null) return caption; var c = AsCommand; return Safe(() => c == null ? null : c.Caption) ?? type.Name; }
            set { caption = value; }
        }
        public string Category { get { var c = AsCommand; return Safe(() => c == null ? null : c.Category) ?? ""; } }
        public string Name { get { var c = AsCommand; return Safe(() => c == null ? null : c.Name) ?? type.FullName; } }
        public string Message { get { var c = AsCommand; return Safe(() => c == null ? null : c.Message) ?? ""; } }

        public UID ID
        {
            get { return new UID { Value = PartLoader.ProgIdOf(type) ?? type.GUID.ToString("B").ToUpperInvariant() }; }
        }

        /// <summary>Clicks the command: OnCreate once, then (when enabled) OnClick; a tool also becomes the current tool.
        /// Returns false when the command is not enabled.</summary>
        public bool Click()
        {
            EnsureCreated();
            if (!Enabled) return false;
            var app = new AppRef();
            if (IsTool)
            {
                var previous = app.CurrentTool as CommandItem;
                if (previous != null && previous != this)
                {
                    var pt = previous.Command as ITool;
                    if (pt != null) { try { pt.Deactivate(); } catch { } }
                }
                app.CurrentTool = this;
            }
            var c = AsCommand;
            if (c != null) c.OnClick();
            return true;
        }

        public void Execute() { Click(); }

        private static string Safe(Func<string> f)
        {
            try { return f(); } catch { return null; }
        }

        public override string ToString() { return Caption; }
    }
}
