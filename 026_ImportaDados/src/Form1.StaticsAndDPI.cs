/*
 * Holds Form1's shared static state (a data folder path, a fixed host GUID and a static list of
 * records pairing two strings) plus a nested helper that manages Windows DPI scaling.
 * TryEnableDPIAware sets the process DPI awareness. Check_WM_DPICHANGED_WM_NCCREATE takes a window
 * message. On WM_NCCREATE it turns on non-client scaling for the given handle. On WM_DPICHANGED it
 * decodes the new DPI and reports X and Y scale factors through a callback. Two static fields,
 * guarded by a semaphore, hold the last DPI value and a busy flag across these calls.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using AGK_Translation_Loader;
using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.InReferenceToPoints;
using RallaRia.VALVIDEX.ModelsImpl;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.UnitSystem;
using Microsoft.CSharp.RuntimeBinder;
using Ookii.Dialogs.WinForms;

namespace ImportaDados
{
    /// <summary>
    /// Projeto para importar dados de colheita do AgroCAD para shapefiles e rcd
    /// </summary>
    public partial class Form1 : Form
    {
        private class Aplicacao
        {
            public string talhao;
            public string chemical;
        }

        /// <summary>
        /// Copies Program._dirDados when Form1's static fields initialize, so later changes to
        /// Program's field are not seen here.
        /// </summary>
        private static string _dirDados = Program._dirDados;
        private static readonly Guid _hostID = new Guid("{7231B635-73C2-4C8C-A8D5-CDE13384B84C}");
        private static List<Aplicacao> _LAplicacoes = new List<Aplicacao>();

        private static class DPI_Per_Monitor
        {
            private enum PROCESS_DPI_AWARENESS
            {
                Process_DPI_Unaware = 0, Process_System_DPI_Aware = 1, Process_Per_Monitor_DPI_Aware = 2
            }

            [DllImport("SHCore.dll")]
            private static extern bool SetProcessDpiAwareness(PROCESS_DPI_AWARENESS awareness);

            [DllImport("user32.dll", SetLastError = true)]
            private static extern bool SetProcessDPIAware();

            [DllImport("user32.dll", SetLastError = true)]
            public static extern bool EnableNonClientDpiScaling(IntPtr hWnd);//needed in WM_NCCREATE 

            /// <summary>
            /// Asks for per-monitor awareness first. Only an exception, such as a missing DLL or
            /// entry point, triggers the fallback to system-wide awareness. A false return does
            /// not. Every failure is swallowed.
            /// </summary>
            internal static void TryEnableDPIAware(Form form)
            {
                try
                {
                    SetProcessDpiAwareness(PROCESS_DPI_AWARENESS.Process_Per_Monitor_DPI_Aware);
                } catch (Exception)
                {
                    try
                    {
                        SetProcessDPIAware();
                    } catch (Exception) { }
                }
            }

            internal delegate void VoidOfFloatFloatDelegate(float x, float y);

            /// <summary>
            /// Guards isCurrentlyScaling and Oldscales, with at most one holder at a time.
            /// </summary>
            private static SemaphoreSlim semaphoreScale = new SemaphoreSlim(1, 1);
            public static float MeanDPIprimary = 96f;



            /// <summary>
            /// Last packed WParam handled. At -1 no real DPI value matches, so the first
            /// WM_DPICHANGED always reaches the callback.
            /// </summary>
            private static int Oldscales = -1;
            /// <summary>
            /// Busy flag: a WM_DPICHANGED arriving while another is being handled returns at once
            /// without calling the callback.
            /// </summary>
            private static bool isCurrentlyScaling = false;
            internal static void Check_WM_DPICHANGED_WM_NCCREATE(VoidOfFloatFloatDelegate CallBackWithScale, Message m, IntPtr hwnd)
            {
                const int WM_NCCREATE = 0x0081;
                const int WM_DPICHANGED = 0x02E0;
                switch (m.Msg)
                {
                    case WM_DPICHANGED:
                        try
                        {
                            semaphoreScale.Wait(2000);
                            // Reading and setting the flag under one semaphore hold lets only one
                            // caller go on.
                            var _ = isCurrentlyScaling;
                            isCurrentlyScaling = true;
                            semaphoreScale.Release();
                            if (_)
                            { return; }

                            // WParam carries the X DPI in its low 16 bits and the Y DPI in its
                            // high bits. For example, 144 DPI on both axes gives 0x00900090, so
                            // 144 / 96 = 1.5 for each scale.
                            var scales = (int)m.WParam;
                            // A repeat of the same packed value skips the callback.
                            if (Oldscales != scales)
                            {
                                var ScaleX = (scales & 0xFFFF) / 96f;
                                var ScaleY = (scales >> 16) / 96f;
                                CallBackWithScale(ScaleX, ScaleY);
                            }

                            // Records the handled value and clears the busy flag only after the
                            // callback has returned.
                            semaphoreScale.Wait(2000);
                            Oldscales = scales;
                            isCurrentlyScaling = false;
                            semaphoreScale.Release();
                        } catch (Exception)
                        {
                        }
                        break;
                    case WM_NCCREATE:
                        try
                        {
                            // Lets Windows scale the title bar and borders of this window; any
                            // exception is ignored.
                            EnableNonClientDpiScaling(hwnd);
                        } catch (Exception) { }
                        break;
                }
            }
        }
    }
}
