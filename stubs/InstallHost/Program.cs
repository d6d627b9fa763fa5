// Stand-in for installutil.exe and for the service control manager's registration. Under Mono,
// installutil cannot create installers, AssemblyInstaller finds none, InstallContext reads no
// /name=value arguments and Installer.Install does not reach the child installers; so this host
// creates the assembly's RunInstaller(true) installers itself, hands them the /name=value arguments
// as the install context, runs Install then Commit (Rollback on failure), and writes the ImagePath
// value that the service control manager keeps for each ServiceInstaller.
// Usage: InstallHost.exe ASSEMBLY [/name=value ...]
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using Microsoft.Win32;

static class Program
{
    static int Main(string[] args)
    {
        string path = Path.GetFullPath(args.First(a => !a.StartsWith("/")));
        var context = new InstallContext();
        foreach (string arg in args.Where(a => a.StartsWith("/")))
        {
            int equals = arg.IndexOf('=');
            context.Parameters[equals < 0 ? arg.Substring(1) : arg.Substring(1, equals - 1)] = equals < 0 ? "true" : arg.Substring(equals + 1);
        }
        var installers = new List<Installer>();
        foreach (Type type in Assembly.LoadFrom(path).GetTypes())
        {
            var run = (RunInstallerAttribute)Attribute.GetCustomAttribute(type, typeof(RunInstallerAttribute));
            if (run != null && run.RunInstaller && typeof(Installer).IsAssignableFrom(type))
                installers.Add((Installer)Activator.CreateInstance(type));
        }
        var state = new Hashtable();
        var done = new List<Installer>();
        var services = new List<ServiceInstaller>();
        try
        {
            foreach (Installer installer in installers.SelectMany(Flatten))
            {
                // Registering a service and its account is the service control manager's part, done
                // below; Mono's ServiceInstaller and ServiceProcessInstaller throw NotImplementedException.
                if (installer is ServiceInstaller || installer is ServiceProcessInstaller)
                {
                    services.AddRange(new[] { installer }.OfType<ServiceInstaller>());
                    continue;
                }
                installer.Context = context;
                installer.Install(state);
                done.Add(installer);
                Console.WriteLine("Installed " + installer.GetType().FullName);
            }
            foreach (Installer installer in done) installer.Commit(state);
        }
        catch (Exception e)
        {
            Console.Error.WriteLine("Install failed: " + e);
            foreach (Installer installer in done)
            {
                try { installer.Rollback(state); } catch (Exception) { }
            }
            return 1;
        }
        foreach (ServiceInstaller service in services)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\Services\" + service.ServiceName))
                key.SetValue("ImagePath", "\"" + path + "\"");
            Console.WriteLine("Registered service '" + service.ServiceName + "': " + path);
        }
        return 0;
    }

    /// <summary>An installer and the installers it holds, as Installer.Install would reach them.</summary>
    static IEnumerable<Installer> Flatten(Installer installer)
    {
        yield return installer;
        foreach (Installer child in installer.Installers)
            foreach (Installer grandChild in Flatten(child)) yield return grandChild;
    }
}
