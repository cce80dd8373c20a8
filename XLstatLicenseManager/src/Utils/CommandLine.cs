using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;

namespace Utils
{
    /// <summary>Runs command line programs.</summary>
    public static class CommandLine
    {
        public class Output
        {
            public int ExitCode { get; set; }
            public string Stdout { get; set; }
        }

        /// <summary>Runs exe with args and returns its exit code and what it wrote to standard output.</summary>
        public static Task<Output> RunAsync(string exe, IEnumerable<string> args)
        {
            return Task.Run(() =>
            {
                var info = new ProcessStartInfo(exe, Join(args))
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    CreateNoWindow = true,
                };
                using (var process = Process.Start(info))
                {
                    string stdout = process.StandardOutput.ReadToEnd();
                    process.WaitForExit();
                    return new Output { ExitCode = process.ExitCode, Stdout = stdout };
                }
            });
        }

        /// <summary>Runs exe with args through the shell, as administrator when elevate is set, and returns its exit code.</summary>
        public static Task<int> RunViaShellAsync(string exe, IEnumerable<string> args, bool elevate)
        {
            return Task.Run(() =>
            {
                var info = new ProcessStartInfo(exe, Join(args))
                {
                    UseShellExecute = true,
                    WindowStyle = ProcessWindowStyle.Hidden,
                    Verb = elevate ? "runas" : "",
                };
                using (var process = Process.Start(info))
                {
                    process.WaitForExit();
                    return process.ExitCode;
                }
            });
        }

        /// <summary>Joins the arguments into one command line, quoting those with spaces or quotes.</summary>
        static string Join(IEnumerable<string> args) =>
            string.Join(" ", args.Select(a => a.Length > 0 && a.IndexOfAny(new[] { ' ', '\t', '"' }) < 0 ? a : "\"" + a.Replace("\"", "\\\"") + "\""));
    }
}
