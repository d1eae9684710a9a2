/*
 * Supplies assemblies the runtime fails to find by loading each from one fixed folder; a null
 * return leaves that load failing.
 */
using System;
using System.Reflection;

namespace PP_UI
{
    class External_DLLs
    {
        internal static string _basePath = @"C:\Teltano\AgroCAD\DLLs\";

        internal static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
        {
            // Only assemblies this program references are redirected, by simple name.
            string name = args.Name.Split(',')[0];
            foreach (AssemblyName reference in Assembly.GetExecutingAssembly().GetReferencedAssemblies())
            {
                if (reference.Name == name)
                {
                    return Assembly.LoadFrom(_basePath + name + ".dll");
                }
            }
            return null;
        }
    }
}
