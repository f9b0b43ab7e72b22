/*
 * Registers a COM add-in and a control host for the VBA editor during setup, then reverses that
 * registration at uninstall. It registers either per user, by writing keys under the HKEY_USERS
 * subtree of a resolved account, or machine-wide by running regasm and regsvr32. Install reads the
 * installer parameters, removes earlier registrations, runs the base installer and saves the
 * NonAdmin choice into savedState. It then registers, adjusts the VBA editor's registry values and
 * hands file copying to FileOperations. OnBeforeUninstall reads the saved flag back to choose how
 * to unregister. All progress goes through WriteLogText to a file under TargetDir.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Security.Principal;
using Microsoft.Win32;

namespace SetupCustomAction
{
    /// <summary>
    /// RunInstaller(true) lets the installer tooling find and run this class as a custom action.
    /// </summary>
    [RunInstaller(true)]
    public class AddInInstaller : Installer
    {
        /// <summary>
        /// Passed to FileOperations as AppName.
        /// </summary>
        private const string _appName = "welsatec";

        private IContainer components;

        /// <summary>
        /// The two CLSID/ProgID pairs are written together by Register and removed together by
        /// UnRegister; UnregisterPrevious touches only the control host CLSID.
        /// </summary>
        private readonly string _welsatec_clsid = "{87393494-a4fb-41aa-b56c-1479dfba1993}";
        private readonly string _welsatec_progid = "welsatec.Connect";
        private readonly string _controlHost_clsid = "{5E705373-837F-4C67-A1AC-CE6507FF60A1}";
        private readonly string _controlHost_progid = "welsatec.UserControlHost";

        /// <summary>
        /// Stored as the control host's "Assembly" value. The version is read from the referenced
        /// welsatec assembly when the field is initialized, so creating this installer requires
        /// that assembly to load.
        /// </summary>
        private readonly string _welsatec_assembly = string.Format(
                "welsatec, Version={0}, Culture=neutral, PublicKeyToken=03b1cd0cfc6c0ffe",
                Assembly.GetAssembly(typeof(welsatec.Connect)).GetName().Version.ToString()
        );
        /// <summary>
        /// WriteLogText combines this name with _appFolder, and OnBeforeUninstall deletes the same
        /// file under TargetDir.
        /// </summary>
        private readonly string _logFile = "welsatecsetuptrace.log";
        private readonly string _assemblyFile = "welsatec.dll";
        /// <summary>
        /// Stays empty until Install reads TargetDir; until then WriteLogText would resolve the log
        /// relative to the current directory.
        /// </summary>
        private string _appFolder = string.Empty;
        /// <summary>
        /// Chooses per-user registry writes over regasm/regsvr32. It is saved under "NonAdmin" so
        /// that uninstall takes the matching path.
        /// </summary>
        private bool _nonAdminInstall;
        /// <summary>
        /// Major version only; it is logged and passed to FileOperations.
        /// </summary>
        private int _version;

        public AddInInstaller()
        {
            InitializeComponent();
        }

        [SecurityPermission(SecurityAction.Demand)]
        public override void Install(IDictionary savedState)
        {
            // Only the part before the first dot is kept, so "8.3.1" gives 8. A missing or
            // non-numeric Version parameter throws here, before anything is logged. The value is
            // written to the log and decides whether FileOperations backs up the installed folders.
            _version = int.Parse(Context.Parameters["Version"].Split('.')[0]);

            // TargetDir is required: if it is missing, the parameter is null and Trim throws,
            // aborting Install.
            _appFolder = Context.Parameters["TargetDir"].Trim();


            // Also prefixes the first log line, so the raw parameter value shows up there; a null
            // value concatenates as nothing.
            string noAdmin = null;
            try
            {
                // A missing NonAdmin parameter makes Trim throw; the empty catch then leaves the
                // flag false. Any non-empty text, even "0", turns per-user mode on.
                noAdmin = Context.Parameters["NonAdmin"].Trim();
                _nonAdminInstall = !string.IsNullOrEmpty(noAdmin) ? true : false;
            }
            catch
            {
            }

            WriteLogText(noAdmin + "Setup started");
            WriteLogText("Version " + _version);

            WriteLogText("Unregister previous");
            // Failures while clearing an earlier registration are logged and do not stop the
            // install.
            try
            {
                if (_nonAdminInstall)
                {
                    WriteLogText("Unregister nonadmin");
                    UnRegister();
                }
                else
                {
                    UnregisterPrevious();
                }
            }
            catch (Exception ex)
            {
                WriteLogText(ex.ToString());
            }
            ;

            WriteLogText("Start base.Install");

            // The flag is stored in savedState after base.Install, so that OnBeforeUninstall can
            // restore it from the same dictionary.
            base.Install(savedState);
            savedState["NonAdmin"] = _nonAdminInstall;

            WriteLogText("End base.Install");

            WriteLogText("Start RegDll");
            // In per-user mode the keys are written directly. Otherwise regasm registers
            // welsatec.dll with its codebase, and regsvr32 silently registers both shim DLLs.
            if (_nonAdminInstall)
            {
                Register();
            }
            else
            {
                RegAsm("/codebase");
                RegSvr32("/s");
                RegSvr32_32("/s");
            }

            try
            {
                // Deletes the value named "command"; passing false means a missing value is not an
                // error. A missing key leaves rg null, and the resulting exception is only logged.
                var subKey = "vbafragment\\shell\\open\\command";    
                WriteLogText("Edit SubKey " + subKey);
                using (var rg = Registry.ClassesRoot.OpenSubKey (subKey, true)) 
                {
                    rg.DeleteValue("command", false);
                }
            }
            catch (Exception ex)
            {
                WriteLogText(ex.Message);
            }

            // The SID is resolved once here and reused by the next two blocks. An empty SID means
            // the lookup failed.
            string sid = GetCurrentUserSID();

            WriteLogText(@"Change VBE options Auto Syntax Check to Off and Option Explicit to On");
            try
            {
                RegistryKey vbaKey;

                // With no SID the process's own HKEY_CURRENT_USER is used; otherwise the target
                // user's hive under HKEY_USERS is used. The key is opened read-only because it is
                // only enumerated.
                if (string.IsNullOrEmpty(sid))
                    vbaKey = Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\VBA\", false);
                else
                    vbaKey = Registry.Users.OpenSubKey(sid + @"\Software\Microsoft\VBA\", false);

                if (vbaKey != null)
                {
                    var versions = vbaKey.GetSubKeyNames();
                    foreach (var ver in versions)
                    {
                        if (!string.IsNullOrEmpty(ver))
                        {
                            // Only subkeys whose names start with a digit are treated as VBA
                            // versions; for example "7.1" is edited and "VBE" is skipped.
                            if (Char.IsDigit(ver[0]))
                            {
                                var commonKeyToOpen = @"Software\Microsoft\VBA\" + ver + @"\Common\";
                                RegistryKey commonkey;
                                if (string.IsNullOrEmpty(sid))
                                    commonkey = Registry.CurrentUser.OpenSubKey(commonKeyToOpen, true);
                                else
                                    commonkey = Registry.Users.OpenSubKey(sid + @"\" + commonKeyToOpen, true);
                                // Common keys that do not exist come back as null. Null is allowed
                                // in using, and such versions are simply skipped.
                                using (commonkey)
                                    if (commonkey != null)
                                    {
                                        // Both values are written as DWORDs, because SetValue
                                        // stores an int that way.
                                        commonkey.SetValue("SyntaxChecking", 0);
                                        commonkey.SetValue("RequireDeclaration", 1);
                                        commonkey.Close();
                                    }
                            }
                        }
                    }
                    vbaKey.Close();
                }
                // This is logged even when the VBA key did not exist and nothing was changed.
                WriteLogText("Registry changed: " + sid + @"\Software\Microsoft\VBA\");
            }
            catch (Exception ex)
            {
                WriteLogText("Error while changing VBE options Auto Syntax Check to Off and Option Explicit to On: " + ex.Message);
            }

            try
            {
                // The path starts with a backslash so that it joins directly after the SID. Only
                // an existing Addins entry is touched, and its default value is set to the string
                // "1".
                string subkeyToOpen = @"\Software\Microsoft\VBA\VBE\6.0\Addins\welsatec.Connect";
                RegistryKey key;
                if (string.IsNullOrEmpty(sid))
                    key = Registry.CurrentUser.OpenSubKey(subkeyToOpen, true);
                else
                    key = Registry.Users.OpenSubKey(sid + subkeyToOpen, true);
                using (key)
                    if (key != null)
                    {
                        key.SetValue("", "1");
                        key.Close();
                    }
            }
            catch (Exception ex)
            {
                WriteLogText("Error setting flag: " + ex.Message);
            }

            try
            {
                // vbacode.zip and vbalearn.zip in TargetDir go to the documents folder; same log file.
                new FileOperations { AppFolder = _appFolder, AppName = _appName, Version = _version, WriteLog = true,
                    MyDocumentsFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) }.Execute();
            }
            catch (Exception ex)
            {
                WriteLogText("Error copying VBA Code and VBA Learn: " + ex.Message);
            }

            WriteLogText("Setup finished");
        }

        /// <summary>
        /// Removes only the control host's InprocServer32. It does this in the 64-bit view and then
        /// in this process's default view, which the log calls 32b. The welsatec.Connect CLSID is
        /// left alone.
        /// </summary>
        private void UnregisterPrevious()
        {
            // Any exception ends the method, so a failure in the 64-bit step also skips the
            // default-view step.
            try
            {
                string subKey = "CLSID\\" + _controlHost_clsid;
                using (var baseKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, RegistryView.Registry64))
                {
                    using (RegistryKey rkey = baseKey.OpenSubKey("CLSID\\" + _controlHost_clsid, true))
                    {
                        if (rkey != null)
                        {
                            WriteLogText(subKey + " removed (64b)");
                            rkey?.DeleteSubKeyTree("InprocServer32");
                        }
                    }
                }
                using (RegistryKey rkey = Registry.ClassesRoot.OpenSubKey("CLSID\\" + _controlHost_clsid, true))
                {
                    if (rkey != null)
                    {
                        WriteLogText(subKey + " removed (32b)");
                        rkey?.DeleteSubKeyTree("InprocServer32");
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogText(ex.ToString());
            }
        }

        /// <summary>
        /// Opens the file in append mode on every call and writes one line. The timestamp is
        /// month/day and 24-hour time, followed by four spaces. Every error is swallowed, so
        /// logging can never fail the setup.
        /// </summary>
        private void WriteLogText(string text, bool addTime = true)
        {
            string s = Path.Combine(_appFolder, _logFile);
            try
            {
                if (addTime) { text = DateTime.Now.ToString("MM/dd HH:mm:ss") + "    " + text; }
                using (StreamWriter sw = new StreamWriter(s, true))
                {
                    sw.WriteLine(text);
                }
            }
            catch { };
        }

        /// <summary>
        /// Rollback and Commit only defer to the base installer.
        /// </summary>
        [SecurityPermission(SecurityAction.Demand)]
        public override void Rollback(IDictionary savedState)
        {
            base.Rollback(savedState);
        }

        [SecurityPermission(SecurityAction.Demand)]
        public override void Commit(IDictionary savedState)
        {
            base.Commit(savedState);
        }

        /// <summary>
        /// Runs before the base uninstall. It deletes the log first, then unregisters, then removes
        /// the add-in entry from the user's VBA Addins keys; each stage swallows its own errors.
        /// </summary>
        protected override void OnBeforeUninstall(IDictionary savedState)
        {
            base.OnBeforeUninstall(savedState);

            try
            {
                String installLog = System.IO.Path.Combine(Context.Parameters["TargetDir"].Trim(), _logFile);
                if (System.IO.File.Exists(installLog))
                {
                    System.IO.File.Delete(installLog);
                }
            }
            catch
            {
            }

            try
            {
                // _nonAdminInstall is restored from the state that Install saved, and stays false
                // when that state holds no value.
                if (savedState != null && savedState.Contains("NonAdmin"))
                    _nonAdminInstall = (bool)savedState["NonAdmin"];
                if (_nonAdminInstall)
                    UnRegister();
                else
                {
                    // These mirror Install's machine-wide registration with /u added. regasm
                    // errors reach the empty catch below, which also skips the regsvr32 calls.
                    RegAsm("/u");
                    RegSvr32("/u /s");
                    RegSvr32_32("/u /s");
                }
            }
            catch (Exception)
            {

            }

            string sid = GetCurrentUserSID();
            try
            {
                // {0} is filled per pass. The first pass opens "...\Addins\"; the second sets the
                // prefix to "64" and opens "...\Addins64\".
                string subKeyToDelete = @"\Software\Microsoft\VBA\VBE\6.0\Addins{0}\";
                string cmanager = "welsatec.Connect";

                string regKeyWow64Prefix = "";

                for (int i = 0; i <= 1; i++)
                {
                    // If either Addins key is missing, key is null and the call below throws. The
                    // outer catch ends the loop, so in that case the 64 pass never runs when the
                    // first key is absent.
                    using (RegistryKey key = Registry.Users.OpenSubKey(sid + string.Format(subKeyToDelete, regKeyWow64Prefix), true))
                    {
                        if (key.OpenSubKey(cmanager) != null)
                        {
                            key.DeleteSubKeyTree(cmanager);
                        }
                    }
                    regKeyWow64Prefix = "64";
                }
            }
            catch
            {
            }
        }

        public override void Uninstall(IDictionary savedState)
        {
            base.Uninstall(savedState);
        }

        /// <summary>
        /// Writes the ProgID keys under the user's SOFTWARE\Classes in the default view. It then
        /// writes both CLSIDs once in the 64-bit view, pointing at ShimWelsaTec64.dll, and once in
        /// the 32-bit view, pointing at ShimWelsaTec.dll. Errors are logged and rethrown, so a
        /// failure here fails Install.
        /// </summary>
        private void Register()
        {
            try
            {
                string path = System.IO.Path.Combine(Context.Parameters["TargetDir"].Trim(), "ShimWelsaTec64.dll");
                string codebase = "file:///" + System.IO.Path.Combine(Context.Parameters["TargetDir"].Trim(), _assemblyFile);
                var sid = GetCurrentUserSID();

                // If the SID is empty or the user's Classes key is absent, OpenSubKey returns
                // null. The next call then throws, and the catch rethrows.
                using (RegistryKey hkcu = Registry.Users.OpenSubKey(sid + @"\" + @"SOFTWARE\Classes\", true))
                {
                    RegistryKey cmanagerKey = hkcu.CreateSubKey(_welsatec_progid);
                    cmanagerKey.SetValue("", _welsatec_progid);

                    RegistryKey clsidKey = cmanagerKey.CreateSubKey(@"CLSID");
                    clsidKey.SetValue("", _welsatec_clsid);
                    clsidKey.Close();
                    cmanagerKey.Close();

                    RegistryKey userForm = hkcu.CreateSubKey(_controlHost_progid);
                    userForm.SetValue("", _controlHost_progid);

                    RegistryKey clsidUserForm = userForm.CreateSubKey(@"CLSID");
                    clsidUserForm.SetValue("", _controlHost_clsid);
                    clsidUserForm.Close();
                    userForm.Close();
                }

                using (RegistryKey usersHive = RegistryKey.OpenBaseKey(RegistryHive.Users, RegistryView.Registry64))
                {
                    using (RegistryKey clsid = usersHive.OpenSubKey(sid + @"\" + @"SOFTWARE\Classes\CLSID", true))
                    {
                        RegistryKey cmanagerKey = clsid.CreateSubKey(_welsatec_clsid, true);
                        cmanagerKey.SetValue("", _welsatec_progid);

                        RegistryKey inProcServer32Key = cmanagerKey.CreateSubKey(@"InprocServer32");
                        inProcServer32Key.SetValue("", path);
                        inProcServer32Key.SetValue("ThreadingModel", "Apartment");
                        inProcServer32Key.Close();

                        RegistryKey progIdKey = cmanagerKey.CreateSubKey(@"ProgID");
                        progIdKey.SetValue("", _welsatec_progid);
                        progIdKey.Close();

                        cmanagerKey.Close();

                        RegistryKey userformKey = clsid.CreateSubKey(_controlHost_clsid);
                        userformKey.SetValue("", _controlHost_progid);

                        RegistryKey inProcServer32Key2 = userformKey.CreateSubKey(@"InprocServer32");
                        // The control host is a managed class. Its server is mscoree.dll, which
                        // uses the Class, Assembly, RuntimeVersion and CodeBase values to load it
                        // from welsatec.dll.
                        inProcServer32Key2.SetValue("", "mscoree.dll");
                        inProcServer32Key2.SetValue("ThreadingModel", "Both");
                        inProcServer32Key2.SetValue("Class", _controlHost_progid);
                        inProcServer32Key2.SetValue("Assembly", _welsatec_assembly);
                        inProcServer32Key2.SetValue("RuntimeVersion", "v4.0.30319");
                        inProcServer32Key2.SetValue("CodeBase", codebase);
                        inProcServer32Key2.Close();

                        RegistryKey progIdKey2 = userformKey.CreateSubKey(@"ProgID");
                        progIdKey2.SetValue("", _controlHost_progid);
                        progIdKey2.Close();
                    }
                }
                #region 32 bit
                // Only the shim path changes for the 32-bit view; the control host entries are
                // identical in both views.
                path = System.IO.Path.Combine(Context.Parameters["TargetDir"].Trim(), "ShimWelsaTec.dll");
                using (RegistryKey usersHive = RegistryKey.OpenBaseKey(RegistryHive.Users, RegistryView.Registry32))
                {
                    using (RegistryKey clsid = usersHive.OpenSubKey(sid + @"\" + @"SOFTWARE\Classes\CLSID", true))
                    {
                        RegistryKey cmanagerKey = clsid.CreateSubKey(_welsatec_clsid, true);
                        cmanagerKey.SetValue("", _welsatec_progid);

                        RegistryKey inProcServer32Key = cmanagerKey.CreateSubKey(@"InprocServer32");
                        inProcServer32Key.SetValue("", path);
                        inProcServer32Key.SetValue("ThreadingModel", "Apartment");
                        inProcServer32Key.Close();

                        RegistryKey progIdKey = cmanagerKey.CreateSubKey(@"ProgID");
                        progIdKey.SetValue("", _welsatec_progid);
                        progIdKey.Close();

                        cmanagerKey.Close();

                        RegistryKey userformKey = clsid.CreateSubKey(_controlHost_clsid);
                        userformKey.SetValue("", _controlHost_progid);

                        RegistryKey inProcServer32Key2 = userformKey.CreateSubKey(@"InprocServer32");
                        inProcServer32Key2.SetValue("", "mscoree.dll");
                        inProcServer32Key2.SetValue("ThreadingModel", "Both");
                        inProcServer32Key2.SetValue("Class", _controlHost_progid);
                        inProcServer32Key2.SetValue("Assembly", _welsatec_assembly);
                        inProcServer32Key2.SetValue("RuntimeVersion", "v4.0.30319");
                        inProcServer32Key2.SetValue("CodeBase", codebase);
                        inProcServer32Key2.Close();

                        RegistryKey progIdKey2 = userformKey.CreateSubKey(@"ProgID");
                        progIdKey2.SetValue("", _controlHost_progid);
                        progIdKey2.Close();
                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                WriteLogText(ex.ToString());
                throw;
            }
        }

        /// <summary>
        /// Deletes what Register wrote, in the same order. DeleteSubKeyTree throws when a key is
        /// absent, so the first missing key ends the method and leaves the later keys in place.
        /// That error is logged, not rethrown.
        /// </summary>
        private void UnRegister()
        {
            string sid = GetCurrentUserSID();
            try
            {
                using (RegistryKey hkcu = Registry.Users.OpenSubKey(sid + @"\" + @"SOFTWARE\Classes\", true))
                {
                    hkcu.DeleteSubKeyTree(_welsatec_progid);
                    hkcu.DeleteSubKeyTree(_controlHost_progid);
                }
                using (RegistryKey usersHive = RegistryKey.OpenBaseKey(RegistryHive.Users, RegistryView.Registry64))
                {
                    using (RegistryKey rkey = usersHive.OpenSubKey(sid + @"\" + @"SOFTWARE\Classes\CLSID", true))
                    {
                        rkey.DeleteSubKeyTree(_welsatec_clsid);
                        rkey.DeleteSubKeyTree(_controlHost_clsid);
                    }
                }
                using (RegistryKey usersHive = RegistryKey.OpenBaseKey(RegistryHive.Users, RegistryView.Registry32))
                {
                    using (RegistryKey rkey = usersHive.OpenSubKey(sid + @"\" + @"SOFTWARE\Classes\CLSID", true))
                    {
                        rkey.DeleteSubKeyTree(_welsatec_clsid);
                        rkey.DeleteSubKeyTree(_controlHost_clsid);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogText(ex.ToString());
            }
        }

        /// <summary>
        /// Runs regasm from both the 32-bit and the 64-bit framework folders, whichever exist, and
        /// waits for each one. Exit codes are ignored, and exceptions are not caught here.
        /// </summary>
        private void RegAsm(string parameters)
        {
            // Climbs two levels from the runtime directory. For example,
            // "C:\Windows\Microsoft.NET\Framework\v4.0.30319\" becomes "C:\Windows\Microsoft.NET",
            // and Framework or Framework64 plus "v4.0.30319\regasm.exe" is then appended.
            var net = Path.GetFullPath(Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), @"..\.."));
            string[] processPath = { net + @"\Framework\" + RuntimeEnvironment.GetSystemVersion() + "\\regasm.exe", net + @"\Framework64\" + RuntimeEnvironment.GetSystemVersion() + "\\regasm.exe" };
            string path = System.IO.Path.Combine(Context.Parameters["TargetDir"].Trim(), _assemblyFile);
            foreach (var item in processPath)
            {
                if (File.Exists(item))
                {
                    var regasmProcess = new System.Diagnostics.Process()
                    {
                        StartInfo =
                    {
                        CreateNoWindow = true,
                        ErrorDialog = false,
                        UseShellExecute = false,
                        FileName = item,
                        Arguments = string.Format("\"{0}\" {1}", path, parameters)
                    }
                    };

                    using (regasmProcess)
                    {
                        regasmProcess.Start();
                        regasmProcess.WaitForExit();
                    }
                }
            }
        }
        /// <summary>
        /// Runs regsvr32 on ShimWelsaTec64.dll from TargetDir and waits for it. The exit code is
        /// ignored, and any exception, such as a missing executable, is swallowed.
        /// </summary>
        private void RegSvr32(string parameters)
        {
            string path = "ShimWelsaTec64.dll";
            try
            {
                // Windows exposes the sysnative alias only to 32-bit processes, where it reaches
                // the 64-bit System32. In a 64-bit process this path does not exist, so Start
                // throws and the call silently does nothing.
                string processPath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Windows) + @"\sysnative", "regsvr32.exe");
                string fullPath = System.IO.Path.Combine(Context.Parameters["TargetDir"].Trim(), path);
                var regsvr32Process = new System.Diagnostics.Process()
                {
                    StartInfo =
                    {
                        CreateNoWindow = true,
                        ErrorDialog = false,
                        UseShellExecute = false,
                        FileName = processPath,
                        Arguments = string.Format("\"{0}\" {1}", fullPath, parameters)
                    }
                };

                using (regsvr32Process)
                {
                    regsvr32Process.Start();
                    regsvr32Process.WaitForExit();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Same as RegSvr32 except that it targets ShimWelsaTec.dll; it also uses the sysnative
        /// regsvr32.
        /// </summary>
        private void RegSvr32_32(string parameters)
        {
            string path = "ShimWelsaTec.dll";
            try
            {
                string processPath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Windows) + @"\sysnative", "regsvr32.exe");
                string fullPath = System.IO.Path.Combine(Context.Parameters["TargetDir"].Trim(), path);
                var regsvr32Process = new System.Diagnostics.Process()
                {
                    StartInfo =
                    {
                        CreateNoWindow = true,
                        ErrorDialog = false,
                        UseShellExecute = false,
                        FileName = processPath,
                        Arguments = string.Format("\"{0}\" {1}", fullPath, parameters)
                    }
                };

                using (regsvr32Process)
                {
                    regsvr32Process.Start();
                    regsvr32Process.WaitForExit();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns the SID string of the account named by the UserName parameter. If that parameter
        /// is missing or empty, it uses the running process's USERDOMAIN\USERNAME. If the account
        /// cannot be translated, the error is logged and an empty string is returned.
        /// </summary>
        private string GetCurrentUserSID()
        {
            var sid = "";
            string username = "";
            try
            {
                // A missing parameter is null, so Trim throws; the empty catch keeps username
                // empty and triggers the fallback below.
                username = Context.Parameters["UserName"].Trim();
            }
            catch
            {
            }
            if (string.IsNullOrEmpty(username))
            {
                username = System.Environment.GetEnvironmentVariable("USERDOMAIN") + "\\" + System.Environment.GetEnvironmentVariable("USERNAME");
            }
            try
            {
                var account = new NTAccount(username);
                var securityIdentifier = (SecurityIdentifier)account.Translate(typeof(SecurityIdentifier));
                sid = securityIdentifier.ToString();
            }
            catch (Exception ex)
            {
                WriteLogText("Error getting SID for user '" + username + "':" + ex.Message);
            }
            return sid;
        }

        /// <summary>
        /// Disposes the designer container created by InitializeComponent, then lets the base
        /// installer clean up.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }
    }
}
