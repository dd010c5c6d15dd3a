// DraroTia (027): zips a folder with relative entry names and folder entries.
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using Xunit;

namespace CSharpTests.DraroTia
{
/// <summary>
/// Runs DraroTia's Main in-process and inspects the zip it writes.
/// </summary>
public class DraroTiaTests
{
    [Fact]
    public void Zips_a_folder_with_relative_entries()
    {
        // Uses a new GUID-named temp folder for each run, with the zip written beside it rather
        // than inside.
        string src = Path.Combine(Path.GetTempPath(), "draro" + Guid.NewGuid().ToString("N")), zip = src + ".zip";
        Directory.CreateDirectory(Path.Combine(src, "sub"));
        // An empty folder, to check that folders get entries of their own.
        Directory.CreateDirectory(Path.Combine(src, "empty"));
        File.WriteAllText(Path.Combine(src, "a.txt"), "A");
        File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "B");
        // Main is non-public and static, so it is found by reflection in the DraroTia assembly and
        // invoked with the folder and zip paths.
        var main = Type.GetType("DraroTia.Program, DraroTia").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
        main.Invoke(null, new object[] { new[] { src, zip } });
        using (var archive = ZipFile.OpenRead(zip))
        {
            // Entries are compared after an ordinal sort, so their order in the archive doesn't
            // matter. Folder entries end in '/', and all paths are relative to the folder.
            Assert.Equal(new[] { "a.txt", "empty/", "sub/", "sub/b.txt" }, archive.Entries.Select(e => e.FullName).OrderBy(n => n, StringComparer.Ordinal));
            using (var reader = new StreamReader(archive.GetEntry("sub/b.txt").Open())) Assert.Equal("B", reader.ReadToEnd());
        }
    }
}
}
