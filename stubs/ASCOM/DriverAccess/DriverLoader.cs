// Stand-in for COM's driver creation by ProgId (what CreateObject does for an ASCOM client): there is no COM registry,
// so the driver class is looked up in the assemblies beside this one and in the application's folder.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace ASCOM.DriverAccess
{
    /// <summary>Finds and creates a driver class by its ProgId.</summary>
    public static class DriverLoader
    {
        static readonly object gate = new object();
        static bool loaded;

        /// <summary>The public class whose [ProgId] equals the id, else the one whose full name equals it; null if none.</summary>
        public static Type FindType(string progId)
        {
            LoadAssemblies();
            var types = AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic).SelectMany(PublicClasses).ToList();
            return types.FirstOrDefault(t => string.Equals((t.GetCustomAttribute<ProgIdAttribute>(false))?.Value, progId, StringComparison.OrdinalIgnoreCase))
                ?? types.FirstOrDefault(t => string.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>A new instance of the driver class of the ProgId.</summary>
        public static object Create(string progId)
        {
            Type t = FindType(progId) ?? throw new DriverAccessCOMException("No driver class has the ProgId " + progId, unchecked((int)0x80040154), null);
            try { return Activator.CreateInstance(t); }
            catch (TargetInvocationException e) { ExceptionDispatchInfo.Capture(e.InnerException).Throw(); throw; }
        }

        // Loads every .dll and .exe in the folder of this assembly and in the application's base folder that loads.
        static void LoadAssemblies()
        {
            lock (gate)
            {
                if (loaded) return;
                loaded = true;
                foreach (string dir in new[] { Path.GetDirectoryName(typeof(DriverLoader).Assembly.Location), AppDomain.CurrentDomain.BaseDirectory }.Distinct())
                    foreach (string file in Directory.GetFiles(dir).Where(f => f.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) || f.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)))
                        try { Assembly.LoadFrom(file); } catch (Exception) { }
            }
        }

        static Type[] PublicClasses(Assembly a)
        {
            Type[] types;
            try { types = a.GetTypes(); }
            catch (ReflectionTypeLoadException e) { types = e.Types; }
            catch (Exception) { return new Type[0]; }
            return types.Where(t => t != null && t.IsPublic && t.IsClass && !t.IsAbstract).ToArray();
        }
    }
}
