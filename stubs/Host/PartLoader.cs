// The start program's loader: finds the built parts (no list of them here), loads them and calls each class's own
// COM registration function, as the host's registration would; the registrations land in ADF.CATIDs.Registrations.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace Host
{
    public static class PartLoader
    {
        private static readonly List<string> binFolders = new List<string>();
        private static readonly List<Assembly> parts = new List<Assembly>();
        private static readonly Dictionary<Guid, Type> registered = new Dictionary<Guid, Type>();
        private static readonly List<string> problems = new List<string>();
        private static bool resolverOn;

        /// <summary>The part assemblies loaded.</summary>
        public static IList<Assembly> Parts { get { return parts.AsReadOnly(); } }
        /// <summary>What failed while loading or registering (one line each).</summary>
        public static IList<string> Problems { get { return problems.AsReadOnly(); } }

        /// <summary>The folder holding PRIREFEN.slnx, walking up from start (default: the program's folder).</summary>
        public static string FindRepositoryRoot(string start = null)
        {
            var dir = new DirectoryInfo(start ?? AppDomain.CurrentDomain.BaseDirectory);
            while (dir != null)
            {
                if (File.Exists(Path.Combine(dir.FullName, "PRIREFEN.slnx"))) return dir.FullName;
                dir = dir.Parent;
            }
            return null;
        }

        /// <summary>Each part project's own built assembly: NNN_*/src[/*]/bin/Debug/net48/&lt;AssemblyName&gt;.dll.</summary>
        public static IList<string> FindPartAssemblies(string root)
        {
            var found = new List<string>();
            if (root == null) return found;
            foreach (var part in Directory.GetDirectories(root).Where(d => IsPartFolder(Path.GetFileName(d))).OrderBy(d => d, StringComparer.Ordinal))
            {
                var src = Path.Combine(part, "src");
                if (!Directory.Exists(src)) continue;
                var projectDirs = new List<string> { src };
                projectDirs.AddRange(Directory.GetDirectories(src).OrderBy(d => d, StringComparer.Ordinal));
                foreach (var pd in projectDirs)
                {
                    var bin = Path.Combine(pd, "bin", "Debug", "net48");
                    if (!Directory.Exists(bin)) continue;
                    if (!binFolders.Contains(bin)) binFolders.Add(bin);
                    foreach (var proj in Directory.GetFiles(pd, "*.*proj").Where(p => p.EndsWith(".vbproj") || p.EndsWith(".csproj")))
                    {
                        var dll = Path.Combine(bin, AssemblyNameOf(proj) + ".dll");
                        if (File.Exists(dll) && !found.Contains(dll)) found.Add(dll);
                    }
                }
            }
            return found;
        }

        private static bool IsPartFolder(string name)
        {
            return name.Length > 4 && char.IsDigit(name[0]) && char.IsDigit(name[1]) && char.IsDigit(name[2]) && name[3] == '_';
        }

        private static string AssemblyNameOf(string projectFile)
        {
            try
            {
                var el = XDocument.Load(projectFile).Descendants().FirstOrDefault(e => e.Name.LocalName == "AssemblyName");
                if (el != null && el.Value.Trim().Length > 0) return el.Value.Trim();
            }
            catch { }
            return Path.GetFileNameWithoutExtension(projectFile);
        }

        /// <summary>Loads the parts found under the repository (once) and calls their registration functions.</summary>
        public static void LoadAndRegister(string root = null)
        {
            root = root ?? FindRepositoryRoot();
            if (!resolverOn)
            {
                AppDomain.CurrentDomain.AssemblyResolve += Resolve;
                resolverOn = true;
            }
            foreach (var path in FindPartAssemblies(root))
            {
                Assembly a;
                var simple = Path.GetFileNameWithoutExtension(path);
                try { a = Loaded(simple) ?? Assembly.LoadFrom(path); }
                catch (Exception ex) { problems.Add("load " + path + ": " + ex.Message); continue; }
                if (parts.Contains(a)) continue;
                parts.Add(a);
                foreach (var t in TypesOf(a)) Register(t);
            }
        }

        private static Assembly Resolve(object sender, ResolveEventArgs args)
        {
            var name = new AssemblyName(args.Name).Name;
            var loaded = Loaded(name);
            if (loaded != null) return loaded;
            foreach (var bin in binFolders)
            {
                foreach (var ext in new[] { ".dll", ".exe" })
                {
                    var p = Path.Combine(bin, name + ext);
                    if (File.Exists(p))
                    {
                        try { return Assembly.LoadFrom(p); } catch { }
                    }
                }
            }
            return null;
        }

        /// <summary>An assembly of that simple name already in the program (a test's own reference, or loaded before).</summary>
        private static Assembly Loaded(string simpleName)
        {
            var a = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(x => string.Equals(x.GetName().Name, simpleName, StringComparison.OrdinalIgnoreCase));
            if (a != null) return a;
            // A copy beside the program (a test that references the part) is the one the program itself binds to.
            if (File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, simpleName + ".dll")))
            {
                try { return Assembly.Load(simpleName); } catch { }
            }
            return null;
        }

        public static IEnumerable<Type> TypesOf(Assembly a)
        {
            try { return a.GetTypes(); }
            catch (ReflectionTypeLoadException ex)
            {
                foreach (var le in ex.LoaderExceptions.Where(e => e != null).Select(e => e.Message).Distinct().Take(3))
                    problems.Add("types of " + a.GetName().Name + ": " + le);
                return ex.Types.Where(t => t != null);
            }
        }

        /// <summary>Calls a class's static methods marked ComRegisterFunction with the Type or its registry key.</summary>
        private static void Register(Type t)
        {
            MethodInfo[] methods;
            try { methods = t.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly); }
            catch { return; }
            foreach (var m in methods)
            {
                if (!m.IsDefined(typeof(ComRegisterFunctionAttribute), false)) continue;
                var ps = m.GetParameters();
                if (ps.Length != 1) continue;
                // A string parameter gets the key text "HKEY_CLASSES_ROOT\CLSID\{guid}" and any
                // other gets the Type, as .NET's COM registration does when it calls these
                // functions; unlike that registration, this loader writes nothing to the registry
                // itself. For example, a class whose GUID is 12345678-0000-0000-0000-000000000000
                // gets the text HKEY_CLASSES_ROOT\CLSID\{12345678-0000-0000-0000-000000000000}.
                object arg = ps[0].ParameterType == typeof(string) ? (object)string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", t.GUID) : t;
                try
                {
                    m.Invoke(null, new[] { arg });
                    // The class is recorded by its GUID only after its function returns without
                    // throwing. This in-memory table stands in for the registry for TypeOf,
                    // Category and FindType, and it lasts only as long as the program.
                    registered[t.GUID] = t;
                }
                catch (TargetInvocationException ex) { problems.Add("register " + t.FullName + ": " + (ex.InnerException ?? ex).Message); }
                catch (Exception ex) { problems.Add("register " + t.FullName + ": " + ex.Message); }
            }
        }

        /// <summary>The registered class with this class id.</summary>
        public static Type TypeOf(Guid clsid)
        {
            Type t;
            return registered.TryGetValue(clsid, out t) ? t : null;
        }

        /// <summary>The registered classes of a category (MxCommands, MxCommandBars, MxExtension, EditorExtensions, ...).</summary>
        public static IList<Type> Category(string category)
        {
            return ESRI.ArcGIS.ADF.CATIDs.Registrations.Get(category).Select(TypeOf).Where(t => t != null).ToList();
        }

        /// <summary>A class of the parts by "{CLSID}", ProgID or full name.</summary>
        public static Type FindType(string id)
        {
            if (string.IsNullOrWhiteSpace(id)) return null;
            id = id.Trim();
            Guid g;
            if (Guid.TryParse(id.Trim('{', '}'), out g))
            {
                var r = TypeOf(g);
                if (r != null) return r;
                return parts.SelectMany(TypesOf).FirstOrDefault(t => t.GUID == g && t.IsClass);
            }
            Type byName = null;
            foreach (var a in parts)
            {
                foreach (var t in TypesOf(a))
                {
                    if (!t.IsClass || t.IsAbstract) continue;
                    var pid = ProgIdOf(t);
                    if (pid != null && string.Equals(pid, id, StringComparison.OrdinalIgnoreCase)) return t;
                    if (byName == null && string.Equals(t.FullName, id, StringComparison.OrdinalIgnoreCase)) byName = t;
                }
            }
            return byName;
        }

        public static string ProgIdOf(Type t)
        {
            var a = (ProgIdAttribute)Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute), false);
            return a == null ? null : a.Value;
        }

        /// <summary>The names a class answers to: ProgID (or full name), "{CLSID}", full name.</summary>
        public static string[] IdsOf(Type t)
        {
            var ids = new List<string>();
            var pid = ProgIdOf(t);
            if (pid != null) ids.Add(pid);
            ids.Add(t.GUID.ToString("B").ToUpperInvariant());
            ids.Add(t.FullName);
            return ids.ToArray();
        }
    }
}
