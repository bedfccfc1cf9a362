/*
 * Runs a compiled job inside a Windows Forms message loop. Every embedded resource of the
 * executable is loaded as an assembly up front. A resolver then answers later requests for those
 * assemblies with the copies already loaded, matching by simple name. Both steps happen before
 * Form1 is created, so the job's library types can be found when the form first uses them.
 */
using System;
using System.IO;
using System.Windows.Forms;

using System.Reflection;

namespace WinAutomation.Actions.Runtime
{
    internal static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            LoadAssembliesFromResources();

            // Registered after the preload, so each lookup can be answered from the assemblies
            // already in the domain.
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(NewForm1(args));
        }

        // Mono loads Form1's field types (from the embedded assemblies) when it compiles a method that
        // creates Form1, so that is kept out of Main, which is compiled before the preload and resolver.
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static Form NewForm1(string[] args)
        {
            return new Form1(args);
        }

        static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            foreach (Assembly a in AppDomain.CurrentDomain.GetAssemblies())
            {
                if (new AssemblyName(args.Name).Name == a.GetName().Name)
                {
                    return a;
                }
            }
            // Returning null tells the runtime that this handler could not resolve the assembly.
            return null;
        }

        private static void LoadAssembliesFromResources()
        {
            // Every resource, whatever its name, is read whole and loaded as an assembly image.
            foreach (string resourceName in Assembly.GetExecutingAssembly().GetManifestResourceNames())
            {
                Stream resource = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName);
                resource.Position = 0L;
                byte[] assemblyBytes = new byte[resource.Length];
                resource.Read(assemblyBytes, 0, assemblyBytes.Length);
                Assembly.Load(assemblyBytes);
            }
        }

        static Assembly CurrentDomain_AssemblyResolve2(object sender, ResolveEventArgs args)
        {
            // Maps "Foo, Version=..." to the resource name "Foo.dll" and loads that resource when
            // it is requested.
            string resource_name = string.Format("{0}.dll", args.Name.Substring(0, args.Name.IndexOf(',')));
            var resource = Assembly.GetExecutingAssembly().GetManifestResourceStream(resource_name);
            resource.Position = 0L;
            byte[] bytes = new byte[resource.Length];
            resource.Read(bytes, 0, bytes.Length);    
            return Assembly.Load(bytes);
        }
    }
}
