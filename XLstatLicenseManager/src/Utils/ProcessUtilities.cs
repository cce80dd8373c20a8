using System.IO;

namespace Utils
{
    public static class ProcessUtilities
    {
        /// <summary>The command line a running process was started with, as the system keeps it.</summary>
        public static string GetCommandLine(int processId) =>
            File.ReadAllText("/proc/" + processId + "/cmdline").Replace('\0', ' ').Trim();
    }
}
