// Stand-in for the host's geoprocessing tool CalculateField (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>CalculateField (in_table, field, expression, VB/PYTHON, code_block): each row of a table, layer or
        /// view (its selection where it has one; a KEEP_COMMON join's matched rows) gets the expression's value. The
        /// expression: fields ([F] in VB, !F! in Python; "table.field" on a joined layer), numbers, strings, None and
        /// str()/float()/int() of a value, evaluated as a VBScript expression by the script control's replacement
        /// (+ - * / &amp; and its functions); a row with a field of no value gets no value. A code block is not run here:
        /// such a calculation fails.</summary>
        private IGeoProcessorResult ToolCalculateField(string name, IVariantArray values)
        {
            object view = Named(values == null || values.Count < 1 ? null : values.Element(0));
            var table = view as ITable ?? TableOf(view);
            if (table == null) throw Failure(name, "The input " + Text(values, 0) + " does not exist.");
            if (!(view is ESRI.ArcGIS.Carto.IFeatureLayer)) view = table;
            string field = Text(values, 1).Trim(), own = NameOf(view);
            if (field.StartsWith(own + ".", StringComparison.OrdinalIgnoreCase)) field = field.Substring(own.Length + 1);
            int index = table.FindField(field);
            if (index < 0) throw Failure(name, "The field " + Text(values, 1) + " does not exist.");
            string expression = Text(values, 2).Trim();
            bool python = Text(values, 3).StartsWith("PYTHON", StringComparison.OrdinalIgnoreCase);
            if (Text(values, 4).Trim().Length > 0) throw Failure(name, "The code block of the expression " + expression + " cannot be run here.");
            var script = new MSScriptControl.ScriptControl();
            int count = 0;
            foreach (var r in Records(view, false))
            {
                object value;
                try { value = Evaluate(script, expression, python, r.Value); }
                catch (Exception e) { throw Failure(name, "The expression " + expression + " is not valid (" + e.Message + ")."); }
                try { ((IRowBuffer)r.Key)[index] = value; }
                catch (System.Runtime.InteropServices.COMException e) { throw Failure(name, e.Message); }
                r.Key.Store();
                count++;
            }
            return Done(name, count + " rows calculated.");
        }

        /// <summary>The value of a CalculateField expression for a row's values (DBNull where a field it names has none).</summary>
        private static object Evaluate(MSScriptControl.ScriptControl script, string expression, bool python, System.Collections.Generic.Dictionary<string, object> row)
        {
            if (python && expression == "None") return DBNull.Value;
            bool none = false;
            string text = Regex.Replace(expression, python ? @"""(?:[^""]|"""")*""|!([^!]+)!" : @"""(?:[^""]|"""")*""|\[([^\]]+)\]", m =>
            {
                if (!m.Groups[1].Success) return m.Value;
                object v;
                if (!row.TryGetValue(m.Groups[1].Value, out v)) throw new System.Runtime.InteropServices.COMException("The field " + m.Groups[1].Value + " does not exist.");
                if (v == null || v is DBNull) { none = true; return "0"; }
                if (v is string || v is DateTime || v is Guid) return "\"" + Convert.ToString(v, CultureInfo.InvariantCulture).Replace("\"", "\"\"") + "\"";
                if (v is bool b) return b ? "True" : "False";
                double d = Convert.ToDouble(v, CultureInfo.InvariantCulture);
                return "(" + d.ToString("R", CultureInfo.InvariantCulture) + ")";
            });
            if (none) return DBNull.Value;
            if (python)
                text = Regex.Replace(text, @"\b(str|float|int)\(\s*(""(?:[^""]|"""")*""|\(-?[\d.E+-]+\))\s*\)", m =>
                {
                    string arg = m.Groups[2].Value;
                    if (m.Groups[1].Value == "str") return arg.StartsWith("\"") ? arg : "\"" + arg.Trim('(', ')') + "\"";
                    double d = double.Parse(arg.Trim('(', ')', '"'), CultureInfo.InvariantCulture);
                    return "(" + (m.Groups[1].Value == "int" ? Math.Truncate(d) : d).ToString("R", CultureInfo.InvariantCulture) + ")";
                });
            return script.Eval(text);
        }
    }
}
