using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

// Product name and version as the welcome text and the About changelog give them.
[assembly: AssemblyTitle("Proxy Multiply")]
[assembly: AssemblyProduct("Proxy Multiply")]
[assembly: AssemblyCopyright("Copyright © 2011")]
[assembly: ComVisible(false)]
[assembly: AssemblyVersion("1.0.0.88")]
[assembly: AssemblyFileVersion("1.0.0.88")]
[assembly: InternalsVisibleTo("ProxyMultiply.Tests")]
