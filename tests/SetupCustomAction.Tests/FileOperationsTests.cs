/*
 * Tests FileOperations.Execute against a throwaway root that holds an app folder, where the zips
 * are written, and a documents folder, where they unpack. Each zip built by Zip holds one top
 * folder with a version.txt and one file. Each test first sets up an existing documents folder,
 * then checks whether Execute backs it up as "<folder>-<version>.BAK", picks the next free backup
 * name, or merges into it when the versions match. Dispose removes the whole root, roaming folder
 * included.
 */
using System;
using System.IO;
using System.IO.Compression;
using SetupCustomAction;
using Xunit;

// The installer's FileOperations.Execute on a TargetDir holding vbacode.zip and vbalearn.zip.
public class FileOperationsTests : IDisposable
{
    private readonly string _root = Path.Combine(Path.GetTempPath(), "fileops-" + Guid.NewGuid().ToString("N"));
    private string AppFolder => Path.Combine(_root, "app");
    private string Documents => Path.Combine(_root, "docs");

    public FileOperationsTests()
    {
        Directory.CreateDirectory(AppFolder);
        Directory.CreateDirectory(Documents);
        // Roaming app data is redirected under _root, so the welsatec folder that Execute creates
        // there is found by the first test and removed by Dispose.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_root, "roaming"));
    }

    public void Dispose() => Directory.Delete(_root, true);

    private void Zip(string zipName, string folder, string version, string file)
    {
        using (var zip = ZipFile.Open(Path.Combine(AppFolder, zipName), ZipArchiveMode.Create))
        {
            // Entry names use forward slashes, and the bare "folder/" entry stands for the
            // directory itself.
            zip.CreateEntry(folder + "/");
            using (var w = new StreamWriter(zip.CreateEntry(folder + "/version.txt").Open())) w.Write(version);
            using (var w = new StreamWriter(zip.CreateEntry(folder + "/" + file).Open())) w.Write("' code");
        }
    }

    /// <summary>
    /// Version is the number that Execute measures each folder's version.txt against; 10 matches
    /// the zips these tests build.
    /// </summary>
    private FileOperations Operations(int version) => new FileOperations
    {
        AppFolder = AppFolder, AppName = "welsatec", MyDocumentsFolder = Documents, Version = version, WriteLog = true
    };

    [Fact]
    public void Execute_ExtractsBothZipsIntoDocuments_AndRemovesThem()
    {
        Directory.CreateDirectory(Path.Combine(Documents, "VBA Code")); // no version.txt: taken as version 8
        Zip("vbacode.zip", "VBA Code", "10", "Sample.vba");
        Zip("vbalearn.zip", "VBA Learn", "10", "Lesson.bas");

        Assert.True(Operations(10).Execute());

        Assert.True(File.Exists(Path.Combine(Documents, "VBA Code", "Sample.vba")));
        Assert.True(File.Exists(Path.Combine(Documents, "VBA Learn", "Lesson.bas")));
        Assert.True(Directory.Exists(Path.Combine(Documents, "VBA Code-8.BAK")));
        Assert.False(File.Exists(Path.Combine(AppFolder, "vbacode.zip")));
        Assert.True(Directory.Exists(Path.Combine(_root, "roaming", "welsatec")));
    }

    [Fact]
    public void Execute_OlderVersionFolder_MovesToNextFreeBackupName()
    {
        var old = Path.Combine(Documents, "VBA Code");
        Directory.CreateDirectory(old);
        File.WriteAllText(Path.Combine(old, "version.txt"), "v9");
        File.WriteAllText(Path.Combine(old, "Mine.vba"), "' mine");
        // "-9.BAK" is already taken, so the old folder, whose version.txt reads "v9", has to go to
        // "-9.BAK2", as asserted below.
        Directory.CreateDirectory(old + "-9.BAK");
        Zip("vbacode.zip", "VBA Code", "10", "Sample.vba");

        Operations(10).Execute();

        Assert.True(File.Exists(Path.Combine(old + "-9.BAK2", "Mine.vba")));
        Assert.False(File.Exists(Path.Combine(old, "Mine.vba")));
    }

    [Fact]
    public void Execute_SameVersion_KeepsTheFolderAndOverwrites()
    {
        var old = Path.Combine(Documents, "VBA Code");
        Directory.CreateDirectory(old);
        File.WriteAllText(Path.Combine(old, "version.txt"), "10");
        File.WriteAllText(Path.Combine(old, "Mine.vba"), "' mine");
        Zip("vbacode.zip", "VBA Code", "10", "Sample.vba");

        Operations(10).Execute();

        Assert.True(File.Exists(Path.Combine(old, "Mine.vba")));
        Assert.True(File.Exists(Path.Combine(old, "Sample.vba")));
        // When the versions match, no backup folder is made under any numbered suffix.
        Assert.Empty(Directory.GetDirectories(Documents, "*.BAK*"));
    }
}
