// Stand-in for the .NET install host (InstallUtil.exe), run under Mono, whose own installutil
// never sets Installer.Context, calls Install even for /u, keeps no state and lower-cases values.
// Usage: mono InstallUtil.exe [/u] [/key=value ...] <assembly>
// Install: for each public Installer subclass marked RunInstaller(true), Install then Commit with
// one state dictionary, saved to <assembly>.InstallState; on an exception, Rollback and exit 1.
// Uninstall (/u): loads that state (empty if there is none) and calls Uninstall; exits 1 on an
// exception. Mono's base Installer.Install raises no events, so the host raises BeforeInstall
// before Install and AfterInstall after it.
using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;

static class Program
{
    static int Main(string[] args)
    {
        bool uninstall = false;
        string assemblyPath = null;
        var context = new InstallContext();
        foreach (string arg in args)
        {
            string option = arg.Substring(Math.Min(1, arg.Length));
            int eq = option.IndexOf('=');
            string key = eq < 0 ? option : option.Substring(0, eq);
            string value = eq < 0 ? "" : option.Substring(eq + 1);
            // An option is /key[=value] or -key[=value]; an absolute Unix path (a '/' in the key) is the assembly.
            if ((arg.StartsWith("/") || arg.StartsWith("-")) && key.Length > 0 && !key.Contains("/"))
            {
                if (eq < 0 && (key.Equals("u", StringComparison.OrdinalIgnoreCase) || key.Equals("uninstall", StringComparison.OrdinalIgnoreCase)))
                    uninstall = true;
                else
                    context.Parameters[key] = value;
            }
            else
                assemblyPath = Path.GetFullPath(arg);
        }
        if (assemblyPath == null)
        {
            Console.Error.WriteLine("Usage: InstallUtil [/u] [/key=value ...] <assembly>");
            return 2;
        }
        context.Parameters["assemblypath"] = assemblyPath;
        string statePath = Path.ChangeExtension(assemblyPath, ".InstallState");

        var installers = Assembly.LoadFrom(assemblyPath).GetExportedTypes()
            .Where(t => typeof(Installer).IsAssignableFrom(t) && !t.IsAbstract)
            .Where(t => t.GetCustomAttributes(typeof(RunInstallerAttribute), false)
                         .Cast<RunInstallerAttribute>().Any(a => a.RunInstaller))
            .Select(t => (Installer)Activator.CreateInstance(t)).ToList();
        foreach (var installer in installers)
            installer.Context = context;

        IDictionary state = new Hashtable();
        try
        {
            if (uninstall)
            {
                if (File.Exists(statePath))
                    using (var stream = File.OpenRead(statePath))
                        state = (IDictionary)new BinaryFormatter().Deserialize(stream);
                else
                    Console.WriteLine("No saved state at " + statePath + "; uninstalling with an empty state.");
                foreach (var installer in installers)
                {
                    Console.WriteLine("Uninstalling " + installer.GetType().FullName);
                    installer.Uninstall(state);
                }
                File.Delete(statePath);
            }
            else
            {
                foreach (var installer in installers)
                {
                    Console.WriteLine("Installing " + installer.GetType().FullName);
                    Raise(installer, "OnBeforeInstall", state);
                    installer.Install(state);
                    Raise(installer, "OnAfterInstall", state);
                }
                foreach (var installer in installers)
                    installer.Commit(state);
                using (var stream = File.Create(statePath))
                    new BinaryFormatter().Serialize(stream, state);
            }
        }
        catch (Exception ex)
        {
            if (ex is TargetInvocationException && ex.InnerException != null)
                ex = ex.InnerException;
            Console.Error.WriteLine((uninstall ? "Uninstall" : "Install") + " failed: " + ex);
            if (!uninstall)
                foreach (var installer in installers)
                {
                    try { installer.Rollback(state); }
                    catch (Exception rollbackEx) { Console.Error.WriteLine("Rollback failed: " + rollbackEx.Message); }
                }
            return 1;
        }
        Console.WriteLine((uninstall ? "Uninstall" : "Install") + " completed: " + installers.Count + " installer(s).");
        return 0;
    }

    static void Raise(Installer installer, string method, IDictionary state)
    {
        typeof(Installer).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic)
            .Invoke(installer, new object[] { state });
    }
}
