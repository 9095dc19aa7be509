/*
 * Writes debug text to a Win32 console that the process allocates for itself, bypassing
 * System.Console. The static constructor runs once before first use: it allocates the console and
 * caches its standard output handle. Every WriteLine overload funnels into the string overload,
 * which writes the text and then a separate CRLF through WriteConsole.
 */
using System;
using System.Runtime.InteropServices;

namespace Alsario.NamaAlert.Engine.DebugHelper
{
    internal enum LogMode : byte
    {
        Notify = 1,
        Advisory = 2,
        Warning = 3,
        Caution = 4,
        Error = 5,
    }

    internal static class ConsoleControl
    {
        #region Win32API
        [DllImport("kernel32.dll")]
        extern static int AllocConsole();

        [DllImport("kernel32.dll")]
        extern static IntPtr GetStdHandle(int nStdHandle);

        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        extern static int WriteConsole(
            IntPtr hConsoleOutput,
            string Buffer,
            int Size,
            out int WrittenSize,
            IntPtr lpReserved);

        const int STD_INPUT_HANDLE = -10;
        const int STD_OUTPUT_HANDLE = -11;
        const int STD_ERROR_HANDLE = -12;

        static readonly IntPtr OutputHandle;
        #endregion

        static ConsoleControl()
        {
            // The output handle is fetched only after AllocConsole, because a process without a
            // console has no usable standard output handle until one is allocated.
            AllocConsole();
            OutputHandle = GetStdHandle(STD_OUTPUT_HANDLE);
        }

        public static void WriteLine(string Value)
        {
            // A null string writes nothing at all, not even the line break.
            if (Value == null)
                return;
            int Result = 0;
            // The size argument is a character count, not a byte count; with CharSet.Auto the
            // wide-character form is bound on Windows NT systems, so Value.Length matches what
            // WriteConsole expects.
            WriteConsole(OutputHandle, Value, Value.Length, out Result, IntPtr.Zero);
            WriteConsole(OutputHandle, "\r\n", 2, out Result, IntPtr.Zero);
            return;
        }

        public static void WriteLine()
        {
            // Writes zero characters followed by CRLF, producing a blank line.
            WriteLine("");
        }

        public static void WriteLine(string format, params object[] args)
        {
            WriteLine(string.Format(format, args));
        }

        public static void WriteLine(object Value)
        {
            // A string argument binds to the string overload instead, so only non-string objects
            // reach here.
            WriteLine(Value.ToString());
        }
    }
}
