/*
 * Checks how XLC parses the tool's output and maps its exit codes, against a shell script saved
 * under the command tool's name in a fresh temporary folder. The script writes its arguments to
 * args.txt, prints stdout.txt and exits with the number in code-<first argument>.txt, or 0 when
 * that file is missing, so Answer has to run before the job it scripts. The script needs /bin/sh
 * and chmod, so these tests need a Unix-like system.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using Xunit;
using XLstatLicenseManager.Localization;
using XLstatLicenseManager.Models;

/// <summary>The rules the jobs rest on, against a scripted tool whose output and exit codes a test sets.</summary>
public class RuleTests
{
    readonly string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;

    public RuleTests()
    {
        string tool = Path.Combine(folder, ProductInfo.CmdToolName + ".exe");
        File.WriteAllText(tool, "#!/bin/sh\nd=$(dirname \"$0\")\necho \"$@\" > \"$d/args.txt\"\ncat \"$d/stdout.txt\" 2>/dev/null\n" +
                                "exit $(cat \"$d/code-$1.txt\" 2>/dev/null || echo 0)\n");
        Process.Start("chmod", "+x \"" + tool + "\"").WaitForExit();
    }

    /// <summary>
    /// Exit codes are kept per command, but stdout.txt is one file for all commands, so the last
    /// Answer sets the output that every command prints.
    /// </summary>
    void Answer(string command, int code, string stdout = "")
    {
        File.WriteAllText(Path.Combine(folder, "code-" + command + ".txt"), code.ToString());
        File.WriteAllText(Path.Combine(folder, "stdout.txt"), stdout);
    }

    XLC Tool(bool allowExcel = false) => new XLC(new InstallationModel(folder), allowExcel);

    [Fact]
    public async Task StatusLines_AreTranslated_AndABadDateGivesMinValue()
    {
        // Covers a space before the colon, a line with no colon, two date formats and an alias
        // that itself holds a colon; exit code 1 still leaves the machine activated.
        Answer("isactivated", 1, "Client_HostID : H1\nLicense_Status: Registered (expiring license)\nLicense_Domain: LARGE_CAMPUS\n" +
                                 "no colon here\nExpiration: 2027-01-31\nMaintenance_Expiration: 31/01/2027\nAlias_Name: Lab: 2\nError_Code: 3\n");
        var status = await Tool().GetStatusAsync();
        Assert.True(status.IsActivated);
        Assert.Equal("H1", status.HostId);
        Assert.Equal(Strings.UiStatusTextRegisteredExpiring, status.Status);
        Assert.Equal(Strings.UiStatusDomainLargeCampus, status.Domain);
        Assert.Equal(new DateTime(2027, 1, 31), status.Expiration);
        // 31/01/2027 does not parse as a date here, so EndOfUpdates falls back to MinValue, while
        // 2027-01-31 above does parse.
        Assert.Equal(DateTime.MinValue, status.EndOfUpdates);
        // Only the first colon splits a line, so the alias keeps "Lab: 2".
        Assert.Equal("Lab: 2", status.Alias);
        Assert.Equal(Strings.ErrorComm, status.Error);
    }

    [Fact]
    public async Task Status_LicenceErrorAndUnknownTexts_AndExitCode9MeansNotActivated()
    {
        Answer("isactivated", 9, "License_Status: License error (code 42)\nLicense_Domain: SOMETHING_NEW\n");
        var status = await Tool().GetStatusAsync();
        Assert.False(status.IsActivated);
        Assert.Equal(Strings.UiStatusTextError + " (code 42)", status.Status);
        Assert.Equal("SOMETHING_NEW", status.Domain);
    }

    [Fact]
    public async Task ErrorCodes_GiveTheirMessageAndExceptionType()
    {
        Answer("refresh", 4);
        var comm = await Assert.ThrowsAsync<CommunicationException>(() => Tool().RefreshLicenseAsync());
        Assert.EndsWith(Strings.ErrorCommProxy, comm.Message);
        Answer("refresh", 6);
        var admin = await Assert.ThrowsAsync<ElevationRequiredException>(() => Tool().RefreshLicenseAsync());
        Assert.EndsWith(Strings.ErrorAdminRequired, admin.Message);
        Answer("refresh", 77);
        var other = await Assert.ThrowsAsync<Exception>(() => Tool().RefreshLicenseAsync());
        Assert.Equal(Strings.MessageFailedRefresh + Strings.ColonSeparator + Strings.ErrorUnknown, other.Message);
        // code-status.txt is read only when the tool's first argument is status, so GetStatusAsync
        // runs that command too; its exit code 3 (Comm) fails the whole call.
        Answer("status", 3);
        Assert.StartsWith(Strings.MessageFailedStatus, (await Assert.ThrowsAsync<CommunicationException>(() => Tool().GetStatusAsync())).Message);
    }

    [Fact]
    public async Task ExcelFlag_IsAddedOnlyWhenExcelIsAllowedToRun()
    {
        Answer("activate", 0);
        await Tool(false).ActivateLicenseAsync("K");
        Assert.Equal("activate -k K -l", File.ReadAllText(Path.Combine(folder, "args.txt")).Trim());
        await Tool(true).ActivateLicenseAsync("K");
        Assert.Equal("activate -k K -l --excel", File.ReadAllText(Path.Combine(folder, "args.txt")).Trim());
    }
}
