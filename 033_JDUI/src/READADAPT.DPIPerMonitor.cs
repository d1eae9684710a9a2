/*
 * Makes the process DPI aware and turns monitor DPI messages into scale callbacks.
 * TryEnableDPIAware sets process-wide awareness and prefers per-monitor mode.
 * Check_WM_DPICHANGED_WM_NCCREATE receives window messages. At WM_NCCREATE it enables non-client
 * scaling for the window. At WM_DPICHANGED it passes the new horizontal and vertical factors,
 * relative to 96 DPI, to the supplied callback. The static guard fields are shared by every window
 * that routes its messages here.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace JD_UI;

public partial class READADAPT
{
        private static class DPI_Per_Monitor
        {
            internal delegate void VoidOfFloatFloatDelegate(float x, float y);

            public static float MeanDPIprimary = 96f;
            private enum PROCESS_DPI_AWARENESS
            {
                Process_DPI_Unaware = 0,
                Process_System_DPI_Aware = 1,
                Process_Per_Monitor_DPI_Aware = 2
            }

            [DllImport("shcore.dll")]
            static extern bool SetProcessDpiAwareness(PROCESS_DPI_AWARENESS awareness);

            [DllImport("user32.dll", SetLastError = true)]
            private static extern bool SetProcessDPIAware();

            [DllImport("user32.dll", SetLastError = true)]
            public static extern bool EnableNonClientDpiScaling(IntPtr hWnd);

            static private SemaphoreSlim semaphoreScale = new SemaphoreSlim(1, 1);
            /// <summary>
            /// Last packed DPI value handled. Because it starts at -1, the first WM_DPICHANGED
            /// always reaches the callback, and a repeat of the same value is skipped.
            /// </summary>
            static private int Oldscales = -1;
            static private Boolean isCurrentlyScaling = false;

            // ------------------------------------------------------------------------
            internal static void TryEnableDPIAware(Form form)
            {
                // If the shcore call throws, as a P/Invoke does when the library or entry point is
                // absent, the method falls back to system-wide awareness; a failure there is
                // ignored too.
                try
                {
                    SetProcessDpiAwareness(PROCESS_DPI_AWARENESS.Process_Per_Monitor_DPI_Aware);
                }
                catch
                {
                    try
                    {
                        SetProcessDPIAware();
                    }
                    catch { }
                }
            }
            internal static void Check_WM_DPICHANGED_WM_NCCREATE(VoidOfFloatFloatDelegate CallBackWithScale, Message m, IntPtr hwnd)
            {
                const int WM_NCCREATE = 0x0081;
                const int WM_DPICHANGED = 0x02E0;

                if (m.Msg == WM_NCCREATE)
                {
                    try
                    {
                        EnableNonClientDpiScaling(hwnd);
                    }
                    catch { }
                }
                else if (m.Msg == WM_DPICHANGED)
                {
                    try
                    {
                        semaphoreScale.Wait(2000);

                        // Test-and-set: only the caller that finds the flag clear goes on. A
                        // WM_DPICHANGED that arrives while the callback runs is dropped instead of
                        // nesting.
                        var isCurrentlyScalingOld = isCurrentlyScaling;
                        isCurrentlyScaling = true;

                        semaphoreScale.Release();

                        if (isCurrentlyScalingOld) return;

                        // WParam packs the new DPI, X in the low 16 bits and Y in the high 16
                        // bits. For 0x00900090 both halves are 144, so each factor is 144 / 96 =
                        // 1.5.
                        int scales = m.WParam.ToInt32();

                        if (Oldscales != scales)
                        {
                            float scaleFactorX = ((scales & 0xFFFF)) / 96f;
                            float scaleFactorY = (scales >> 16) / 96f;

                            CallBackWithScale(scaleFactorX, scaleFactorY);
                        }

                        semaphoreScale.Wait(2000);

                        Oldscales = scales;
                        isCurrentlyScaling = false;

                        semaphoreScale.Release();
                    }
                    catch
                    {

                    }
                }
            }
        }
}
