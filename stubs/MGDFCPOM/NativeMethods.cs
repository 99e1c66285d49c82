// Stand-in part of the FCP XML object model MGDFCPOM: its calls into the sync engine and log
// library, whose own stand-in is stubs/hydra (libhydra.so beside the program).
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace MGDFCPOM
{
    internal static class NativeMethods
    {
        /// <summary>
        /// Called by the engine with the fraction done and a pointer to the stage (1 analysing,
        /// 2 levelling, 3 finished); a nonzero return asks it to stop.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int HydraProgress(float fraction, IntPtr stage);

        [DllImport("hydra", CallingConvention = CallingConvention.Cdecl)]
        internal static extern int InitLogging(byte[] path);

        [DllImport("hydra", CallingConvention = CallingConvention.Cdecl)]
        internal static extern void LogString(byte[] msg);

        [DllImport("hydra", CallingConvention = CallingConvention.Cdecl)]
        internal static extern void SetHydraGlobals(int chronological, int levelaudio, int usemarkers, int tryreallyhard, int always1, int multiprocessing, int multiprocessing2);

        /// <summary>
        /// Returns 0 done, 1 error (text in lastError), 2 no clips, 3 cancelled, 4 overlaps and
        /// 5 chronology; the result text goes into results (10 MiB).
        /// </summary>
        [DllImport("hydra", CallingConvention = CallingConvention.Cdecl)]
        internal static extern int Hydra2Main(byte[] request, [Out] byte[] results, byte[] logPath, HydraProgress progress, IntPtr user, [Out] byte[] lastError);

        /// <summary>
        /// The UTF-8 bytes of the text with the NUL that ends it.
        /// </summary>
        internal static byte[] ToNulTerminated(string text)
        {
            return Encoding.UTF8.GetBytes(text + "\0");
        }

        /// <summary>
        /// The text up to the first NUL of a buffer the engine filled.
        /// </summary>
        internal static string FromNulTerminated(byte[] buffer)
        {
            int end = Array.IndexOf(buffer, (byte)0);
            return Encoding.UTF8.GetString(buffer, 0, end < 0 ? buffer.Length : end);
        }
    }
}
