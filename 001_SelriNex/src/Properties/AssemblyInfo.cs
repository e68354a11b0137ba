using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[assembly: AssemblyTitle("SelriNex")]
[assembly: AssemblyProduct("SelriNex")]
[assembly: ComVisible(false)]
// Provision.Version and autoUpdate read these.
[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("1.0.0.0")]
[assembly: InternalsVisibleTo("SelriNexTests")]
