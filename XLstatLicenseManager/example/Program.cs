// Calls the licence manager's models against the stand-ins that lie beside this program:
// Example.exe status | activate KEY | activate-offline KEY | deactivate | deactivate-offline
//             | refresh | import FILE | restart
using System;
using System.Threading.Tasks;
using XLstatLicenseManager.Models;

static class Program
{
    /// <summary>
    /// Returns 0 on success; 1 when a job throws, after printing the exception type and message to
    /// standard output; and 2, with the usage text on standard error, for a missing or unknown
    /// command.
    /// </summary>
    static async Task<int> Main(string[] args)
    {
        // The installation root is this program's own folder, so the tool and the background
        // process are looked for beside it.
        var install = new InstallationModel(AppDomain.CurrentDomain.BaseDirectory);
        var xlc = new XLC(install, allowExcelRunning: false);
        // A missing second argument becomes an empty string, which activate, activate-offline and
        // import pass on as it is.
        string arg = args.Length > 1 ? args[1] : "";
        try
        {
            switch (args.Length > 0 ? args[0] : "")
            {
                case "status":
                    var s = await xlc.GetStatusAsync();
                    // Dates print as yyyy-MM-dd, so DateTime.MaxValue shows as 9999-12-31 and
                    // MinValue as 0001-01-01.
                    Console.WriteLine($"Host id: {s.HostId}\nStatus: {s.Status}\nDomain: {s.Domain}\nExpiration: {s.Expiration:yyyy-MM-dd}\n" +
                                      $"End of updates: {s.EndOfUpdates:yyyy-MM-dd}\nAlias: {s.Alias}\nError: {s.Error}\nActivated: {s.IsActivated}");
                    break;
                case "activate": await xlc.ActivateLicenseAsync(arg); Console.WriteLine("Activated."); break;
                case "activate-offline": Console.Write(await xlc.ActivateLicenseOfflineAsync(arg)); break;
                case "deactivate": await xlc.DeactivateLicenseAsync(); Console.WriteLine("Deactivated."); break;
                case "deactivate-offline": Console.Write(await xlc.DeactivateLicenseOfflineAsync()); break;
                case "refresh": await xlc.RefreshLicenseAsync(); Console.WriteLine("Refreshed."); break;
                case "import": await xlc.ImportLicenseAsync(arg); Console.WriteLine("Imported."); break;
                case "restart": Console.WriteLine("Restarted: " + await new CydaZoBackgroundProcess(install).RestartAsync()); break;
                default:
                    Console.Error.WriteLine("usage: Example.exe status|activate KEY|activate-offline KEY|deactivate|deactivate-offline|refresh|import FILE|restart");
                    return 2;
            }
            return 0;
        }
        catch (Exception e)
        {
            // The type name tells a CommunicationException or ElevationRequiredException apart
            // from a plain Exception.
            Console.WriteLine(e.GetType().Name + ": " + e.Message);
            return 1;
        }
    }
}
