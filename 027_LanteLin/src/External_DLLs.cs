using System;
using System.Reflection;

namespace LanteLin
{
    class External_DLLs
    {
        internal static string _basePath = @"C:\Fieldware\AgroCAD\DLLs\";
        /// <summary>
        /// Maps a requested assembly to a DLL under _basePath by its simple name, the text before
        /// the first comma. If no referenced assembly matches, null is returned.
        /// </summary>
        internal static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
        {
            String sName = "";

            foreach (AssemblyName aName in Assembly.GetExecutingAssembly().GetReferencedAssemblies())
            {
                String sDLLName = aName.FullName.Substring(0, aName.FullName.IndexOf(","));

                if (sDLLName == args.Name.Substring(0, args.Name.IndexOf(",")))
                {
                    sName = _basePath + args.Name.Substring(0, args.Name.IndexOf(",")) + ".dll";
                    break;
                }
            }

            if (sName == "")
                return null;

            return Assembly.LoadFrom(sName);
        }
    }
}
