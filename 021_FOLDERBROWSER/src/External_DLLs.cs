using System;
using System.Reflection;

namespace FOLDER_BROWSER
{
    /// <summary>
    /// Classe responsável por carregar as DLLs do JalvaVik.
    /// </summary>
    internal class External_DLLs
    {
        /// <summary>
        /// Referenced libraries are loaded from this fixed folder as "&lt;simple name&gt;.dll".
        /// </summary>
        internal static string _basePath = @"C:\Teltano\JalvaVik\DLLs\";
        /// <summary>
        /// Carrega DLLs do JalvaVik.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args">Parâmetros para carregamento de DLLs.</param>
        /// <returns>Retorna uma DLL feita em .NET.</returns>
        internal static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
        {
            string dllPath = "";
            Assembly executingAssembl = System.Reflection.Assembly.GetExecutingAssembly();
            foreach (AssemblyName assemblyName in executingAssembl.GetReferencedAssemblies())
            {
                // Matches on the simple name only, the text before the first comma, so version,
                // culture and key token are ignored.
                if (assemblyName.FullName.Substring(0, assemblyName.FullName.IndexOf(",")) ==
                    args.Name.Substring(0, args.Name.IndexOf(",")))
                {
                    dllPath = _basePath + args.Name.Substring(0, args.Name.IndexOf(",")) + ".dll";
                    break;
                }
            }

            // A name not referenced by this executable gets null, letting the runtime report the
            // load failure.
            if (String.IsNullOrEmpty(dllPath))
            {
                return null;
            }

            return Assembly.LoadFrom(dllPath);
        }
    }
}
