// Stand-in for the registration helpers ArchivExplorerReg32.exe / ArchivExplorerReg64.exe that the
// admin tool runs: "-i" or "-u" with assembly paths, in any order. Like a COM registration, each
// assembly is loaded and the [ComRegisterFunction] (or [ComUnregisterFunction]) methods of its
// COM-visible classes run with their type.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2 || (args[0] != "-i" && args[0] != "-u"))
        {
            Console.Error.WriteLine("usage: ArchivExplorerReg64.exe -i|-u <assembly>...");
            return 2;
        }
        var attribute = args[0] == "-i" ? typeof(ComRegisterFunctionAttribute) : typeof(ComUnregisterFunctionAttribute);
        int failures = 0;
        foreach (var arg in args.Skip(1))
        {
            // The admin tool builds Windows paths; the assembly's folder must be found for its references.
            string path = File.Exists(arg.Replace('\\', '/')) ? arg.Replace('\\', '/') : arg;
            try
            {
                // What the assembly references is found beside it, wherever this program was started from.
                string folder = Path.GetDirectoryName(Path.GetFullPath(path));
                AppDomain.CurrentDomain.AssemblyResolve += (sender, e) =>
                {
                    string file = Path.Combine(folder, new AssemblyName(e.Name).Name + ".dll");
                    return File.Exists(file) ? Assembly.LoadFrom(file) : null;
                };
                var assembly = Assembly.LoadFrom(path);
                bool assemblyVisible = assembly.GetCustomAttribute<ComVisibleAttribute>()?.Value ?? true;
                foreach (var type in assembly.GetTypes().Where(t => t.IsClass && t.IsPublic && (t.GetCustomAttribute<ComVisibleAttribute>()?.Value ?? assemblyVisible)))
                    foreach (var method in type.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).Where(m => m.IsDefined(attribute)))
                    {
                        method.Invoke(null, new object[] { type });
                        Console.WriteLine($"{args[0]} {type.FullName}");
                    }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine($"{path}: {(ex is TargetInvocationException ? ex.InnerException : ex).Message}");
                failures++;
            }
        }
        return failures == 0 ? 0 : 1;
    }
}
