/*
 * Restarts a background executable in the installation root folder. Restart first looks for a
 * rundll32 process whose command line names a specific DLL, then closes or kills the first match,
 * then launches the executable with "/Icon". RestartAsync runs the same work on a thread-pool
 * thread.
 */
using System;
using System.Linq;
using System.Threading.Tasks;


namespace XLstatLicenseManager.Models
{
    using System.IO;
    using System.Diagnostics;
    using Utils;

    public class CydaZoBackgroundProcess
    {
        private InstallationModel   mInstall;
        private string              mExePath;


        public CydaZoBackgroundProcess(InstallationModel install)
        {
            mInstall = install;
            // The executable path is fixed at construction from RootFolder.
            mExePath = Path.Combine(install.RootFolder, "CydaZo.exe");
        }


        public bool Restart()
        {
            // Find and kill rundll32 process handling this process.
            var rundll32 = Process.GetProcessesByName("rundll32");
            if (rundll32.Length > 0)
            {
                foreach (var process in rundll32)
                {
                    try
                    {
                        // A process whose command line cannot be read, or that exits meanwhile,
                        // throws into the empty catch and is skipped.
                        if (ProcessUtilities.GetCommandLine(process.Id)
                                            .Contains("CydaZoManager.dll"))
                        {
                            // A polite close is tried first, and Kill runs only if CloseMainWindow
                            // returns false. The loop stops after the first match.
                            if (!process.CloseMainWindow())
                                process.Kill();
                            break;
                        }
                    }
                    catch { }
                }
            }

            // Restart the background process.
            try
            {
                Process.Start(mExePath, "/Icon");
            }
            catch
            {
                // Only a failure to start returns false. Failing to find or stop the old process
                // does not change the result.
                return false;
            }
            return true;
        }

        public async Task<bool> RestartAsync()
        {
            return await Task.Run(() =>
            {
                return this.Restart();
            });
        }
    }
}
