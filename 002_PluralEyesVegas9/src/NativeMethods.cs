namespace PluralEyesVegas9
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The engine's progress callback: the fraction done and a pointer to the stage (1 analysing,
    /// 2 levelling, 3 finished). A nonzero return asks the engine to stop.
    /// </summary>
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    public delegate int ProgressDelegate(float fraction, IntPtr stage);

    /// <summary>
    /// The native sync engine and log library (hydra), and kernel32. Text goes to the engine as
    /// NUL-terminated UTF-8, so byte[] text is handed on with a NUL after it.
    /// </summary>
    internal static class NativeMethods
    {
        [DllImport("hydra")]
        public static extern int InitLogging(string path);

        [DllImport("hydra", EntryPoint = "LogString")]
        private static extern void LogStringZ(byte[] msg);

        public static void LogString(byte[] msg)
        {
            LogStringZ(NulTerminated(msg));
        }

        [DllImport("hydra")]
        public static extern void CloseLogging();

        [DllImport("hydra")]
        public static extern int DaysLeft(byte[] message);

        [DllImport("hydra")]
        public static extern void SetHydraGlobals(int chronological, int levelaudio, int usemarkers, int tryreallyhard,
            int always1, int multiprocessing, int multiprocessing2);

        [DllImport("hydra", EntryPoint = "Hydra2Main")]
        private static extern int Hydra2MainZ(byte[] request, byte[] results, byte[] logPath, ProgressDelegate progress,
            IntPtr user, byte[] lastError);

        public static int Hydra2Main(byte[] request, byte[] results, byte[] logPath, ProgressDelegate progress,
            IntPtr user, byte[] lastError)
        {
            return Hydra2MainZ(NulTerminated(request), results, NulTerminated(logPath), progress, user, lastError);
        }

        [DllImport("hydra")]
        public static extern int CorrectDrift(string source, string target, double driftSeconds, byte[] lastError);

        [DllImport("kernel32", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        public static extern bool IsWow64Process(IntPtr hProcess, [MarshalAs(UnmanagedType.Bool)] out bool wow64Process);

        private static byte[] NulTerminated(byte[] text)
        {
            byte[] terminated = new byte[text.Length + 1];
            Buffer.BlockCopy(text, 0, terminated, 0, text.Length);
            return terminated;
        }
    }
}
