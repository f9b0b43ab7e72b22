using System;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using SetupCustomAction;
using Xunit;

// The tests set process-wide environment variables (MONO_REGISTRY_PATH, XDG_CONFIG_HOME): one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// AddInInstaller as installutil runs it: Context.Parameters hold what "/TargetDir= /Version= /NonAdmin=1 /UserName="
// give on Windows (set directly: Mono's InstallContext keeps the "/" in the names and lowercases the values).
// Mono keeps HKEY_USERS in files under MONO_REGISTRY_PATH, read once per process: a temp folder here. Mono maps only
// well-known account names to a SID, so the user is NT AUTHORITY\LOCAL SERVICE (S-1-5-19).
public class AddInInstallerTests : IDisposable
{
    private static readonly string Store = Path.Combine(Path.GetTempPath(), "installer-registry-" + Guid.NewGuid().ToString("N"));
    private const string Sid = "S-1-5-19";
    private const string Addins = Sid + @"\Software\Microsoft\VBA\VBE\6.0\Addins";
    private readonly string _target = Path.Combine(Path.GetTempPath(), "installer-" + Guid.NewGuid().ToString("N"));
    private readonly string _oldStore = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH");
    private readonly string _oldConfig = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");

    public AddInInstallerTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Store);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_target, "roaming"));
        Directory.CreateDirectory(_target);
        // The user's hive as Windows has it: Office's VBA 7.1 options and the add-in keys the setup package writes.
        foreach (var key in new[] { @"\SOFTWARE\Classes\CLSID", @"\Software\Microsoft\VBA\7.1\Common" })
            Registry.Users.CreateSubKey(Sid + key).Close();
        Registry.Users.CreateSubKey(Addins + @"\welsatec.Connect").Close();
        Registry.Users.CreateSubKey(Addins + @"64\welsatec.Connect").Close();
    }

    public void Dispose()
    {
        Registry.Users.DeleteSubKeyTree(Sid, false);
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", _oldStore);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _oldConfig);
        Directory.Delete(_target, true);
    }

    private AddInInstaller Setup(string version = "10.2")
    {
        var context = new InstallContext();
        context.Parameters["TargetDir"] = _target;
        if (version != null) context.Parameters["Version"] = version;
        context.Parameters["NonAdmin"] = "1";
        context.Parameters["UserName"] = @"NT AUTHORITY\LOCAL SERVICE";
        return new AddInInstaller { Context = context };
    }

    // Installer.Uninstall on .NET Framework calls OnBeforeUninstall first; Mono's Uninstall is empty, and Mono's
    // installutil calls the hook itself, as here.
    // The host hands on the state that Install saved.
    private static void Uninstall(Installer installer, IDictionary savedState)
    {
        typeof(Installer).GetMethod("OnBeforeUninstall", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(installer, new object[] { savedState });
        installer.Uninstall(savedState);
    }

    private static object Value(string key, string name = "")
    {
        using (var k = Registry.Users.OpenSubKey(Sid + @"\" + key)) return k?.GetValue(name);
    }

    [Fact]
    public void PerUserInstall_RegistersBothClassesAndSetsTheVbeOptions()
    {
        Setup().Install(new Hashtable());

        Assert.Equal("{87393494-a4fb-41aa-b56c-1479dfba1993}", Value(@"Software\Classes\welsatec.Connect\CLSID"));
        Assert.Equal("{5E705373-837F-4C67-A1AC-CE6507FF60A1}", Value(@"Software\Classes\welsatec.UserControlHost\CLSID"));
        // Mono has one registry view, so the 32-bit pass, written last, names the 32-bit shim.
        Assert.Equal(Path.Combine(_target, "ShimWelsaTec.dll"), Value(@"Software\Classes\CLSID\{87393494-a4fb-41aa-b56c-1479dfba1993}\InprocServer32"));
        var host = @"Software\Classes\CLSID\{5E705373-837F-4C67-A1AC-CE6507FF60A1}\InprocServer32";
        Assert.Equal("mscoree.dll", Value(host));
        Assert.Equal("welsatec.UserControlHost", Value(host, "Class"));
        Assert.Equal("file:///" + Path.Combine(_target, "welsatec.dll"), Value(host, "CodeBase"));
        Assert.Equal(0, Value(@"Software\Microsoft\VBA\7.1\Common", "SyntaxChecking"));
        Assert.Equal(1, Value(@"Software\Microsoft\VBA\7.1\Common", "RequireDeclaration"));
        Assert.Equal("1", Value(@"Software\Microsoft\VBA\VBE\6.0\Addins\welsatec.Connect"));
    }

    [Fact]
    public void Uninstall_RemovesTheAddinsKeys()
    {
        var state = new Hashtable();
        Setup().Install(state);

        Uninstall(Setup(), state); // a later run, as installutil /u is

        Assert.Null(Value(@"Software\Classes\welsatec.Connect\CLSID")); // the per-user registration too
        Assert.Null(Registry.Users.OpenSubKey(Addins + @"\welsatec.Connect"));
        Assert.Null(Registry.Users.OpenSubKey(Addins + @"64\welsatec.Connect"));
        Assert.False(File.Exists(Path.Combine(_target, "welsatecsetuptrace.log")));
    }

    [Fact]
    public void Install_WithoutVersion_FailsBeforeAnythingIsLogged()
    {
        Assert.Throws<NullReferenceException>(() => Setup(version: null).Install(new Hashtable()));

        Assert.False(File.Exists(Path.Combine(_target, "welsatecsetuptrace.log")));
        Assert.Null(Value(@"Software\Classes\welsatec.Connect\CLSID"));
    }
}
