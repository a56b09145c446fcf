using System;
using System.Runtime.InteropServices;

namespace DALLEDEX.T4Controls.WinAPI
{
    /// <summary>
    /// The user32 calls the column drag handlers use to put the cursor back. Without user32 (Mono
    /// on Linux) nothing is called and false is returned.
    /// </summary>
    internal static class User32
    {
        [StructLayout(LayoutKind.Sequential)]
        public struct POINT
        {
            public int x;
            public int y;
        }

        internal static readonly bool IsWindows = Environment.OSVersion.Platform == PlatformID.Win32NT;

        [DllImport("user32.dll", EntryPoint = "ClientToScreen")]
        private static extern bool NativeClientToScreen(IntPtr hWnd, ref POINT lpPoint);

        [DllImport("user32.dll", EntryPoint = "SetCursorPos")]
        private static extern bool NativeSetCursorPos(int x, int y);

        public static bool ClientToScreen(IntPtr hWnd, ref POINT lpPoint)
        {
            return IsWindows && NativeClientToScreen(hWnd, ref lpPoint);
        }

        public static bool SetCursorPos(int x, int y)
        {
            return IsWindows && NativeSetCursorPos(x, y);
        }
    }

    /// <summary>
    /// The gdi32 calls the ladder's column drag handlers use to draw their XOR marker. Without gdi32
    /// nothing is drawn and 0 is returned.
    /// </summary>
    internal static class Gdi32
    {
        public enum ROP2Mode
        {
            BLACK = 1,
            NOTMERGEPEN = 2,
            MASKNOTPEN = 3,
            NOTCOPYPEN = 4,
            MASKPENNOT = 5,
            NOT = 6,
            XOR_PEN = 7,
            NOTMASKPEN = 8,
            MASKPEN = 9,
            NOTXORPEN = 10,
            NOP = 11,
            MERGENOTPEN = 12,
            COPYPEN = 13,
            MERGEPENNOT = 14,
            MERGEPEN = 15,
            WHITE = 16
        }

        [DllImport("gdi32.dll", EntryPoint = "SetROP2")]
        private static extern int NativeSetROP2(IntPtr hdc, int fnDrawMode);

        [DllImport("gdi32.dll", EntryPoint = "Rectangle")]
        private static extern bool NativeRectangle(IntPtr hdc, int nLeftRect, int nTopRect, int nRightRect, int nBottomRect);

        public static int SetROP2(IntPtr hdc, int fnDrawMode)
        {
            return User32.IsWindows ? NativeSetROP2(hdc, fnDrawMode) : 0;
        }

        public static bool Rectangle(IntPtr hdc, int nLeftRect, int nTopRect, int nRightRect, int nBottomRect)
        {
            return User32.IsWindows && NativeRectangle(hdc, nLeftRect, nTopRect, nRightRect, nBottomRect);
        }
    }
}
