// DraroTia (027) started as the README gives it, with the folder and the zip named relative to the working folder.
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Xunit;

namespace CSharpTests.DraroTia
{
/// <summary>
/// Runs DraroTia as a separate process so that relative paths resolve against a chosen working
/// folder.
/// </summary>
public class RelativeFolderTests
{
    [Fact]
    public void Zips_a_relative_folder_with_relative_entries()
    {
        string work = Path.Combine(Path.GetTempPath(), "draro" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(work, "src", "sub"));
        File.WriteAllText(Path.Combine(work, "src", "a.txt"), "A");
        File.WriteAllText(Path.Combine(work, "src", "sub", "b.txt"), "B");
        try
        {
            // The executable path comes from the loaded assembly's location.
            string exe = Type.GetType("DraroTia.Program, DraroTia").Assembly.Location;
            // 'src' and 'out.zip' resolve against WorkingDirectory, the temp folder work.
            using (var p = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" src out.zip") { WorkingDirectory = work, UseShellExecute = false, RedirectStandardOutput = true }))
            {
                // Reading stdout to the end before WaitForExit keeps the child from blocking on a
                // full pipe.
                p.StandardOutput.ReadToEnd();
                p.WaitForExit();
            }
            using (var archive = ZipFile.OpenRead(Path.Combine(work, "out.zip")))
                Assert.Equal(new[] { "a.txt", "sub/", "sub/b.txt" }, archive.Entries.Select(e => e.FullName).OrderBy(n => n, StringComparer.Ordinal));
        }
        finally
        {
            // Removes the whole folder tree, zip included, even when an assertion fails.
            Directory.Delete(work, true);
        }
    }
}
}
