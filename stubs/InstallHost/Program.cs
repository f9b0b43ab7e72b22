// Stand-in for the installer host (Windows Installer, which runs the setup's custom actions): Mono's installutil
// neither sets the installer's Context nor passes /Name=value parameters. It runs the custom action in its own folder
// and keeps the state that Install saves for the uninstall in InstallHost.InstallState beside it, as the host does:
//   InstallHost.exe install /TargetDir=... /Version=... [/NonAdmin=1 /UserName=...]   (Install, then Commit)
//   InstallHost.exe uninstall /TargetDir=... [/UserName=...]                           (OnBeforeUninstall, then Uninstall)
using System;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using Microsoft.Win32;

class InstallHost : SetupCustomAction.AddInInstaller
{
    static int Main(string[] args)
    {
        var host = new InstallHost { Context = new InstallContext() };
        var stateFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallHost.InstallState");
        var state = new Hashtable();
        foreach (var arg in args.Skip(1).Where(a => a.StartsWith("/") && a.Contains("=")))
            host.Context.Parameters[arg.Substring(1, arg.IndexOf('=') - 1)] = arg.Substring(arg.IndexOf('=') + 1);
        try
        {
            if (args.FirstOrDefault() == "install")
            {
                // The user's hive and the Addins key exist before the custom action runs, as Windows and the setup make them.
                var sid = host.Context.Parameters["UserName"] == @"NT AUTHORITY\LOCAL SERVICE" ? "S-1-5-19" : null;
                if (sid != null) Registry.Users.CreateSubKey(sid + @"\SOFTWARE\Classes\CLSID").Close();
                if (sid != null) Registry.Users.CreateSubKey(sid + @"\Software\Microsoft\VBA\VBE\6.0\Addins\welsatec.Connect").Close();
                host.Install(state);
                host.Commit(state);
                using (var file = File.Create(stateFile)) new BinaryFormatter().Serialize(file, state);
            }
            else if (args.FirstOrDefault() == "uninstall")
            {
                if (File.Exists(stateFile))
                    using (var file = File.OpenRead(stateFile)) state = (Hashtable)new BinaryFormatter().Deserialize(file);
                host.OnBeforeUninstall(state);
                host.Uninstall(state);
                File.Delete(stateFile);
            }
            else
            {
                Console.Error.WriteLine("usage: InstallHost.exe install|uninstall /TargetDir=... /Version=... /NonAdmin=1 /UserName=...");
                return 2;
            }
            return 0;
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex);
            return 1;
        }
    }
}
