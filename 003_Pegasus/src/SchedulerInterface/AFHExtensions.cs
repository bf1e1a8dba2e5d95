/*
 * Adds a Screen extension that asks Windows, through User32 and Shcore calls, for a monitor's
 * display scale and returns it as a fraction.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Windows.Forms;

namespace Pegasus.SchedulerInterface
{
    static class AFHExtensions
    {
        [DllImport("User32.dll")]
        private static extern IntPtr MonitorFromPoint([In] System.Drawing.Point pt, [In] uint dwFlags);

        [DllImport("Shcore.dll")]
        private static extern IntPtr GetScaleFactorForMonitor([In] IntPtr hmonitor, out uint factor);

        public static double GetFactor(this Screen screen)
        {
            uint factor;

            try
            {
                var pnt = new Point(screen.Bounds.Left + 1, screen.Bounds.Top + 1);
                GetScaleFactorForMonitor(MonitorFromPoint(pnt, 2), out factor);
            }
            catch { factor = 100; }

            // A reported 125 becomes 1.25. If a native call throws, for instance because a DLL is
            // missing, 100 gives 1.0.
            return 0.01 * factor;
        }
    }
}
