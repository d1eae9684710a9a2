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

    /// <summary>The drive-letter mapping of Teltano.IO, under the name the forms use.</summary>
    static class Subst
    {
        internal static char GetAvailable() => Teltano.IO.Subst.GetAvailable();
        internal static void MapDrive(char letter, string folder) => Teltano.IO.Subst.MapDrive(letter, folder);
        internal static void UnmapDrive(char letter) => Teltano.IO.Subst.UnmapDrive(letter);
    }
}
