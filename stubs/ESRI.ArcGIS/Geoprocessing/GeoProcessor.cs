// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.GeoProcessor: keeps its settings, environment values
// and toolboxes; runs the functions of the registered function factories through the start program, and of the
// host's own tools the attribute index ones (AddIndex, RemoveIndex) and those in GeoProcessor.<tool>.cs files; it
// refuses the others with the tool's name.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    [ProgId("esriGeoprocessing.GeoProcessor")]
    public partial class GeoProcessor : IGeoProcessor, IGeoProcessor2
    {
        private readonly Dictionary<string, object> env = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly List<string> toolboxes = new List<string>();

        public bool AddOutputsToMap { get; set; } = true;
        public bool OverwriteOutput { get; set; }

        public object GetEnvironmentValue(string environmentName)
        {
            object v;
            return env.TryGetValue(environmentName ?? "", out v) ? v : null;
        }

        public void SetEnvironmentValue(string environmentName, object value) { env[environmentName ?? ""] = value; }

        public void AddToolbox(string toolbox) { if (!toolboxes.Contains(toolbox)) toolboxes.Add(toolbox); }

        /// <summary>The start program's runner of the functions of the registered function factories (tool name,
        /// values, tracker): their messages, or null when no such function is registered.</summary>
        public static Func<string, IVariantArray, ITrackCancel, IGPMessages> FunctionTools;
        private IGPMessages returnMessages;

        /// <summary>Runs a function of a registered function factory (name, name_alias or alias.name); the host's own
        /// geoprocessing tools are not available here. A run ending in an error throws, as the host's does.</summary>
        public IGeoProcessorResult Execute(string name, IVariantArray values, ITrackCancel trackCancel)
        {
            string tool = System.Text.RegularExpressions.Regex.Replace(name ?? "", "(_(management|analysis|conversion)$|^(management|analysis|conversion)\\.)", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if (string.Equals(tool, "AddIndex", StringComparison.OrdinalIgnoreCase) || string.Equals(tool, "RemoveIndex", StringComparison.OrdinalIgnoreCase))
                return IndexTool(name, string.Equals(tool, "AddIndex", StringComparison.OrdinalIgnoreCase), values);
            // The host's other tools here: a method "Tool<name>(name, values)" each, in a file GeoProcessor.<name>.cs.
            var hostTool = typeof(GeoProcessor).GetMethod("Tool" + tool, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.IgnoreCase);
            if (hostTool != null)
            {
                try { return (IGeoProcessorResult)hostTool.Invoke(this, new object[] { name, values }); }
                catch (System.Reflection.TargetInvocationException e) { throw e.InnerException; }
            }
            var messages = FunctionTools == null ? null : FunctionTools(name, values, trackCancel);
            if (messages == null) throw new COMException("The geoprocessing tool " + name + " is not available.");
            returnMessages = messages;
            if (messages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
            {
                var errors = new List<string>();
                for (int i = 0; i < messages.Count; i++) if (messages.GetMessage(i).IsError()) errors.Add(messages.GetMessage(i).Description);
                throw new COMException("Failed to execute (" + name + "). " + string.Join(" ", errors));
            }
            return new GeoProcessorResult(messages);
        }

        public IGPMessages GetReturnMessages() { return returnMessages; }

        /// <summary>The host's attribute index tools: AddIndex (input, fields ";"-separated, index name, UNIQUE,
        /// ASCENDING) and RemoveIndex (input, index names) on the index list of the table of a layer or a path.</summary>
        private IGeoProcessorResult IndexTool(string name, bool add, IVariantArray values)
        {
            var table = values == null || values.Count < 2 ? null : TableOf(values.Element(0));
            if (table == null) throw new COMException("Failed to execute (" + name + "). The input does not exist.");
            var cls = (IClass)table;
            if (add)
            {
                IFieldsEdit fields = new Fields();
                foreach (var f in Convert.ToString(values.Element(1)).Split(';'))
                {
                    int i = table.FindField(f.Trim());
                    if (i < 0) throw new COMException("Failed to execute (" + name + "). The field " + f + " does not exist.");
                    fields.AddField(table.Fields.Field(i));
                }
                string index = values.Count > 2 ? Convert.ToString(values.Element(2)) : Convert.ToString(values.Element(1));
                cls.AddIndex(new Index { Name = index, Fields = (IFields)fields, IsUnique = values.Count > 3 && string.Equals(Convert.ToString(values.Element(3)), "UNIQUE", StringComparison.OrdinalIgnoreCase), IsAscending = values.Count <= 4 || string.Equals(Convert.ToString(values.Element(4)), "ASCENDING", StringComparison.OrdinalIgnoreCase) });
            }
            else
            {
                foreach (var n in Convert.ToString(values.Element(1)).Split(';'))
                {
                    int k;
                    if (cls.Indexes.FindIndex(n.Trim(), out k)) cls.DeleteIndex(cls.Indexes.Index(k));
                }
            }
            var messages = new GPMessages();
            messages.AddMessage("Succeeded (" + name + ").");
            returnMessages = messages;
            return new GeoProcessorResult(messages);
        }

        /// <summary>The layers and table views the host's tools made (MakeFeatureLayer, MakeTableView, MakeQueryTable)
        /// by their names: the host keeps them for the session, for the tools that name them later.</summary>
        internal static readonly Dictionary<string, object> Views = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>A tool's input: a layer, a table, the name of a view the tools made or of a layer or standalone
        /// table of the focus map, or a catalog path (folder\name).</summary>
        private static ITable TableOf(object input)
        {
            input = Named(input);
            if (input is ESRI.ArcGIS.Carto.IFeatureLayer layer) return (ITable)layer.FeatureClass;
            if (input is ITable table) return table;
            var path = Convert.ToString(input);
            if (string.IsNullOrEmpty(System.IO.Path.GetDirectoryName(path.Replace('\\', '/')))) return null;
            try { return new GPUtilities().OpenTableFromString(path); }
            catch (COMException) { return null; }
        }

        /// <summary>The view the tools made of that name, else the layer or standalone table's table of the focus map
        /// of that name (for a name without folder), else the input itself.</summary>
        private static object Named(object input)
        {
            if (!(input is string name)) return input;
            object view;
            lock (Views) if (Views.TryGetValue(name, out view)) return view;
            if (name.Contains("\\") || name.Contains("/")) return input;
            return new GPUtilities().FindMapLayer(name) ?? (object)MapTable(name) ?? input;
        }

        /// <summary>The table of the focus map's standalone table of that name (null where there is none).</summary>
        internal static ITable MapTable(string name)
        {
            var tables = ((ESRI.ArcGIS.ArcMapUI.IMxDocument)new ESRI.ArcGIS.Framework.AppRef().Document).FocusMap as ESRI.ArcGIS.Carto.IStandaloneTableCollection;
            for (int i = 0; tables != null && i < tables.StandaloneTableCount; i++)
                if (string.Equals(tables.StandaloneTable(i).Name, name, StringComparison.OrdinalIgnoreCase)) return tables.StandaloneTable(i).Table;
            return null;
        }

        /// <summary>The host's tools are not here: one error message saying so.</summary>
        public IGPMessages Validate(object tool, IVariantArray values, bool updateValues)
        {
            var m = new GPMessages();
            m.AddError(1, "The geoprocessing tool " + tool + " is not available.");
            return m;
        }

        /// <summary>A tool named by a value or text (toolbox\Name_alias, Name_alias or Name): a function of a registered
        /// function factory; the host's own tools are not here, so none of them opens.</summary>
        public object Open(object tool)
        {
            string text = ((tool is IGPValue v ? v.GetAsText() : Convert.ToString(tool)) ?? "").Replace('/', '\\');
            var found = new ESRI.ArcGIS.GeoprocessingUI.ArcToolbox().GetToolbyNameString(text.Substring(text.LastIndexOf('\\') + 1));
            if (found == null) throw new COMException("The geoprocessing tool " + tool + " is not available.");
            return found;
        }

        /// <summary>The toolboxes added so far whose names fit the wild card (* and ?).</summary>
        public IGpEnumList ListToolboxes(string wildCard)
        {
            var re = new System.Text.RegularExpressions.Regex("^" + System.Text.RegularExpressions.Regex.Escape(string.IsNullOrEmpty(wildCard) ? "*" : wildCard).Replace("\\*", ".*").Replace("\\?", ".") + "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            return new GpEnumList(toolboxes.FindAll(t => re.IsMatch(t)));
        }
    }
}
