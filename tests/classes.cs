// Lists the test classes of the assemblies in $TEST_DLL (run by tests/run.sh under Mono's csharp): each class runs in a process of its own,
// since the drivers keep their state in static members.
foreach (var dll in System.Environment.GetEnvironmentVariable("TEST_DLL").Split(' ')) {
  var asm = System.Reflection.Assembly.LoadFrom(dll); System.Type[] types;
  try { types = asm.GetTypes(); } catch (System.Reflection.ReflectionTypeLoadException e) { types = e.Types; }
  foreach (var t in types) if (t != null && t.GetMethods().Any(m => m.GetCustomAttributes(false).Any(a => a.GetType().Name == "FactAttribute" || a.GetType().Name == "TheoryAttribute"))) System.Console.WriteLine(t.FullName);
}
