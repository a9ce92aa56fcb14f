using System.Reflection;
using System.Runtime.InteropServices;

// Application.ProductName names the agent's folders (%ProgramData%\Pelvera\<product>, the trigger,
// export and log folders); the installers and the console use this name.
[assembly: AssemblyTitle("Dockit SharePoint Manager Service")]
[assembly: AssemblyCompany("Pelvera")]
[assembly: AssemblyProduct("Dockit SharePoint Manager Service")]
[assembly: ComVisible(false)]
[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("1.0.0.0")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SPInsight.Tests")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SPInsightPlatformSupport")]
