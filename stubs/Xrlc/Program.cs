// Stand-in for the licence command tool xrlc.exe (not the real product). It stands in for a
// licence server too, so it always refuses: it activates nothing and accepts no key and no
// response file. Exit codes: 0 done, 1 unknown command, 2 invalid key, 9 no licence,
// 10 file not found, 11 response file not valid.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

static class Program
{
    const int Done = 0, UnknownCommand = 1, InvalidKey = 2, NoLicense = 9, NotFound = 10, InvalidResponse = 11;

    static int Main(string[] args)
    {
        string Option(string flag) { int i = Array.IndexOf(args, flag); return i >= 0 && i + 1 < args.Length ? args[i + 1] : null; }
        bool offline = args.Contains("-o");
        switch (args.FirstOrDefault())
        {
            case "isactivated":
                Console.WriteLine("Not activated");
                return NoLicense;
            case "status":
                Console.WriteLine("Client_HostID: " + HostId());
                Console.WriteLine("License_Status: Unregistered (free version)");
                Console.WriteLine("License_Domain: Unknown");
                Console.WriteLine("Alias_Name: ");
                Console.WriteLine("Error_Code: " + NoLicense);
                return Done;
            case "activate" when offline && Option("-k") != null && Option("-f") != null:
                File.WriteAllText(Option("-f"), "Offline activation request\nKey: " + Option("-k") + "\nHost: " + HostId() +
                                                "\nDate: " + DateTime.UtcNow.ToString("yyyy-MM-dd") + "\n");
                return Done;
            case "activate":
                Console.Error.WriteLine("The license key " + Option("-k") + " is not valid.");
                return InvalidKey;
            case "deactivate":
            case "refresh":
                Console.Error.WriteLine("No license is activated on this computer.");
                return NoLicense;
            case "import" when !File.Exists(Option("-f") ?? ""):
                Console.Error.WriteLine("File not found: " + Option("-f"));
                return NotFound;
            case "import":
                Console.Error.WriteLine("The response file could not be verified.");
                return InvalidResponse;
            default:
                Console.Error.WriteLine("usage: xrlc isactivated|status|activate|deactivate|refresh|import [options]");
                return UnknownCommand;
        }
    }

    /// <summary>This machine's host id: a hash of its machine id, or of its name where it has none.</summary>
    static string HostId()
    {
        string machine = File.Exists("/etc/machine-id") ? File.ReadAllText("/etc/machine-id").Trim() : Environment.MachineName;
        using (var sha = SHA256.Create())
            return string.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(machine)).Take(8).Select(b => b.ToString("X2")));
    }
}
