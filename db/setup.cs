// Run by db/setup.sh under Mono's csharp: the IS2000 settings, written the way the program writes them.
var home = System.Environment.GetEnvironmentVariable("IS2000_HOME");
var lib = new IS2000_Library.LibFunctions();
// OEM 0, local path, database user and password, database, server, SQL authentication, MariaDB (SQL_Server 4).
lib.Init_OEM(0, home, "is2000", "is2000", "IS2000", "127.0.0.1", 0, 4);
foreach (var file in System.IO.Directory.GetFiles("db/settings", "*.txt"))
    foreach (var line in System.IO.File.ReadAllLines(file)) {
        var f = line.Replace("$IS2000_HOME", home).Split('\t');
        if (f.Length == 3) { lib.WriteSys2(f[0], f[1], f[2], 1); lib.WriteSys2(f[0], f[1], f[2], 0); }
    }
