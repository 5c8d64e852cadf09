// The start program's geoprocessor: finds a function through the registered IGPFunctionFactory classes and runs it
// as the host's geoprocessor would: licence check, ParameterInfo, the values set from text, Validate, Execute.
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

namespace Host
{
    public static class Geoprocessor
    {
        /// <summary>Environment settings handed to the functions: each found by name, empty until set.</summary>
        private sealed class EnvironmentManager : IGPEnvironmentManager
        {
            private readonly Dictionary<string, IGPEnvironment> settings = new Dictionary<string, IGPEnvironment>(StringComparer.OrdinalIgnoreCase);
            public IGPEnvironment FindEnvironment(string Name)
            {
                IGPEnvironment e;
                if (!settings.TryGetValue(Name, out e)) settings[Name] = e = new GPEnvironment { Name = Name };
                return e;
            }
        }

        /// <summary>The run is never cancelled. As the host's progress dialog, it is also the step progressor the
        /// functions drive (it keeps the range, position and message; nothing is shown).</summary>
        private sealed class CancelTracker : ITrackCancel, IStepProgressor
        {
            private bool cancelled;
            public bool Continue() { return !cancelled; }
            public void Cancel() { cancelled = true; }
            public void Reset() { cancelled = false; }
            public int MinRange { get; set; }
            public int MaxRange { get; set; }
            public int StepValue { get; set; } = 1;
            public int Position { get; set; }
            public string Message { get; set; }
            public int Step() { return Position += StepValue; }
            public void Show() { }
            public void Hide() { }
        }

        /// <summary>"factory name: function name" of every function the registered factories offer.</summary>
        public static IList<string> ListFunctions()
        {
            var list = new List<string>();
            foreach (var f in Factories())
            {
                foreach (var n in Names(f)) list.Add(SafeName(f) + ": " + n);
            }
            return list;
        }

        private static IEnumerable<IGPFunctionFactory> Factories()
        {
            foreach (var t in PartLoader.Category("GPFunctionFactories"))
            {
                IGPFunctionFactory f = null;
                try { f = Activator.CreateInstance(t) as IGPFunctionFactory; } catch { }
                if (f != null) yield return f;
            }
        }

        private static string SafeName(IGPFunctionFactory f)
        {
            try { return f.Name; } catch { return f.GetType().FullName; }
        }

        private static List<string> Names(IGPFunctionFactory f)
        {
            var names = new List<string>();
            try
            {
                var e = f.GetFunctionNames();
                if (e == null) return names;
                e.Reset();
                for (var n = e.Next(); n != null; n = e.Next()) names.Add(n.Name);
            }
            catch { }
            return names;
        }

        /// <summary>The function named name, name_alias or alias.name.</summary>
        public static IGPFunction Find(string toolName)
        {
            foreach (var f in Factories())
            {
                string alias = null;
                try { alias = f.Alias; } catch { }
                foreach (var n in Names(f))
                {
                    bool hit = string.Equals(n, toolName, StringComparison.OrdinalIgnoreCase)
                        || (!string.IsNullOrEmpty(alias) && (string.Equals(n + "_" + alias, toolName, StringComparison.OrdinalIgnoreCase)
                                                           || string.Equals(alias + "." + n, toolName, StringComparison.OrdinalIgnoreCase)));
                    if (hit) return f.GetFunction(n);
                }
            }
            return null;
        }

