// The example client: does an ASCOM client program's part and no more. It loads the assemblies beside
// it (bin/), creates the driver class as COM's CreateObject would (the class whose ProgId attribute is
// the given id, else whose full name is), then runs each step in turn:
//   Name           prints a property (or calls a method without arguments)
//   Name=value     sets a property
//   Name(a,b,...)  calls a method and prints what it returns (an array as its size and first values)
//   sleep(ms)      waits
// An exception prints its type and message, and the run goes on.
// Usage: mono bin/Client.exe <ProgId> <step>...
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;

static class Program
{
    [STAThread]
    static int Main(string[] args)
    {
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
        if (args.Length < 1) { Console.WriteLine("usage: Client.exe <ProgId> <step>..."); return 2; }
        Type type = FindClass(args[0]);
        if (type == null) { Console.WriteLine("no class with ProgId " + args[0]); return 1; }
        object driver;
        try { driver = Activator.CreateInstance(type); }
        catch (Exception e) { Print("create " + args[0], e); return 1; }
        Console.WriteLine("created " + type.FullName);
        foreach (string step in args.Skip(1))
        {
            try { Run(driver, step); }
            catch (Exception e) { Print(step, e); }
        }
        return 0;
    }

    // The class that CreateObject would make for this id: ProgId attribute first, else full class name.
    static Type FindClass(string progId)
    {
        string dir = AppDomain.CurrentDomain.BaseDirectory;
        var types = new List<Type>();
        foreach (string file in Directory.GetFiles(dir, "*.dll").Concat(Directory.GetFiles(dir, "*.exe")))
        {
            try { types.AddRange(Assembly.LoadFrom(file).GetTypes()); }
            catch (ReflectionTypeLoadException e) { types.AddRange(e.Types.Where(t => t != null)); }
            catch (Exception) { }
        }
        return types.FirstOrDefault(t => t.IsClass && !t.IsAbstract && t.GetCustomAttributes(typeof(ProgIdAttribute), false)
                   .Cast<ProgIdAttribute>().Any(p => string.Equals(p.Value, progId, StringComparison.OrdinalIgnoreCase)))
            ?? types.FirstOrDefault(t => t.IsClass && !t.IsAbstract && string.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase));
    }

    static void Run(object driver, string step)
    {
        Type type = driver.GetType();
        int open = step.IndexOf('('), eq = step.IndexOf('=');
        if (open > 0 && step.EndsWith(")") && (eq < 0 || eq > open))
        {
            string name = step.Substring(0, open);
            string[] raw = SplitArgs(step.Substring(open + 1, step.Length - open - 2));
            if (name == "sleep") { Thread.Sleep(int.Parse(raw[0])); Console.WriteLine(step); return; }
            MethodInfo method = type.GetMethods().FirstOrDefault(m => m.Name == name && m.GetParameters().Length == raw.Length)
                ?? throw new MissingMethodException(type.Name, name);
            ParameterInfo[] ps = method.GetParameters();
            object[] values = raw.Select((r, i) => Convert(r, ps[i].ParameterType)).ToArray();
            object result = Invoke(() => method.Invoke(driver, values));
            Console.WriteLine(method.ReturnType == typeof(void) ? step + " done" : step + " = " + Show(result));
        }
        else if (eq > 0)
        {
            string name = step.Substring(0, eq);
            PropertyInfo prop = type.GetProperty(name) ?? throw new MissingMemberException(type.Name, name);
            Invoke(() => { prop.SetValue(driver, Convert(step.Substring(eq + 1), prop.PropertyType)); return null; });
            Console.WriteLine(step + " done");
        }
        else
        {
            PropertyInfo prop = type.GetProperty(step);
            MethodInfo method = prop == null ? type.GetMethod(step, Type.EmptyTypes) : null;
            if (prop == null && method == null) throw new MissingMemberException(type.Name, step);
            object result = Invoke(() => prop != null ? prop.GetValue(driver) : method.Invoke(driver, null));
            Console.WriteLine(method != null && method.ReturnType == typeof(void) ? step + " done" : step + " = " + Show(result));
        }
    }

    static object Invoke(Func<object> call)
    {
        try { return call(); }
        catch (TargetInvocationException e) { throw e.InnerException; }
    }

    static string[] SplitArgs(string s)
    {
        if (s.Trim().Length == 0) return new string[0];
        var list = new List<string>();
        bool quoted = false; int start = 0;
        for (int i = 0; i <= s.Length; i++)
        {
            if (i < s.Length && s[i] == '"') quoted = !quoted;
            else if (i == s.Length || (s[i] == ',' && !quoted)) { list.Add(s.Substring(start, i - start).Trim()); start = i + 1; }
        }
        return list.Select(a => a.Length >= 2 && a[0] == '"' && a[a.Length - 1] == '"' ? a.Substring(1, a.Length - 2) : a).ToArray();
    }

    static object Convert(string text, Type to)
    {
        if (to.IsByRef) to = to.GetElementType();
        if (to == typeof(string) || to == typeof(object)) return text;
        if (to.IsEnum) return Enum.Parse(to, text, true);
        if (to == typeof(bool)) return text == "1" || text.Equals("true", StringComparison.OrdinalIgnoreCase);
        if (to == typeof(DateTime)) return DateTime.Parse(text, CultureInfo.InvariantCulture);
        return System.Convert.ChangeType(text, to, CultureInfo.InvariantCulture);
    }

    static string Show(object value)
    {
        if (value == null) return "(null)";
        if (value is string s) return s;
        if (value is Array a)
        {
            string dims = string.Join(",", Enumerable.Range(0, a.Rank).Select(a.GetLength));
            return a.GetType().GetElementType().Name + "[" + dims + "] {" + string.Join(", ", a.Cast<object>().Take(8).Select(Show)) + (a.Length > 8 ? ", ..." : "") + "}";
        }
        if (value is IEnumerable e && !(value is IConvertible))
        {
            var items = e.Cast<object>().ToList();
            return "[" + items.Count + "] {" + string.Join(", ", items.Take(8).Select(Show)) + (items.Count > 8 ? ", ..." : "") + "}";
        }
        return System.Convert.ToString(value, CultureInfo.InvariantCulture);
    }

    static void Print(string step, Exception e)
    {
        Console.WriteLine(step + ": " + e.GetType().FullName + ": " + e.Message);
    }
}
