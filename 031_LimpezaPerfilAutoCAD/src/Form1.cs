using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace Limpeza_Perfil_AutoCAD
{
    public partial class Form1 : Form
    {
        List<string> _LErros = new List<string>();
        List<string> _LApagados = new List<string>();

        public Form1()
        {
            InitializeComponent();
            DPI_Per_Monitor.TryEnableDPIAware(Form.ActiveForm);
            // At 2.0, the base 6 px font becomes 12 px.
            if (Screen.PrimaryScreen.Bounds.Height >= 1000) SetUserFonts(2.0f, 2.0f); // This is an adjustment if the height is high enough (4K monitor)
        }

        protected override void DefWndProc(ref Message m)
        {
            // Runs before default handling so that non-client scaling is enabled while the window
            // is being created.
            DPI_Per_Monitor.Check_WM_DPICHANGED_WM_NCCREATE(SetUserFonts, m, this.Handle);
            base.DefWndProc(ref m);
        }

        private void SetUserFonts(float scaleFactorX, float scaleFactorY)
        {
            // Font size is set in pixels from the scale. At 144 DPI the scale is 1.5, giving 9 px.
            this.Font = new System.Drawing.Font(this.Font.FontFamily, 6 * scaleFactorX, System.Drawing.GraphicsUnit.Pixel);
        }

        void LimpaRegistro(string TIPO)
        {
            string[] LKeyAD =
            {
                "SOFTWARE\\Autodesk\\AutoCAD"
            };

            switch (TIPO)
            {
                case "USER":
                    // With the full hive path, GetValue returns null when either the key or the
                    // value is missing. Both cases skip the per-user subkey.
                    object UserName = Registry.GetValue(Registry.CurrentUser.ToString() + "\\Teltano", "UserName", null);

                    if (UserName != null)
                    {
                        // LIMPEZA AGROCAD
                        var kAgroCAD = Registry.CurrentUser.OpenSubKey("Teltano\\AgroCAD\\" + UserName.ToString());
                        if (kAgroCAD != null)
                        {
                            try
                            {
                                Registry.CurrentUser.DeleteSubKeyTree("Teltano\\AgroCAD\\" + UserName.ToString());
                                // The opened key's ToString gives the full "HKEY_CURRENT_USER\..."
                                // path shown in the report.
                                _LApagados.Add(kAgroCAD.ToString());
                            }
                            catch
                            {
                                _LErros.Add(kAgroCAD.ToString());
                            }
                        }
                    }

                    //LIMPEZA GENERICA
                    for (int i = 0; i < LKeyAD.Length; i++)
                    {
                        try
                        {
                            // DeleteSubKeyTree with true throws when the key is missing, so
                            // existence is checked first. Only real failures, such as access
                            // denied, reach the error list.
                            if (Registry.CurrentUser.OpenSubKey(LKeyAD[i]) != null)
                            {
                                Registry.CurrentUser.DeleteSubKeyTree(LKeyAD[i], true);
                                _LApagados.Add(Registry.CurrentUser.ToString() + "\\" + LKeyAD[i]);
                            }
                        }
                        catch
                        {
                            _LErros.Add(Registry.CurrentUser.ToString() + "\\" + LKeyAD[i]);
                        }
                    }
                    break;
                case "MACHINE":
                    for (int i = 0; i < LKeyAD.Length; i++)
                    {
                        // RegistryView.Default follows the process bitness, so the machine view
                        // cleaned here depends on the build target. Failures here, including those
                        // from missing administrator rights, go to the error list.
                        RegistryKey keyLM = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default);
                        try
                        {
                            if (keyLM.OpenSubKey(LKeyAD[i]) != null)
                            {
                                keyLM.DeleteSubKeyTree(LKeyAD[i], true);
                                _LApagados.Add(Registry.LocalMachine.ToString() + "\\" + LKeyAD[i]);
                            }
                        }
                        catch (Exception)
                        {
                            _LErros.Add(Registry.LocalMachine.ToString() + "\\" + LKeyAD[i]);
                        }
                    }
                    break;

                default:
                    break;
            }
        }

        void LimpaPastas(string TIPO)
        {
            string PROG_DATA = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            string APP_DATA = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            string LOCAL_APP_DATA = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);         
            string[] PastasAPagar = { "AutoCAD", "ACAD", "C3D", "CIV3D" };

            switch (TIPO)
            {
                case "USER":
                    string[] LPathADAD = { APP_DATA + "\\Autodesk", LOCAL_APP_DATA + "\\Autodesk" };
                    foreach (string item in LPathADAD)
                    {
                        if (!Directory.Exists(item)) continue;
                        string[] SearchAD = Directory.GetDirectories(item);
                        if (SearchAD.Length != 0)
                        {
                            // GetDirectories returns entries that all share one parent prefix, so
                            // the offset of the first entry's leaf name applies to every entry.
                            // For "...\Autodesk\AutoCAD 2020", Substring(index) gives "AutoCAD
                            // 2020", which matches the prefix "AUTOCAD" after upper-casing.
                            int index = SearchAD[0].IndexOf(new DirectoryInfo(SearchAD[0]).Name);

                            for (int i = 0; i < PastasAPagar.Length; i++)
                            {
                                string[] MatchingFolders = Array.FindAll(SearchAD, x => x.Substring(index).ToUpper().StartsWith(PastasAPagar[i].ToUpper()));
                                foreach (string MatchingFolder in MatchingFolders)
                                {
                                    try
                                    {
                                        // A folder already removed by an earlier prefix match is
                                        // skipped here instead of being reported as a failure.
                                        if (Directory.Exists(MatchingFolder))
                                        {
                                            Directory.Delete(MatchingFolder, true);
                                            _LApagados.Add(MatchingFolder);
                                        }
                                    }
                                    catch (Exception k)
                                    {
                                        _LErros.Add(MatchingFolder + " (" + k.Message + ")");

                                    }
                                }
                            }
                        }
                    }
                    break;

                case "MACHINE":
                    string[] LPathPDAD = { PROG_DATA + "\\Autodesk" };
                    foreach (string item in LPathPDAD)
                    {
                        if (!Directory.Exists(item)) continue;
                        string[] SearchAD = Directory.GetDirectories(item);
                        if (SearchAD.Length != 0)
                        {
                            // The offset rule and the prefix matching are the same as in the user
                            // branch above.
                            int index = SearchAD[0].IndexOf(new DirectoryInfo(SearchAD[0]).Name);

                            for (int i = 0; i < PastasAPagar.Length; i++)
                            {
                                string[] MatchingFolders = Array.FindAll(SearchAD, x => x.Substring(index).ToUpper().StartsWith(PastasAPagar[i].ToUpper()));
                                foreach (string MatchingFolder in MatchingFolders)
                                {
                                    try
                                    {
                                        if (Directory.Exists(MatchingFolder))
                                        {
                                            Directory.Delete(MatchingFolder, true);
                                            _LApagados.Add(MatchingFolder);
                                        }
                                    }
                                    catch (Exception k)
                                    {
                                        k.ToString();
                                        _LErros.Add(MatchingFolder + " (" + k.Message + ")");

                                    }
                                }
                            }
                        }
                    }
                    break;

                default:
                    break;
            }

        }

        void LimpaTemp()
        {
            string TempPath = Path.GetTempPath();

            // Only the top level of the temp folder is listed. Subfolders are removed recursively
            // below, and anything in use or locked stays without being reported.
            string[] itens = Directory.GetFiles(TempPath);
            foreach (string name in itens)
            {
                try
                {
                    FileInfo current = new FileInfo(name);
                    current.Delete();
                }
                catch
                {
                }

            }

            string[] pastasTemp = Directory.GetDirectories(TempPath);
            foreach (string name in pastasTemp)
            {
                try
                {
                    DirectoryInfo current = new DirectoryInfo(name);
                    current.Delete(true);
                }
                catch
                {
                }
            }
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            // The form has no control box, so this button is the visible way to close it.
            Application.Exit();
        }

        private void btnExecute_Click(object sender, EventArgs e)
        {
            if (Process.GetProcessesByName("acad").Length != 0)
            {
                DialogResult key1 = DialogResult.Retry;
                while(key1 == DialogResult.Retry)
                {
                    key1 = MessageBox.Show("AutoCAD / Civil 3D está aberto. Favor fechá-lo antes de executar a limpeza.", "Aplicativo aberto", MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning);
                    if(Process.GetProcessesByName("acad").Length == 0)
                    {
                        key1 = DialogResult.OK;
                    }
                    else
                    {
                        if (key1 == DialogResult.Cancel) return;
                    }
                }
            }

            // Both lists are cleared per run, so the report covers only this click.
            _LApagados.Clear();
            _LErros.Clear();
            
            DialogResult flag = DialogResult.Yes;

            // Only the machine-level options need confirmation, because they remove installation
            // data.
            if (ckbRegInstall.Checked | ckbFolderInstall.Checked)
            {
                flag = MessageBox.Show(
                    "Ao escolher as opções \"Limpeza para Reinstalação\", reforçamos que é obrigatória a desinstalação do AutoCAD/Civil 3D no Painel de Controle antes de fazer esta limpeza. " +
                    "Caso contrário, a limpeza inutilizará a sua instalação atual.\n\n" +
                    "Você já realizou a desinstalação do software?", "Atenção", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            }

            if (flag == DialogResult.Yes)
            {
                // Temporary files are cleared on every confirmed run, whichever boxes are checked.
                // Answering No to the reinstall prompt skips this as well.
                LimpaTemp();

                if (ckbRegUser.Checked) LimpaRegistro("USER");
                if (ckbFolderUser.Checked) LimpaPastas("USER");
                if (ckbRegInstall.Checked) LimpaRegistro("MACHINE");
                if (ckbFolderInstall.Checked) LimpaPastas("MACHINE");

                string strApagados = string.Empty;
                if (_LApagados.Count > 0)
                {
                    strApagados = "FORAM APAGADOS: \n";
                    foreach (string item in _LApagados)
                    {
                        strApagados += $"- {item}\n";
                    }
                    // A blank line separates the deleted section from the failed section.
                    if (_LErros.Count > 0) { strApagados += "\n"; };
                }

                string strErros = string.Empty;
                if (_LErros.Count > 0)
                {
                    strErros = "NÃO FOI POSSÍVEL APAGAR: \n";
                    foreach (var item in _LErros)
                    {
                        strErros += $"- {item}\n";
                    }
                }

                string strMsg = "LIMPEZA CONCLUÍDA!";
                // When nothing was deleted or failed, only the completion header is shown.
                if (!string.IsNullOrEmpty(strApagados + strErros)) strMsg += "\n\n" + strApagados + strErros;

                MessageBox.Show(strMsg);
            }
            return;
        }

        /// <summary>
        /// Class for DPI Per Monitor scaling of fonts based on Screen monitor scale
        /// </summary>
        private static class DPI_Per_Monitor
        {
            // Internal use, information from monitor DPI and other windows HWNDs actual scaling percentage
#pragma warning disable IDE1006 // Estilos de Nomenclatura
            public static float MeanDPIprimary = 96.0f;   // Windows 7 default = 96 dpi; 100%
#pragma warning restore IDE1006 // Estilos de Nomenclatura

            // Internal use, information from System.Windows.Forms DPI changes
            private static SemaphoreSlim semaphoreScale = new SemaphoreSlim(1, 1);
            /// <summary>
            /// -1 means no DPI has been seen yet, so the first WM_DPICHANGED always rescales.
            /// </summary>
            private static int Oldscales = -1;

            // Internal use, information from the forms, if we send the message again (change and rescale), we should not receive further changes again
            private static bool isCurrentlyScaling = false;

            // DLL used for per monitor DPI settings, internal use - we always need to preceed the changes from the Windows SO for .NET Form 4.6.1 (minimum)
            [DllImport("SHCore.dll")]
            private static extern bool SetProcessDpiAwareness(PROCESS_DPI_AWARENESS awareness);
            [DllImport("user32.dll", SetLastError = true)]       // DLL used for system DPI settings, internal use - considering per Monitor working since Windows 8.1 and .NET Form 4.6.1 (minimum)
            private static extern bool SetProcessDPIAware();
            [DllImport("user32.dll", SetLastError = true)]      // DLL used internally to refresh NonClient areas
            public static extern bool EnableNonClientDpiScaling(IntPtr hWnd);

            /// <summary>
            /// Procedure to preceed the changes from the Windows SO for .NET Form 4.6.1 (minimum)
            /// </summary>
            /// <param name="form">Form being set up; not used by the current code</param>
            internal static void TryEnableDPIAware(Form form)
            {
                // per monitor awareness is tried first; system awareness is the fallback if it's not supported.
                try { SetProcessDpiAwareness(PROCESS_DPI_AWARENESS.Process_Per_Monitor_DPI_Aware); }
                catch
                {
                    // SHCore.dll or its entry point may be absent. The loader exception is caught
                    // and system-wide awareness is used instead.
                    try { SetProcessDPIAware(); } catch { }
                }
            }
            internal delegate void VoidOfFloatFloatDelegate(float x, float y);

            /// <summary>
            /// Internal user for system and per monitor DPI settings
            /// </summary>
            private enum PROCESS_DPI_AWARENESS : int
            {
                Process_DPI_Unaware = 0,
                Process_System_DPI_Aware = 1,
                Process_Per_Monitor_DPI_Aware = 2
            }

            /// <summary>
            /// To be built in the DefWndProc form override
            /// </summary>
            /// <param name="CallBackWithScale">.Net voidfloatfloat if you want to adjust this form fonts to the monitor it's being displayed during DPI changes</param>
            /// <param name="m">message</param>
            /// <param name="hwnd">handle to window</param>
            internal static void Check_WM_DPICHANGED_WM_NCCREATE(VoidOfFloatFloatDelegate CallBackWithScale, Message m, IntPtr hwnd)
            {
                switch (m.Msg)
                {
                    case 0x0081://WM_NCCREATE
                        {
                            // If user32 lacks this entry point, the exception is swallowed and
                            // creation continues.
                            try { EnableNonClientDpiScaling(hwnd); } catch { }
                        }
                        break;

                    case 0x02E0://WM_DPICHANGED
                        {
                            try
                            {
                                semaphoreScale.Wait(2000);
                                // The flag is read and set under the semaphore. A WM_DPICHANGED
                                // raised while the callback is resizing the form then returns
                                // early instead of rescaling twice.
                                bool IsCurrentlyScaling = isCurrentlyScaling;
                                isCurrentlyScaling = true;
                                semaphoreScale.Release();

                                if (IsCurrentlyScaling) return;
                                // with the last resizing check if we need to do any scaling (DPI of form is different)
                                int wXdpi_from_wParam = m.WParam.ToInt32();
                                if (Oldscales != wXdpi_from_wParam)
                                {
                                    // m.WParam = A value that specifies the new DPI. 
                                    // The DPI value applies to the window that is being scaled and is equivalent to the effective DPI of the monitor on which the window is displayed. 
                                    // m.WParam High-order word specifies the vertical scale of the new logical font size, compared to the base Y DPI (96 = 100%) from boxing / unboxing WPARAMETER
                                    // m.WParam Low-order word specifies the horizontal scale of the new logical font size, compared to the base X DPI (96 = 100%)
                                    float deltaScaleX = ((wXdpi_from_wParam) & 0xFFFF) / (96.0f);
                                    // The low word holds the X DPI and the high word the Y DPI.
                                    // For wParam 0x00900090, both are 144, so both scales are 144
                                    // / 96 = 1.5.
                                    float deltaScaleY = ((wXdpi_from_wParam) >> 16) / (96.0f);

                                    // Callback function BEGIN: do our stuff here, since we have no other way to pass data with messsages!
                                    CallBackWithScale(deltaScaleX, deltaScaleY);
                                }

                                // after the changes - we changed the resizing properties, make it back to allow new resize messages
                                semaphoreScale.Wait(2000);
                                // The last DPI is stored so that a repeated message with the same
                                // value does not rescale again.
                                Oldscales = wXdpi_from_wParam;

                                // Clearing the flag lets the next DPI change be handled.
                                isCurrentlyScaling = false;
                                semaphoreScale.Release();
                            }
                            catch { }
                        }
                        break;

                    default:
                        break;
                }
            }
        }
    }
}
