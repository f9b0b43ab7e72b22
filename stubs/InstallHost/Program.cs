// Stand-in for the installer host (Windows Installer, which runs the setup's custom actions): Mono's installutil
// neither sets the installer's Context nor passes /Name=value parameters. It runs the custom action in its own folder:
//   InstallHost.exe install /TargetDir=... /Version=... [/NonAdmin=1 /UserName=...]   (Install, then Commit)
//   InstallHost.exe uninstall /TargetDir=... [/UserName=...]                           (OnBeforeUninstall, then Uninstall)
using System;
using System.Collections;
using System.Configuration.Install;
using System.Linq;
using Microsoft.Win32;

class InstallHost : SetupCustomAction.AddInInstaller
{
    static int Main(string[] args)
    {
        var host = new InstallHost { Context = new InstallContext() };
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
                host.Install(new Hashtable());
                host.Commit(new Hashtable());
            }
            else if (args.FirstOrDefault() == "uninstall")
            {
                host.OnBeforeUninstall(new Hashtable());
                host.Uninstall(new Hashtable());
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
