using System.Reflection;
using System.Runtime.InteropServices;

[assembly: AssemblyTitle("Chilkat C# Examples")]
[assembly: AssemblyDescription("Chilkat C# Examples")]
[assembly: AssemblyConfiguration("")]
[assembly: AssemblyCompany("")]
[assembly: AssemblyCopyright("")]
[assembly: AssemblyTrademark("")]
[assembly: AssemblyCulture("")]
[assembly: ComVisible(false)]
[assembly: AssemblyVersion("1.0.*")]
