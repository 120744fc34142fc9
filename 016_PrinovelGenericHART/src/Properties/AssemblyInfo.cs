using System.Reflection;
using System.Runtime.InteropServices;

// The DTM's name and vendor: its paths (application data, registry) are built from them and
// its DTM information shows them.
[assembly: AssemblyTitle("PrinovelGenericHART")]
[assembly: AssemblyCompany("RENLENIX")]
[assembly: AssemblyDescription("DTM for generic HART field devices")]
[assembly: ComVisible(false)]
[assembly: Guid(CProjectConstants.TypeLibId)]