        /// <summary>Runs a function with its values given as text ("#" keeps a parameter's default); writes its messages.
        /// Returns the messages of the run (or of the validation that stopped it), null when the function is not found.</summary>
        public static IGPMessages Run(string toolName, IList<string> values, Action<string> write)
        {
            var fn = Find(toolName);
            if (fn == null) { write("No geoprocessing function named " + toolName + "."); return null; }
            var messages = new GPMessages();
            if (!fn.IsLicensed())
            {
                messages.AddError(1, "Tool " + fn.Name + " is not licensed.");
                Write(messages, write);
                return messages;
            }
            var env = new EnvironmentManager();
            IArray parameters = fn.ParameterInfo;
            if (parameters == null) { messages.AddError(1, "Tool " + fn.Name + " gives no parameters."); Write(messages, write); return messages; }
            var untyped = new List<int>();
            for (int i = 0; i < values.Count && i < parameters.Count; i++)
            {
                string text = values[i];
                if (text == "#") continue;
                var p = parameters.Element(i) as IGPParameter;
                var edit = p as IGPParameterEdit;
                if (p == null || edit == null) continue;
                text = Keyword(p.Domain as IGPCodedValueDomain, text);
                IGPValue v = null;
                if (p.DataType != null) { try { v = p.DataType.CreateValue(text); } catch { v = null; } }
                if (v == null && p.Value != null) { v = p.Value; v.SetAsText(text); }
                if (v == null) { v = new GPString { Value = text }; untyped.Add(i); }
                edit.Value = v;
                edit.Altered = true;
            }
            write("Executing: " + fn.Name + " " + string.Join(" ", values));
            // As the host's tool dialog: the values updated as they are entered (the tool's UpdateParameters), then
            // validated once more without update before the run.
            fn.Validate(parameters, true, env);
            // The host reads the function's parameters again after their update: a value entered where the parameter
            // had no data type yet (the function gives it once UpdateParameters has run) is one of the data type given now.
            var typed = untyped.Count == 0 ? null : fn.ParameterInfo;
            foreach (int i in untyped)
            {
                var t = (typed != null && i < typed.Count ? typed.Element(i) as IGPParameter : null)?.DataType;
                var edit = parameters.Element(i) as IGPParameterEdit;
                if (t != null && edit?.Value != null) { try { edit.Value = t.CreateValue(edit.Value.GetAsText()); } catch { } }
            }
            var validation = fn.Validate(parameters, false, env);
            if (validation != null && validation.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
            {
                Write(validation, write);
                write("Failed to execute (" + fn.Name + ").");
                return validation;
            }
            fn.Execute(parameters, new CancelTracker(), env, messages);
            Write(messages, write);
            write(messages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError ? "Failed to execute (" + fn.Name + ")." : "Succeeded (" + fn.Name + ").");
            return messages;
        }

        /// <summary>As the host's geoprocessor runs a tool for a part (IGeoProcessor.Execute): the values as text (a
        /// geoprocessing value by its text), validated as in Run;
        /// null when no registered function has that name.</summary>
        public static IGPMessages Execute(string toolName, IVariantArray values, ITrackCancel trackCancel)
        {
            if (Find(toolName) == null) return null;
            var text = new List<string>();
            for (int i = 0; values != null && i < values.Count; i++)
            {
                var v = values.Element(i);
                text.Add(v is IGPValue g ? g.GetAsText() : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
            }
            return Run(toolName, text, s => { });
        }

        /// <summary>As the host's tool dialog: a code's name (a keyword such as OVERWRITE_YES) stands for its value;
        /// any other text stays.</summary>
        private static string Keyword(IGPCodedValueDomain domain, string text)
        {
            if (domain == null) return text;
            for (int k = 0; k < domain.CodeCount; k++)
                if (string.Equals(domain.Value(k).GetAsText(), text, StringComparison.OrdinalIgnoreCase)) return text;
            for (int k = 0; k < domain.CodeCount; k++)
                if (string.Equals(domain.Name(k), text, StringComparison.OrdinalIgnoreCase)) return domain.Value(k).GetAsText();
            return text;
        }

        private static void Write(IGPMessages messages, Action<string> write)
        {
            for (int i = 0; i < messages.Count; i++)
            {
                var m = messages.GetMessage(i);
                if (m == null || string.IsNullOrEmpty(m.Description)) continue;
                string prefix = m.IsError() ? "ERROR " + m.ErrorCode + ": " : m.IsWarning() ? "WARNING: " : m.IsAbort() ? "ABORT: " : "";
                write(prefix + m.Description);
            }
        }
    }
}
