using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using AGK_Translation_Loader;

namespace ICN1
{
    static class Utils
    {
        /// <summary>Key handed to the card SDK's factory; the real key is not part of this repo.</summary>
        internal static string _lic_key = "<CNH_SDK_LICENSE_KEY>";

        /// <summary>Data folder shared with the calling program (retorno.txt, the list of written files).</summary>
        internal static string _DadosPath => Program.produto == "/4AGRI" ? @"C:\Teltano\4Agri\Data" : @"C:\Teltano\AgroCAD\Data";

        /// <summary>List of the files written by a run: "1" on its first line, then one path a line.</summary>
        internal static string _arqGra => _DadosPath + @"\ltransfer.txt";

        /// <summary>The path as this platform's file tests take it (Windows separators are mapped where '/' is the separator).</summary>
        static string Local(string path) => path.Replace('\\', Path.DirectorySeparatorChar);

        internal static void GravaNomeSHP(string arq)
        {
            bool semArq = !File.Exists(Local(_arqGra));
            using (var sw = new StreamWriter(new FileStream(_arqGra, FileMode.Append, FileAccess.Write), Encoding.Default))
            {
                if (semArq)
                    sw.WriteLine("1");
                sw.WriteLine(arq);
            }
        }

        /// <summary>Deletes the shapefiles the list names (with their .shx/.dbf/.prj) and the list itself.</summary>
        internal static void ApagaLogShapes()
        {
            if (!File.Exists(Local(_arqGra)))
                return;
            foreach (var line in File.ReadAllLines(_arqGra, Encoding.Default))
            {
                if (!line.EndsWith(".shp", StringComparison.OrdinalIgnoreCase))
                    continue;
                foreach (var ext in new[] { ".shp", ".shx", ".dbf", ".prj" })
                    try { File.Delete(Local(Path.ChangeExtension(line, ext))); } catch { }
            }
            try { File.Delete(Local(_arqGra)); } catch { }
        }

        /// <summary>Deletes the *.json files of the data folder and the list, before a JSON run.</summary>
        internal static void ApagaLogsJSon()
        {
            string dir = Local(_DadosPath);
            if (Directory.Exists(dir))
                foreach (var file in Directory.GetFiles(dir, "*.json"))
                    File.Delete(file);
            try { File.Delete(Local(_arqGra)); } catch { }
        }

        internal static void Exit()
        {
            if (Application.MessageLoop)
                Application.Exit();
            else
                Environment.Exit(1);
        }

        /// <summary>Tells which displays read the cards this program reads and writes.</summary>
        internal static void Compativeis()
        {
            MessageBox.Show("CNH Voyager 2 (*.vy1)", I18n.TXT("@CNH_btnDisplays"), MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }

    /// <summary>One item of the card trees: a boundary set, guidance group or task of a field.</summary>
    public class FieldTask
    {
        public string cliente;
        public string fazenda;
        public string talhao;
        public string tarefa;
        public string tarefaID;

        public FieldTask(string cliente, string fazenda, string talhao, string tarefa, string tarefaID)
        {
            this.cliente = cliente;
            this.fazenda = fazenda;
            this.talhao = talhao;
            this.tarefa = tarefa;
            this.tarefaID = tarefaID;
        }
    }

    static class Extensions
    {
        /// <summary>Sets the bar's value at once (going past it and back skips the animation).</summary>
        internal static void SetProgressNoAnimation(this ProgressBar pb, int value)
        {
            value = Math.Max(pb.Minimum, Math.Min(pb.Maximum, value));
            if (value < pb.Maximum)
            {
                pb.Value = value + 1;
                pb.Value = value;
            }
            else
            {
                pb.Value = value;
            }
            pb.Update();
        }
    }

    internal delegate void VoidOfFloatFloatDelegate(float scaleFactorX, float scaleFactorY);

    static class DPI_Per_Monitor
    {
        const int WM_DPICHANGED = 0x02E0;

        /// <summary>On WM_DPICHANGED calls back with the new scale (DPI / 96) of each axis.</summary>
        internal static void Check_WM_DPICHANGED_WM_NCCREATE(VoidOfFloatFloatDelegate CallBackWithScale, Message m, IntPtr hwnd)
        {
            if (m.Msg == WM_DPICHANGED)
            {
                long w = m.WParam.ToInt64();
                CallBackWithScale((w & 0xFFFF) / 96f, ((w >> 16) & 0xFFFF) / 96f);
            }
        }
    }

    class External_DLLs
    {
        internal static string _basePath = @"C:\Teltano\AgroCAD\DLLs\";

        internal static System.Reflection.Assembly MyResolveEventHandler(object sender, ResolveEventArgs args)
        {
            string name = args.Name.Split(',')[0];
            foreach (var reference in System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies())
            {
                if (reference.Name == name && File.Exists(_basePath + name + ".dll"))
                    return System.Reflection.Assembly.LoadFrom(_basePath + name + ".dll");
            }
            return null;
        }
    }
}
