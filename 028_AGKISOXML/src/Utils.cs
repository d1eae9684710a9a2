// The forms call Teltano.IO's drive-letter mapping by its bare name.
global using Subst = Teltano.IO.Subst;
using System;
using System.Windows.Forms;

namespace AGK_ISOXML
{
    static class Utils
    {
        /// <summary>Data folder shared with the calling program (agkexport.json, retorno.txt).</summary>
        internal static string _DadosPath => Program.produto == "/4AGRI" ? @"C:\Teltano\4Agri\Data" : @"C:\Teltano\AgroCAD\Data";

        internal static void Exit()
        {
            if (Application.MessageLoop)
                Application.Exit();
            else
                Environment.Exit(1);
        }
    }
}
